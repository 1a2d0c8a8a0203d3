' Builds one flat data image from an ordered list of files. It either streams the image to a flash
' device over a serial port or saves it to a file, and it writes a text file of Const declarations
' giving each file's start address and size. Ticked image files are first converted to two bytes
' per pixel. Serial work runs on worker threads: each command waits on SerialWaitForAnswer, which
' SerialReceive or the time-out timer signals after setting ProgramStatus and OperationFailed. A
' session runs OpenConnection, then its commands, then CloseConnection, and workers change the UI
' through the Invoke-based setters.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class Form1
    ''' <summary>
    ''' These signatures match the setter methods below, so each setter can call itself again on the
    ''' UI thread through Control.Invoke when a worker thread calls it.
    ''' </summary>
    Private Delegate Sub DelegateSetStatus(ByVal StatusLabel As ToolStripStatusLabel, ByVal Status As String)
    Private Delegate Sub DelegateSetButtonText(ByVal SetButton As Button, ByVal Value As String)
    Private Delegate Sub DelegateSetEnabled(ByVal SetControl As Control, ByVal Value As Boolean)
    Private Delegate Sub DelegateEnableControls(ByVal Value As Boolean)
    Private Delegate Sub DelegateSetTextBoxText(ByVal SetTextBox As TextBox, ByVal Value As String)
    Private Delegate Sub DelegateUpdateFilesInfo(ByVal SelectedNode As TreeNode)

    ''' <summary>
    ''' True while RefreshPorts refills the port list, so the selection changes this causes are not
    ''' saved as the chosen port.
    ''' </summary>
    Private ComboBoxPortUpdate As Boolean
    ''' <summary>
    ''' This selects how SerialReceive reads incoming data. 1 means one answer byte is expected. 2
    ''' means the handshake succeeded, or an 81-byte info block is expected. 3 means a 256-byte page
    ''' read-back is expected, and 4 that it has been read.
    ''' </summary>
    Private ProgramStatus As Byte = 0

    ''' <summary>
    ''' Auto-reset: each Set releases one WaitOne, and a Set with no waiter stays pending until the
    ''' next WaitOne. The protocol depends on this: after each answer the event is left signalled,
    ''' and each command waits on it before sending, so a command goes out only after the previous
    ''' answer has arrived or the time-out has fired.
    ''' </summary>
    Private SerialWaitForAnswer As New AutoResetEvent(False)
    ''' <summary>
    ''' SerialReceive fills this buffer: the first 81 bytes for the info block, or all 256 for a
    ''' page read-back that WritePage compares with the page it sent.
    ''' </summary>
    Private ReadBuffer(255) As Byte
    ''' <summary>
    ''' Running byte address in the flash image. WriteFileData advances it by one per byte, and
    ''' UpdateTransferInfo uses it as the count of bytes sent.
    ''' </summary>
    Private WriteAddress As UInteger 'current address

    ''' <summary>
    ''' Holds the worker running Program, so the Cancel branch can abort it.
    ''' </summary>
    Private RunThread As Thread
    ''' <summary>
    ''' Kept as a field rather than a local so the Cancel branch can close the Const file while the
    ''' worker is writing it.
    ''' </summary>
    Private IncludeStream As StreamWriter
    ''' <summary>
    ''' Sum of the sizes of all list entries, as computed by UpdateFilesInfo; UpdateTransferInfo
    ''' divides by it for the percentage.
    ''' </summary>
    Private TotalDataSize As UInteger
    Private Files As Integer

    ''' <summary>
    ''' Set by SerialReceive on a bad answer, by the time-out and by Cancel, and cleared by
    ''' SerialReceive on each arrival; the workers check it after waiting so they can stop.
    ''' </summary>
    Private OperationFailed As Boolean = False
    ''' <summary>
    ''' Seconds counted by TimerTransferSpeed; OpenConnection resets it to zero once the handshake
    ''' is done.
    ''' </summary>
    Private SecondsElapsed As Integer

    ''' <summary>
    ''' Adds each chosen file as a top-level node, with its full path in Tag and the bare name as
    ''' text. Image files start ticked, and a tick means the image will be converted. A file chosen
    ''' twice is added twice and lands twice in the image.
    ''' </summary>
    Private Sub ButtonAddFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAddFiles.Click
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.TreeViewFiles.BeginUpdate()
            For Each FileName As String In OpenFileDialog1.FileNames
                With TreeViewFiles.Nodes.Add(IO.Path.GetFileName(FileName))
                    .Tag = FileName
                    If IsImageFile(FileName) Then .Checked = True
                End With
            Next
            Me.TreeViewFiles.EndUpdate()
            UpdateFilesInfo(TreeViewFiles.SelectedNode)
        End If
    End Sub

    Private Sub ButtonSelectIncludeFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSelectIncludeFile.Click
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBoxAddressesInclude.Text = SaveFileDialog1.FileName
        End If
    End Sub

    ''' <summary>
    ''' Restores the saved port, baud rate and Const-file path from My.Settings, and builds the
    ''' title from the assembly version.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "SPI DataFlash Programmer " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor
        AutoUpdateHelper.CheckUpdate("http://updates.example/downloads/dataflash/updates.xml")

        RefreshPorts()

        Dim I As Integer = 0
        ' Selects the entry whose text equals the saved rate; if no entry matches, the existing
        ' selection stays.
        For Each BAUD As String In Me.ComboBoxBaudrate.Items
            If My.Settings.BaudRate = BAUD Then Me.ComboBoxBaudrate.SelectedIndex = I
            I += 1
        Next
        Me.TextBoxAddressesInclude.Text = My.Settings.IncludeFileName

        Me.ToolStripStatusLabel1.Text = ""
        Me.ToolStripStatusLabelFileInfo.Text = ""
    End Sub

    ''' <summary>
    ''' Lists the serial ports present now and reselects the saved port if it is among them;
    ''' otherwise no port is selected after the Clear.
    ''' </summary>
    Private Sub RefreshPorts()
        Me.ComboBoxPortUpdate = True
        ComboBoxPort.Items.Clear()
        For Each PORT As String In IO.Ports.SerialPort.GetPortNames
            ComboBoxPort.Items.Add(PORT)
            If PORT = My.Settings.ComPort Then Me.ComboBoxPort.SelectedIndex = ComboBoxPort.Items.Count - 1
        Next
        Me.ComboBoxPortUpdate = False
    End Sub

    ''' <summary>
    ''' Turns the listed inputs on or off together around a serial session. Program turns
    ''' ButtonProgram back on separately so it can act as Cancel.
    ''' </summary>
    Private Sub EnableControls(ByVal Value As Boolean)
        If InvokeRequired Then
            Invoke(New DelegateEnableControls(AddressOf EnableControls), New Object() {Value})
        Else
            Me.ButtonProgram.Enabled = Value
            Me.ButtonRDID.Enabled = Value
            Me.ButtonBulkErase.Enabled = Value
            Me.ButtonAddFiles.Enabled = Value
            Me.ButtonMoveUp.Enabled = Value
            Me.ButtonMoveDown.Enabled = Value
            Me.ButtonDelete.Enabled = Value
            Me.ButtonSelectIncludeFile.Enabled = Value
            Me.ButtonOpenFileList.Enabled = Value
            Me.ButtonSaveFileList.Enabled = Value
            Me.ButtonRefrehPortList.Enabled = Value
            Me.ButtonWriteToFile.Enabled = Value
            Me.TextBoxAddressesInclude.Enabled = Value
            Me.ComboBoxPort.Enabled = Value
            Me.ComboBoxBaudrate.Enabled = Value
            Me.CheckBoxSkipErase.Enabled = Value
            Me.TreeViewFiles.Enabled = Value
        End If
    End Sub

    ''' <summary>
    ''' Returns at once for Nothing. From a worker it marshals itself onto the UI thread with
    ''' Invoke, which blocks until the label has been updated.
    ''' </summary>
    Private Sub SetStatus(ByVal StatusLabel As ToolStripStatusLabel, ByVal Status As String)
        With StatusLabel
            If Not IsNothing(StatusLabel) Then
                If InvokeRequired Then
                    Invoke(New DelegateSetStatus(AddressOf SetStatus), New Object() {StatusLabel, Status})
                Else
                    StatusLabel.Text = Status
                End If
            End If
        End With
    End Sub

    Private Sub SetButtonText(ByVal SetButton As Button, ByVal Value As String)
        With SetButton
            If Not IsNothing(SetButton) Then
                If InvokeRequired Then
                    Invoke(New DelegateSetButtonText(AddressOf SetButtonText), New Object() {SetButton, Value})
                Else
                    SetButton.Text = Value
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Works like SetStatus, and also makes the box visible.
    ''' </summary>
    Private Sub SetTextBoxText(ByVal SetTextBox As TextBox, ByVal Value As String)
        With SetTextBox
            If Not IsNothing(SetTextBox) Then
                If InvokeRequired Then
                    Invoke(New DelegateSetTextBoxText(AddressOf SetTextBoxText), New Object() {SetTextBox, Value})
                Else
                    SetTextBox.Text = Value
                    SetTextBox.Visible = True
                End If
            End If
        End With
    End Sub

    Private Sub SetEnabled(ByVal SetControl As Control, ByVal Value As Boolean)
        With SetControl
            If Not IsNothing(SetControl) Then
                If InvokeRequired Then
                    Invoke(New DelegateSetEnabled(AddressOf SetEnabled), New Object() {SetControl, Value})
                Else
                    SetControl.Enabled = Value
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Opens the port with the saved name and rate, then sends 0xAA every 100 ms until
    ''' SerialReceive sees 0xF0 and moves ProgramStatus to 2. On a bad answer or a time-out it
    ''' returns early with OperationFailed set.
    ''' </summary>
    Public Sub OpenConnection()
        OperationFailed = False
        EnableControls(False)

        SerialPortProgram.PortName = My.Settings.ComPort
        SerialPortProgram.BaudRate = My.Settings.BaudRate
        SerialPortProgram.Open()

        ProgramStatus = 1
        SetStatus(ToolStripStatusLabel1, "Handshaking...")
        SetStatus(ToolStripStatusLabelFileInfo, "")

        TimerTimeout.Start()
        Do
            SerialPortProgram.Write(New Byte() {&HAA}, 0, 1)
            Application.DoEvents()
            System.Threading.Thread.Sleep(100) 'Wait for Host to react...
            If OperationFailed Then Return
        Loop Until ProgramStatus = 2
        ' Leaves the event signalled to mean the device is ready; the first command's WaitOne
        ' consumes this signal.
        SerialWaitForAnswer.Set()
        TimerTimeout.Stop()

        ' Answers are read as single bytes again, and the transfer-speed count starts from zero
        ' here.
        ProgramStatus = 1
        SecondsElapsed = 0
    End Sub

    ''' <summary>
    ''' Waits for the last command's answer, sends 0xAA again, waits for that answer under the
    ''' time-out and then closes the port. If the last answer failed, it returns without closing or
    ''' re-enabling the controls.
    ''' </summary>
    Public Sub CloseConnection()
        TimerTransferSpeed.Stop()
        SerialWaitForAnswer.WaitOne()
        If OperationFailed Then Return

        SetStatus(ToolStripStatusLabel1, "Exiting...")
        SerialPortProgram.Write(New Byte() {&HAA}, 0, 1)
        TimerTimeout.Start()
        SerialWaitForAnswer.WaitOne()
        TimerTimeout.Stop()

        SerialPortProgram.Close()
        SetStatus(ToolStripStatusLabel1, "")
        EnableControls(True)
    End Sub

    ''' <summary>
    ''' RDID runs on its own thread because the serial waits block. Unlike the erase worker, this
    ''' thread is not a background thread.
    ''' </summary>
    Private Sub ButtonRDID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRDID.Click
        Dim THRD As New Thread(AddressOf RDID)
        THRD.Start()
    End Sub

    ''' <summary>
    ''' Reads an 81-byte info block from the device and lists it in TextBox1, one line per byte.
    ''' </summary>
    Private Sub RDID()
        Try
            OpenConnection()
            ' Consumes the signal that OpenConnection left, so the later WaitOne waits for the
            ' info block itself.
            SerialWaitForAnswer.WaitOne()
            If OperationFailed Then Exit Sub
            ' DataReceived then fires only once 81 bytes are buffered, so the single Read that
            ' SerialReceive does in state 2 gets the whole block.
            SerialPortProgram.ReceivedBytesThreshold = 81
            SetStatus(ToolStripStatusLabel1, "Reading Info...")

            ProgramStatus = 2
            ' Command 5 is sent with no address and is answered by the info block.
            SerialPortProgram.Write(New Byte() {5}, 0, 1)
            TimerTimeout.Start()
            SerialWaitForAnswer.WaitOne()
            If OperationFailed Then Exit Sub
            TimerTimeout.Stop()

            ' Signals the event again so that CloseConnection's first WaitOne, which expects a
            ' pending answer, passes.
            ProgramStatus = 1
            SerialWaitForAnswer.Set()
            CloseConnection() 'reads final 0xF0 answer

            ' Each line holds the index, the printable character and the hex value: a byte of 65
            ' at X = 0 becomes "[01] A 41". Bytes below 32 get blanks in place of the character.
            Dim DBUG As String = ""
            Dim X As Byte = 0
            Do
                DBUG &= "["
                If X < 9 Then DBUG &= "0"
                DBUG &= CStr(X + 1) & "] "
                If ReadBuffer(X) >= 32 Then
                    DBUG &= Chr(ReadBuffer(X)) & " "
                Else
                    DBUG &= "  "
                End If
                DBUG &= FixedHex(ReadBuffer(X)) & vbNewLine
                X += 1
            Loop While X <= 80
            SetTextBoxText(Me.TextBox1, DBUG)

            ' Refreshes the file summary, which the connection steps had replaced with status
            ' text.
            UpdateFilesInfo()

        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Worker body for the Program button: handshake, stream all files to flash, close, then show
    ''' the final progress.
    ''' </summary>
    Private Sub Program()
        Try
            UpdateTransferInfo()
            WriteAddress = 0

            OpenConnection()
            If OperationFailed Then Exit Sub

            ' EnableControls(False) in OpenConnection disabled this button too; it is turned back
            ' on so its "Cancel" text can be clicked during the transfer.
            SetEnabled(Me.ButtonProgram, True)

            WriteFileData()
            If OperationFailed Then Exit Sub

            CloseConnection()
            UpdateTransferInfo()
            SetButtonText(Me.ButtonProgram, "Program")

        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Erases with the time-out raised to 60 s for the erase answer, then restores it to 1000 ms,
    ''' the value the other commands run with.
    ''' </summary>
    Private Sub BulkErase()
        Try
            OpenConnection()
            If OperationFailed Then Exit Sub

            TimerTimeout.Interval = 60000
            BulkEraseProcess()
            TimerTimeout.Interval = 1000

            CloseConnection()
            UpdateFilesInfo()

        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The button text doubles as state: "Program" starts a worker, and any other text cancels.
    ''' </summary>
    Private Sub ButtonProgram_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonProgram.Click
        If Me.ButtonProgram.Text = "Program" Then
            'Start Program
            Me.ButtonProgram.Text = "Cancel"

            RunThread = New Thread(AddressOf Program)
            TimerTransferSpeed.Start()
            RunThread.Start()

        Else
            'Cancel Program
            Try
                Me.ButtonProgram.Text = "Program"
                ' Sets the event so a worker blocked in WaitOne can return.
                SerialWaitForAnswer.Set()
                CloseConnection()
                ' Makes the worker leave at its next check of OperationFailed.
                OperationFailed = True

                ' Closes the partly written Const file before the thread is aborted.
                IncludeStream.Close()

                RunThread.Abort()

                SetStatus(ToolStripStatusLabel1, "")
                UpdateFilesInfo(TreeViewFiles.SelectedNode)

            Catch ex As Exception
                ErrorHandler(ex)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Joins all list entries in tree order. With no OutputFileName the bytes go to flash: a sector
    ''' erase at each 64 KiB boundary unless skipped, then 256-byte pages. Otherwise the bytes are
    ''' written to that file as they are. Either way, each entry gets Const lines for its address
    ''' and size in the file named in TextBoxAddressesInclude.
    ''' </summary>
    Private Sub WriteFileData(Optional ByVal OutputFileName As String = "")
        Dim FileBuffer As BinaryWriter = Nothing
        Try
            Dim IncludeFileStream As New FileStream(TextBoxAddressesInclude.Text, FileMode.Create, FileAccess.Write)
            IncludeStream = New StreamWriter(IncludeFileStream)

            Dim PageByteCount As Byte = 0
            Dim PageBuffer(255) As Byte

            Dim BufferStream As FileStream
            Dim FileData() As Byte = Nothing
            Dim OutputFileStream As FileStream = Nothing

            If OutputFileName <> "" Then
                OutputFileStream = New FileStream(OutputFileName, FileMode.Create, FileAccess.Write)
                FileBuffer = New BinaryWriter(OutputFileStream)
            End If

            WriteAddress = 0

            For Each FileNode As TreeNode In TreeViewFiles.Nodes

                Dim FileName As String = FileNode.Tag
                Dim Label As String = ""
                Dim FileInformation As New FileInfo(FileName)

                ' This is the length on disk; for ticked images it is replaced below by the
                ' converted size.
                Dim FileLength As UInteger = FileInformation.Length

                Dim IsImage As Boolean = False
                Dim ImageWidth As Integer = 0 'Convert to BIN
                Dim ImageHeight As Integer = 0 'Convert to BIN

                ' Unticked images are sent as raw file bytes, like any other file.
                If IsImageFile(FileName) And FileNode.Checked Then
                    'Convert to bin
                    SetStatus(ToolStripStatusLabel1, Path.GetFileName(FileName) & " - converting to 16 bit BIN...")
                    FileData = ConvertToBin(FileName, ImageWidth, ImageHeight)


                    ' The label comes from the .bin name: "Logo Image.png" becomes "Logo
                    ' Image.bin" and then "Flash_logoimage_bin".
                    FileName = Path.GetFileNameWithoutExtension(FileName) & ".bin"
                    Label = "Flash_" & FileName.Replace(".", "_").Replace(" ", "").ToLower
                    IsImage = True

                    FileLength = FileData.Length
                Else
                    SetStatus(ToolStripStatusLabel1, Path.GetFileName(FileName) & " - loading...")
                    Application.DoEvents()
                    BufferStream = New FileStream(FileName, FileMode.Open, FileAccess.Read)
                    ' Reads the whole file into memory; an empty file gives a zero-length array
                    ' and adds nothing.
                    ReDim FileData(BufferStream.Length - 1)
                    BufferStream.Read(FileData, 0, BufferStream.Length)
                    BufferStream.Close()

                    Label = "Flash_" & Path.GetFileName(FileNode.Tag).Replace(".", "_").Replace(" ", "").ToLower
                End If

                ' The address is the running WriteAddress before this entry. A 100x50 image first
                ' in the list gives = 0, _size = 10000, _width = 100 and _height = 50, and the
                ' next entry starts at 10000.
                IncludeStream.WriteLine("Const " & Label & " = " & WriteAddress)
                IncludeStream.WriteLine("Const " & Label & "_size = " & FileLength)
                If IsImage = True Then
                    IncludeStream.WriteLine("Const " & Label & "_width = " & ImageWidth)
                    IncludeStream.WriteLine("Const " & Label & "_height = " & ImageHeight)
                End If
                IncludeStream.WriteLine("")
                If OutputFileName = "" Then
                    'write to flash
                    For Each FileByte As Byte In FileData
                        ' Erases when the low 16 bits are zero, that is at 0x000000, 0x010000 and
                        ' so on, before the first byte of each 64 KiB sector is buffered.
                        If Not Me.CheckBoxSkipErase.Checked And (WriteAddress And &HFFFF) = 0 Then
                            SetStatus(ToolStripStatusLabel1, Path.GetFileName(FileName) & " - erasing sector " & CStr((WriteAddress >> 16) And &HFF) & "...")
                            SectorErase(WriteAddress)
                        End If

                        ' Bytes collect in PageBuffer. When index 255 is filled the page is sent,
                        ' and WriteAddress is then the page's last address, for example 0x0000FF
                        ' for page 0.
                        PageBuffer(PageByteCount) = FileByte

                        If PageByteCount = 255 Then
                            PageByteCount = 0
                            SetStatus(ToolStripStatusLabel1, Path.GetFileName(FileName) & " - writing page " & CStr((WriteAddress >> 8) And &HFFFF) & "...")
                            WritePage(WriteAddress, PageBuffer)
                        Else
                            PageByteCount += 1
                        End If

                        ' Checked after each byte, so a time-out or Cancel closes the Const file
                        ' and stops without sending a final page.
                        If OperationFailed Then
                            IncludeStream.Close()
                            Exit Sub
                        End If

                        WriteAddress += 1
                    Next
                Else
                    'write to output file
                    SetStatus(ToolStripStatusLabel1, Path.GetFileName(FileName) & " - writing to output file...")
                    ' File output keeps the entries back to back, with no page padding and no
                    ' erase.
                    FileBuffer.Write(FileData)
                    WriteAddress += FileData.Length
                End If

            Next

            ' A final partial page is padded with 0xFF. With 300 bytes in total, bytes 256 to 299
            ' fill indices 0 to 43 and the rest become 0xFF. WriteAddress is then 300 (0x00012C),
            ' whose top two bytes select page 1.
            If OutputFileName = "" Then
                If PageByteCount > 0 Then
                    Do Until PageByteCount = 255
                        PageBuffer(PageByteCount) = 255
                        PageByteCount += 1
                    Loop
                    PageBuffer(PageByteCount) = 255
                    WritePage(WriteAddress, PageBuffer)
                End If
            Else
                FileBuffer.Close()
            End If

            ' Total of the data bytes, not counting the 0xFF padding.
            IncludeStream.WriteLine("Const Flash_totalsize = " & WriteAddress)
            IncludeStream.Close()

        Catch ex As Exception
            ' A file that can't be read would otherwise leave both files open and locked.
            If IncludeStream IsNot Nothing Then IncludeStream.Close()
            If FileBuffer IsNot Nothing Then FileBuffer.Close()
            ErrorHandler(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits an address into three bytes, most significant first: 0x012345 gives 0x01, 0x23, 0x45.
    ''' </summary>
    Private Function GetAddressBytes(ByVal Address As UInteger) As Byte()
        Dim Arr(2) As Byte
        Arr(2) = Address And &HFF
        Arr(1) = (Address >> 8) And &HFF
        Arr(0) = (Address >> 16) And &HFF
        Return Arr
    End Function

    ''' <summary>
    ''' Waits for the previous answer, then sends command 1 followed only by the first address byte.
    ''' For a 64 KiB-aligned address that byte is the sector number, so 0x020000 sends 2.
    ''' </summary>
    Private Sub SectorErase(ByVal Address As UInteger)
        TimerTimeout.Start()

        SerialWaitForAnswer.WaitOne()
        If OperationFailed Then Exit Sub
        TimerTimeout.Stop()

        SerialPortProgram.Write(New Byte() {1}, 0, 1)
        SerialPortProgram.Write(GetAddressBytes(Address), 0, 1)
    End Sub

    Private Sub BulkEraseProcess()
        TimerTimeout.Start()

        ' The first wait takes the signal that OpenConnection leaves pending, so the second waits
        ' for the erase's answer under the time-out. Its signal is set again for CloseConnection.
        SerialWaitForAnswer.WaitOne()
        SetStatus(ToolStripStatusLabel1, "Erasing...")
        ' Command 2 is sent with no address bytes.
        SerialPortProgram.Write(New Byte() {2}, 0, 1)
        SerialWaitForAnswer.WaitOne()
        SerialWaitForAnswer.Set()
        If OperationFailed Then Exit Sub
        TimerTimeout.Stop()
    End Sub

    ''' <summary>
    ''' Sends command 3, then the top two bytes from GetAddressBytes, which select the 256-byte
    ''' page, then the 256 data bytes. With CheckBoxValidate ticked, it reads the page back with
    ''' command 4 and sends it again, recursively, until the read-back matches.
    ''' </summary>
    Private Sub WritePage(ByVal Address As UInteger, ByRef PageData() As Byte)
        TimerTimeout.Start()

        SerialWaitForAnswer.WaitOne()
        If OperationFailed Then Exit Sub
        TimerTimeout.Stop()

        SerialPortProgram.Write(New Byte() {3}, 0, 1)
        SerialPortProgram.Write(GetAddressBytes(Address), 0, 2)
        SerialPortProgram.Write(PageData, 0, 256)

        If CheckBoxValidate.Checked Then
            ' The page's own answer is awaited first, so that it is not read as the first byte of
            ' the read-back.
            TimerTimeout.Start()
            SerialWaitForAnswer.WaitOne()
            If OperationFailed Then Exit Sub
            SetStatus(ToolStripStatusLabel1, " Validating...")
            ' State 3 makes SerialReceive read the 256-byte read-back into ReadBuffer and then
            ' move to state 4.
            ProgramStatus = 3

            ' DataReceived now waits for all 256 bytes before firing, so the single Read gets the
            ' whole page.
            SerialPortProgram.ReceivedBytesThreshold = 256
            SerialPortProgram.Write(New Byte() {4}, 0, 1)
            SerialPortProgram.Write(GetAddressBytes(Address), 0, 2)

            TimerTimeout.Start()
            ' Polls the status instead of waiting on the event. SerialReceive still sets the
            ' event, and that pending signal is what the next WritePage or CloseConnection
            ' consumes.
            Do
                Application.DoEvents()
                If OperationFailed Then Exit Sub
            Loop Until ProgramStatus = 4
            ProgramStatus = 2
            TimerTimeout.Stop()

            ' Compares whole arrays, so the 256-byte ReadBuffer matches only if PageData is also
            ' 256 bytes long.
            If Not Enumerable.SequenceEqual(ReadBuffer, PageData) Then
                Dim Y As Byte = 0
                Do
                    If ReadBuffer(Y) <> PageData(Y) Then
                        Exit Do
                    End If
                    Y += 1
                Loop While Y <= 255

                ' Rewrites the same page; its first WaitOne consumes the signal left by the
                ' read-back.
                WritePage(Address, PageData)
            End If

            ProgramStatus = 1

        End If
    End Sub

    ''' <summary>
    ''' Runs on the port's event thread for each DataReceived and dispatches on ProgramStatus.
    ''' States 1, 2 and 3 each end by setting SerialWaitForAnswer so the waiting worker continues.
    ''' </summary>
    Private Sub SerialReceive(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPortProgram.DataReceived
        OperationFailed = False 'default, no error
        Select Case ProgramStatus
            Case 1 'Handshake/Connect
                ' 0xF0 is taken as OK and 0x0F as a cancel. Any other byte counts as a failure,
                ' and the rest of the input buffer is discarded.
                Select Case CByte(SerialPortProgram.ReadByte)
                    Case &HF0
                        'Connect OK
                        ProgramStatus = 2
                        SerialWaitForAnswer.Set()
                    Case &HF
                        'Cancel
                        OperationFailed = True
                        SerialWaitForAnswer.Set()
                    Case Else
                        'Something went wrong
                        OperationFailed = True
                        SerialPortProgram.ReadExisting()
                        SerialWaitForAnswer.Set()
                End Select
            Case 2 'Read Info
                ' Reads whatever is buffered, up to 81 bytes, then restores the one-byte threshold
                ' that the single-byte answers rely on.
                SerialPortProgram.Read(ReadBuffer, 0, 81)
                SerialPortProgram.ReceivedBytesThreshold = 1 'reset for async data?
                SerialWaitForAnswer.Set()
            Case 3 'Read Validate
                SerialPortProgram.Read(ReadBuffer, 0, 256)
                SerialPortProgram.ReceivedBytesThreshold = 1
                ProgramStatus = 4
                SerialWaitForAnswer.Set()
        End Select
    End Sub

    ''' <summary>
    ''' Converts an image to two bytes per pixel, rows top to bottom and pixels left to right, high
    ''' byte first, and returns the image size through Width and Height. A 100x50 image gives 10000
    ''' bytes, and pixel X = 3, Y = 1 lands at indices 206 and 207.
    ''' </summary>
    Private Function ConvertToBin(ByVal ImageFileName As String, Optional ByRef Width As Integer = Nothing, Optional ByRef Height As Integer = Nothing) As Byte()
        Dim SourceImage As Bitmap = Bitmap.FromFile(ImageFileName)
        Width = SourceImage.Width
        Height = SourceImage.Height
        Dim RETDATA(Width * Height * 2 - 1) As Byte
        Dim S As UInt16
        For Y As Integer = 0 To Height - 1
            For X As Integer = 0 To Width - 1
                S = ColorTo16(SourceImage.GetPixel(X, Y))
                RETDATA((Y * Width + X) * 2) = (S >> 8) And &HFF
                RETDATA((Y * Width + X) * 2 + 1) = S And &HFF
            Next
        Next
        SourceImage.Dispose()
        Return RETDATA
    End Function

    ''' <summary>
    ''' Packs a colour into 5-6-5 bits using rounding scale factors. For R = 255, 255 * 249 + 1014 =
    ''' 64509, which masked with 0xF800 gives 0xF800. White gives 0xF800 + 0x07E0 + 0x1F = 0xFFFF,
    ''' and black gives 0.
    ''' </summary>
    Private Function ColorTo16(ByVal Convert As System.Drawing.Color) As UInt16
        'Bits[R5 G6 B5]
        Return ((Convert.R * 249 + 1014) And 63488) + _
                (Int((Convert.G * 253 + 505) / 32) And 2016) + _
                Int((Convert.B * 249 + 1014) / 2048)
    End Function

    ''' <summary>
    ''' IsBackground lets the application exit while the erase worker is still waiting.
    ''' </summary>
    Private Sub ButtonBulkErase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBulkErase.Click
        Dim THRD As New Thread(AddressOf BulkErase)
        THRD.IsBackground = True
        THRD.Start()
    End Sub

    ''' <summary>
    ''' Moves the node by cloning it, removing the original and inserting the clone one place up.
    ''' The clone keeps the Tag path and the tick, and becomes the selection.
    ''' </summary>
    Private Sub ButtonMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonMoveUp.Click
        If Not TreeViewFiles.SelectedNode Is Nothing Then
            With TreeViewFiles.SelectedNode
                Dim clonnode = CType(.Clone, TreeNode)
                Dim ind As Integer = .Index
                Dim nodes = TreeViewFiles.Nodes
                .Remove()
                nodes.Insert(ind - 1, clonnode)
                TreeViewFiles.SelectedNode = clonnode
            End With
            TreeViewFiles.Focus()
            UpdateFilesInfo(TreeViewFiles.SelectedNode)
        End If
    End Sub

    ''' <summary>
    ''' Same as ButtonMoveUp_Click, but moves the node one place down.
    ''' </summary>
    Private Sub ButtonMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonMoveDown.Click
        If Not TreeViewFiles.SelectedNode Is Nothing Then
            With TreeViewFiles.SelectedNode
                Dim clonnode = CType(.Clone, TreeNode)
                Dim ind As Integer = .Index
                Dim nodes = TreeViewFiles.Nodes
                .Remove()
                nodes.Insert(ind + 1, clonnode)
                TreeViewFiles.SelectedNode = clonnode
            End With
            TreeViewFiles.Focus()
            UpdateFilesInfo(TreeViewFiles.SelectedNode)
        End If
    End Sub

    ''' <summary>
    ''' After Remove the tree picks a new selection, or none, and the status line reports that.
    ''' </summary>
    Private Sub ButtonDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDelete.Click
        If Not TreeViewFiles.SelectedNode Is Nothing Then
            TreeViewFiles.SelectedNode.Remove()
            UpdateFilesInfo(TreeViewFiles.SelectedNode)
        End If
    End Sub

    Private Sub TreeViewFiles_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewFiles.AfterSelect
        UpdateFilesInfo(Me.TreeViewFiles.SelectedNode)
    End Sub

    ''' <summary>
    ''' Recomputes the file count and total size by the same rules WriteFileData uses, so a ticked
    ''' image counts as width x height x 2. For the selected node it also shows its size and its
    ''' start address, which is the running total before it, as six hex digits.
    ''' </summary>
    Private Sub UpdateFilesInfo(Optional ByVal SelectedNode As TreeNode = Nothing)
        If InvokeRequired Then
            Invoke(New DelegateUpdateFilesInfo(AddressOf UpdateFilesInfo), New Object() {SelectedNode})
        Else
            Try
                Dim StatusBarText As String = ""
                TotalDataSize = 0
                Files = 0
                For Each FileNode As TreeNode In TreeViewFiles.Nodes
                    Dim FileSize As UInteger = 0
                    Dim FilePath As String = CType(FileNode.Tag, String)


                    Dim FileLabel As String = ""

                    If IsImageFile(FilePath) And FileNode.Checked Then
                        ' Opens the bitmap only to read its size, then disposes it so the file is
                        ' not left locked.
                        Dim Bit As Bitmap = Bitmap.FromFile(FilePath)
                        FileSize = Bit.Width * Bit.Height * 2
                        FileLabel = " (Converted to BIN " & Bit.Width & "x" & Bit.Height & "px)"
                        Bit.Dispose()
                    Else
                        Dim FileInfo As New FileInfo(FilePath)
                        FileSize = FileInfo.Length
                    End If

                    If Not SelectedNode Is Nothing Then
                        If FileNode Is SelectedNode Then
                            StatusBarText = ", Selected: " & FileSizeString(FileSize) & FileLabel & ", Adress: &&H" & FixedHex(TotalDataSize, 6)
                        End If
                    End If

                    Files += 1
                    TotalDataSize += FileSize

                Next
                SetStatus(ToolStripStatusLabelFileInfo, CStr(Files) & " File(s), " & FileSizeString(TotalDataSize) & StatusBarText)
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Left-pads with zeros up to Places characters; "A" with 2 gives "0A". Longer input is
    ''' returned unchanged because the loop then runs zero times.
    ''' </summary>
    Public Shared Function LeadingZeroes(ByVal Number As String, Optional ByVal Places As Byte = 2) As String
        For A As Integer = 1 To Places - Len(Number)
            Number = "0" & Number
        Next
        Return Number
    End Function

    ''' <summary>
    ''' For example, FixedHex(&amp;H12345, 6) gives "012345".
    ''' </summary>
    Public Shared Function FixedHex(ByVal Data As ULong, Optional ByVal Places As Byte = 2) As String
        Return LeadingZeroes(Hex(Data), Places)
    End Function

    ''' <summary>
    ''' Uses binary units and strict comparisons: 1024 gives "1024B", 1536 gives "1.50Kb", and
    ''' exactly 1048576 gives "1024.00Kb".
    ''' </summary>
    Public Shared Function FileSizeString(ByVal ByteSize As ULong) As String
        If ByteSize > &H100000 Then
            Return (ByteSize / &H100000).ToString("F2") & "Mb"
        ElseIf ByteSize > 1024 Then
            Return (ByteSize / 1024).ToString("F2") & "Kb"
        Else
            Return ByteSize & "B"
        End If
    End Function

    ''' <summary>
    ''' Only these five extensions, in any letter case, count as images that can be converted.
    ''' </summary>
    Private Function IsImageFile(ByVal FileName As String) As Boolean
        Select Case Path.GetExtension(FileName).Replace(".", "").ToLower
            Case "bmp", "jpg", "jpeg", "png", "tiff"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Ticking or unticking changes an image's counted size, so the totals are recomputed.
    ''' </summary>
    Private Sub TreeViewFiles_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewFiles.AfterCheck
        UpdateFilesInfo(TreeViewFiles.SelectedNode)
    End Sub

    ''' <summary>
    ''' Fires when an answer has not arrived within the interval. It closes the port, marks the
    ''' failure and sets the event, so the blocked worker wakes, sees OperationFailed and returns.
    ''' </summary>
    Private Sub TimerTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTimeout.Tick
        Try
            SerialPortProgram.Close()
            OperationFailed = True
            SerialWaitForAnswer.Set()
            TimerTimeout.Stop()
            TimerTransferSpeed.Stop()
            SetStatus(ToolStripStatusLabel1, "Error - Timed out")
            EnableControls(True)
            SetButtonText(Me.ButtonProgram, "Program")
            UpdateFilesInfo()
        Catch ex As Exception
            ErrorHandler(ex)
        End Try
    End Sub

    Private Sub TimerTransferSpeed_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTransferSpeed.Tick
        SecondsElapsed += 1
        UpdateTransferInfo()
    End Sub

    ''' <summary>
    ''' Shows bytes sent, total, percent, speed and time left. With WriteAddress 20000 after 10 s
    ''' and a total of 150000, the speed is 2000 B/s and 130000 bytes take 65 s, shown as
    ''' "19.53Kb/146.48Kb (13.3%, 1.95Kb/sec, 1m 5s left)".
    ''' </summary>
    Private Sub UpdateTransferInfo()
        Dim BytesPerSecond As Single = CSng(WriteAddress / SecondsElapsed)
        ' Replaces the quotient with zero while no full second has passed.
        If SecondsElapsed = 0 Then BytesPerSecond = 0
        Dim WriteTime As Single = CSng(TotalDataSize - WriteAddress) / BytesPerSecond
        Dim TransferSpeed As String = FileSizeString(WriteAddress) & "/" & FileSizeString(TotalDataSize) & " (" & (WriteAddress / TotalDataSize * 100).ToString("F1") & "%, " & FileSizeString(BytesPerSecond) & "/sec, "
        If WriteTime > 0 Then
            If WriteTime > 60 Then
                TransferSpeed &= Int(WriteTime / 60) & "m "
                WriteTime = WriteTime Mod 60
            End If
            WriteTime = Int(WriteTime + 0.5)
            TransferSpeed &= WriteTime & "s left)"
        Else
            If SecondsElapsed > 60 Then
                TransferSpeed &= Int(SecondsElapsed / 60) & "m "
                SecondsElapsed = SecondsElapsed Mod 60
            End If
            TransferSpeed &= SecondsElapsed & "s elapsed)"
        End If
        SetStatus(ToolStripStatusLabelFileInfo, TransferSpeed)
    End Sub

    ''' <summary>
    ''' Writes one path per line, relative to the list file's folder: C:\proj\img\a.png saved from
    ''' C:\proj\list.txt becomes img\a.png.
    ''' </summary>
    Private Sub ButtonSaveFileList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSaveFileList.Click
        If SaveFileDialogFileList.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                Dim FileListFileStream As New FileStream(SaveFileDialogFileList.FileName, FileMode.Create, FileAccess.Write)
                Dim FileListStreamWriter As New StreamWriter(FileListFileStream)
                ' MakeRelativePath appends a backslash to the target, so its result ends in one,
                ' and TrimEnd removes it.
                For Each FileNode As TreeNode In Me.TreeViewFiles.Nodes
                    ' Every entry is written, ticked or not: the tick only picks images for
                    ' conversion.
                    FileListStreamWriter.WriteLine(MakeRelativePath(Path.GetDirectoryName(SaveFileDialogFileList.FileName) & Path.DirectorySeparatorChar, CType(FileNode.Tag, String)).TrimEnd(Path.DirectorySeparatorChar))
                Next
                FileListStreamWriter.Close()
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replaces the list. Each line is tried as written, then relative to the list file's folder;
    ''' lines naming no existing file are skipped, and images start ticked.
    ''' </summary>
    Private Sub ButtonOpenFileList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOpenFileList.Click
        If OpenFileDialogFileList.ShowDialog = Windows.Forms.DialogResult.OK Then
            Try
                Dim FileListFileStream As New FileStream(OpenFileDialogFileList.FileName, FileMode.Open, FileAccess.Read)
                Dim FileListStreamReader As New StreamReader(FileListFileStream)
                Dim FileName As String
                TreeViewFiles.BeginUpdate()
                TreeViewFiles.Nodes.Clear()
                Do Until FileListStreamReader.EndOfStream
                    FileName = FileListStreamReader.ReadLine
                    If Not File.Exists(FileName) Then FileName = Path.Combine(Path.GetDirectoryName(OpenFileDialogFileList.FileName), FileName)
                    If File.Exists(FileName) Then
                        With TreeViewFiles.Nodes.Add(IO.Path.GetFileName(FileName))
                            .Tag = FileName
                            If IsImageFile(FileName) Then .Checked = True
                        End With
                    End If
                Loop
                FileListStreamReader.Close()
                TreeViewFiles.EndUpdate()
            Catch ex As Exception
                ErrorHandler(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uses Uri.MakeRelativeUri on folder-style paths. fromPath needs a trailing separator to count
    ''' as a folder, and toPath always gets a backslash appended. For C:\proj\ and C:\proj\img\a.png
    ''' it returns img\a.png\.
    ''' </summary>
    Friend Shared Function MakeRelativePath(ByVal fromPath As String, ByVal toPath As String) As String
        If String.IsNullOrEmpty(fromPath) Then Throw New ArgumentNullException("fromPath")
        If String.IsNullOrEmpty(toPath) Then Throw New ArgumentNullException("toPath")

        If Not toPath.EndsWith("\") Then toPath &= "\"

        Dim fromUri As New Uri(fromPath)
        Dim toUri As New Uri(toPath)

        If fromUri.Scheme <> toUri.Scheme Then
            ' path can't be made relative.
            Return toPath
        End If

        Dim relativeUri As Uri = fromUri.MakeRelativeUri(toUri)
        ' Unescaping turns encoded characters such as %20 back into spaces.
        Dim relativePath As String = Uri.UnescapeDataString(relativeUri.ToString())

        If toUri.Scheme.ToUpperInvariant = "FILE" Then
            relativePath = relativePath.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar)
        End If

        If relativePath.StartsWith(".\") Then relativePath = relativePath.Remove(0, 2)

        Return relativePath
    End Function

    ''' <summary>
    ''' Saves the path on every edit, so the setting always matches the text box.
    ''' </summary>
    Private Sub TextBoxAddressesInclude_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxAddressesInclude.TextChanged
        My.Settings.IncludeFileName = TextBoxAddressesInclude.Text
    End Sub

    Private Sub ComboBoxPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxPort.SelectedIndexChanged
        If Not Me.ComboBoxPortUpdate Then
            My.Settings.ComPort = ComboBoxPort.SelectedItem
        End If
    End Sub

    Private Sub ComboBoxBaudrate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxBaudrate.SelectedIndexChanged
        ' The designer's text selects "115200" before Form1_Load restores the saved rate, and that
        ' selection must not overwrite it.
        If Not Me.Created Then Exit Sub
        Dim BAUD As String = Me.ComboBoxBaudrate.SelectedItem
        With My.Settings
            Dim NumBaud As Integer = .BaudRate
            Integer.TryParse(BAUD, NumBaud)
            .BaudRate = NumBaud
        End With
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("http://help.example/wiki/index.php?title=SPI_DataFlash_Library")
    End Sub

    ''' <summary>
    ''' Runs WriteFileData on the UI thread with an output file, so no serial port is used; the
    ''' Const file is still written.
    ''' </summary>
    Private Sub ButtonWriteToFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonWriteToFile.Click
        SaveFileDialogWriteToFile.FileName = My.Settings.OutputFileName
        If SaveFileDialogWriteToFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            EnableControls(False)
            WriteFileData(SaveFileDialogWriteToFile.FileName)
            My.Settings.OutputFileName = SaveFileDialogWriteToFile.FileName
            EnableControls(True)
        End If
    End Sub

    Private Sub ButtonRefrehPortList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRefrehPortList.Click
        RefreshPorts()
    End Sub

    ''' <summary>
    ''' Called from both the UI thread and worker threads; the control updates it makes go through
    ''' the Invoke-based helpers.
    ''' </summary>
    Private Sub ErrorHandler(ByVal ex As System.Exception)
        ' Cancel aborts the worker thread, and Abort waits while that thread is in a Catch block,
        ' so the abort is not reported as an error.
        If TypeOf ex Is ThreadAbortException Then Return
        MessageBox.Show(ex.Message)
        If Me.SerialPortProgram.IsOpen Then SerialPortProgram.Close()
        EnableControls(True)
        SetButtonText(Me.ButtonProgram, "Program")
    End Sub

    ''' <summary>
    ''' Copies two embedded resources into the chosen folder, replacing any files with the same
    ''' names.
    ''' </summary>
    Private Sub ButtonExportLibrary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExportLibrary.Click
        If FolderBrowserDialogBascomExport.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim ASM As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            Dim IncStream As IO.Stream = ASM.GetManifestResourceStream("DataFlashProgram.SPI-Flash.inc")
            Dim BasStream As IO.Stream = ASM.GetManifestResourceStream("DataFlashProgram.SPI_DataFlash_Programmer.bas")

            Dim FS As New IO.FileStream(IO.Path.Combine(FolderBrowserDialogBascomExport.SelectedPath, "SPI-Flash.inc"), IO.FileMode.Create, IO.FileAccess.Write)
            IncStream.CopyTo(FS)
            FS.Close()

            FS = New IO.FileStream(IO.Path.Combine(FolderBrowserDialogBascomExport.SelectedPath, "SPI_DataFlash_Programmer.bas"), IO.FileMode.Create, IO.FileAccess.Write)
            BasStream.CopyTo(FS)
            FS.Close()
        End If
    End Sub

End Class
