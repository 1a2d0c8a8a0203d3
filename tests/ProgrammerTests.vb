Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The serial cable with the programmer-board stand-in at its far end, joined as start.sh joins
''' them: two pseudo-terminals from socat, the program's end picked as the port. The board's flash
''' starts full of &amp;H5A, a used chip, so that what is erased or programmed shows.
''' </summary>
Friend Class Cable
    Implements IDisposable

    ''' <summary>
    ''' Bit pattern 01011010: programming can only clear bits, so data written over it without an
    ''' erase reads back as data And &amp;H5A.
    ''' </summary>
    Friend Const Used As Byte = &H5A
    Friend ReadOnly FlashFile As String
    Private ReadOnly Socat As Process
    Private ReadOnly Board As Process

    Public Sub New(Optional ByVal WithBoard As Boolean = True)
        Dim Folder As String = NewFolder()
        Dim Port As String = Path.Combine(Folder, "port")
        Dim BoardEnd As String = Path.Combine(Folder, "board")
        FlashFile = Path.Combine(Folder, "flash.bin")
        ' Two linked pseudo-terminals, one reached through Port and one through BoardEnd; raw and
        ' echo=0 let every byte pass unchanged and send none back to its sender.
        Socat = Process.Start(New ProcessStartInfo("socat", "pty,link=" & Port & ",raw,echo=0 pty,link=" & BoardEnd & ",raw,echo=0") With {.UseShellExecute = False})
        ' socat creates the links a moment after it starts.
        WaitFor(Function() File.Exists(Port) AndAlso File.Exists(BoardEnd))
        If WithBoard Then
            ' Exactly 16 MiB, the board's flash size, so the board keeps this content instead of
            ' erasing it all when it starts.
            File.WriteAllBytes(FlashFile, Enumerable.Repeat(Used, &H1000000).ToArray())
            Board = StartStub("ProgrammerBoard.exe", BoardEnd & " " & FlashFile)
            ' The board prints its ready line only after it has opened the port, so reading it
            ' keeps the test from clicking before the board listens.
            Board.StandardOutput.ReadLine()
        End If
        ' The program's own end of the cable is picked through Settings, as a user's choice would
        ' be.
        Settings.ComPort = Port
        Settings.BaudRate = 115200
    End Sub

    Friend Function Flash() As Byte()
        Return File.ReadAllBytes(FlashFile)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Board is Nothing when the cable was made without one.
        If Board IsNot Nothing Then Board.Kill()
        Socat.Kill()
    End Sub
End Class

''' <summary>
''' The jobs that talk to the programmer board: Program, Cancel, Read Flash Info, Bulk erase and
''' the time-out.
''' </summary>
<Collection("Form1")>
Public Class ProgrammerTests

    Private Shared Function Range(ByVal Data() As Byte, ByVal Start As Integer, ByVal Count As Integer) As IEnumerable(Of Byte)
        Return Data.Skip(Start).Take(Count)
    End Function

    ''' <summary>
    ''' Adds the files, picks an include file and the two options, and clicks Program; the run goes
    ''' on in the background.
    ''' </summary>
    Private Shared Function StartProgram(ByVal SkipErase As Boolean, ByVal Validate As Boolean, ByVal ParamArray FileNames() As String) As Form1
        Dim Form As Form1 = ShowForm()
        AddFiles(Form, FileNames)
        Form.TextBoxAddressesInclude.Text = Path.Combine(NewFolder(), "flash.inc")
        Form.CheckBoxSkipErase.Checked = SkipErase
        Form.CheckBoxValidate.Checked = Validate
        ' The click returns while the run goes on on other threads, so callers must wait for its
        ' end.
        Form.ButtonProgram.PerformClick()
        Return Form
    End Function

    Private Shared Function Program(ByVal SkipErase As Boolean, ByVal Validate As Boolean, ByVal ParamArray FileNames() As String) As Form1
        Dim Form As Form1 = StartProgram(SkipErase, Validate, FileNames)
        ' The button shows another caption during a run and reads Program again once the run ends.
        WaitFor(Function() Form.ButtonProgram.Text = "Program")
        Return Form
    End Function

    <Fact>
    Public Sub ProgramWritesEachFileAtItsIncludeAddressInErasedSectors()
        Using Board As New Cable()
            Dim Folder As String = NewFolder()
            Dim Picture As String = MakePng(Path.Combine(Folder, "pic.png"), 2, Color.Red, Color.Blue)
            ' 70000 bytes from address 4 end at 70004 = 273 * 256 + 116, past the first sector's
            ' &H10000 = 65536 bytes and before &H20000, so the data spans sectors 0 and 1.
            Dim Raw As String = MakeFile(Path.Combine(Folder, "raw.bin"), 70000)

            Dim Form As Form1 = Program(False, False, Picture, Raw)

            ' Red and blue in a 2x1 image convert to the four bytes F8 00 00 1F, so raw.bin is
            ' placed at address 4.
            Assert.Contains("Const Flash_raw_bin = 4", File.ReadAllLines(Form.TextBoxAddressesInclude.Text))
            Dim Flash() As Byte = Board.Flash()
            Assert.Equal(New Byte() {&HF8, 0, 0, &H1F}, Range(Flash, 0, 4))
            ' The last 116 bytes stand in a page of their own, padded and sent after the rest.
            Assert.Equal(File.ReadAllBytes(Raw), Range(Flash, 4, 70000))
            ' Sectors 0 and 1 were erased before their first page; sector 2 was left alone.
            Assert.True(Range(Flash, 70004, &H20000 - 70004).All(Function(B) B = &HFF))
            Assert.True(Range(Flash, &H20000, &H10000).All(Function(B) B = Cable.Used))
            ' The port is closed once the run ends.
            Assert.False(Form.SerialPortProgram.IsOpen)
            Form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SkipErasingProgramsOverWhatTheSectorHeld()
        Using Board As New Cable()
            Dim Raw As String = MakeFile(Path.Combine(NewFolder(), "raw.bin"), 300)

            Program(True, False, Raw).Close()

            Dim Flash() As Byte = Board.Flash()
            ' No sector was erased, so each programmed byte reads back as the data byte And &H5A.
            Assert.Equal(File.ReadAllBytes(Raw).Select(Function(B) B And Cable.Used), Range(Flash, 0, 300))
            ' The rest of sector 0 still holds the used pattern, as nothing was erased.
            Assert.True(Range(Flash, 300, &H10000 - 300).All(Function(B) B = Cable.Used))
        End Using
    End Sub

    <Fact>
    Public Sub ValidateReadsEachPageBackAfterItIsWritten()
        Using Board As New Cable()
            Dim Raw As String = MakeFile(Path.Combine(NewFolder(), "raw.bin"), 300)

            Dim Form As Form1 = Program(False, True, Raw)

            ' The status line ends empty, with no error text such as the time-out's.
            Assert.Equal("", Form.ToolStripStatusLabel1.Text)
            Assert.Equal(File.ReadAllBytes(Raw), Range(Board.Flash(), 0, 300))
            Form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsTheProgramAndClosesThePort()
        Using Board As New Cable()
            ' 4,000,000 bytes are about 15,625 pages, so the run is still writing when the button
            ' is clicked again.
            Dim Form As Form1 = StartProgram(False, False, MakeFile(Path.Combine(NewFolder(), "big.bin"), 4000000))
            WaitFor(Function() Form.ToolStripStatusLabel1.Text.Contains("writing page"))

            ' While a run is going, the Program button cancels it.
            Form.ButtonProgram.PerformClick()

            ' Checked at once, with no wait: the caption, the port and the other buttons are back
            ' before the click returns.
            Assert.Equal("Program", Form.ButtonProgram.Text)
            Assert.False(Form.SerialPortProgram.IsOpen)
            Assert.True(Form.ButtonRDID.Enabled)
            Form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ReadFlashInfoDumpsTheIdentificationBlock()
        Using Board As New Cable()
            Dim Form As Form1 = ShowForm()

            ' The read runs in the background and shows the identification bytes in TextBox1 when
            ' it is done.
            Form.ButtonRDID.PerformClick()
            WaitFor(Function() Form.TextBox1.Visible)

            Dim Lines() As String = Form.TextBox1.Text.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
            ' One line for each of the board's 81 identification bytes.
            Assert.Equal(81, Lines.Length)
            ' Each line gives the byte's 1-based position in decimal, a printable character if
            ' there is one, then the byte in hex: byte 2 is the size code 24 = &H18, as 2^24 is 16
            ' MiB, and byte &H10 = 16 is Q, &H51, at position 17.
            Assert.Equal("[01]   01", Lines(0))
            Assert.Equal("[03]   18", Lines(2))
            Assert.Equal("[17] Q 51", Lines(16))
            ' The port is closed again once the read is done.
            Assert.False(Form.SerialPortProgram.IsOpen)
            Form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub BulkEraseErasesTheWholeChip()
        Using Board As New Cable()
            Dim Form As Form1 = ShowForm()

            Form.ButtonBulkErase.PerformClick()
            ' The test waits for the file info line to read as it does for an empty list before it
            ' looks at the flash.
            WaitFor(Function() Form.ToolStripStatusLabelFileInfo.Text = "0 File(s), 0B")

            ' Every one of the 16 MiB bytes, all &H5A before, now reads &HFF.
            Assert.True(Board.Flash().All(Function(B) B = &HFF))
            Form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub NoBoardAnsweringTimesOut()
        ' Only the cable: the program's port opens, but nothing at the far end ever answers.
        Using New Cable(WithBoard:=False)
            Dim Form As Form1 = ShowForm()

            Form.ButtonRDID.PerformClick()
            ' With no reply, the time-out puts this text in the status line.
            WaitFor(Function() Form.ToolStripStatusLabel1.Text = "Error - Timed out")

            ' The buttons come back after the error is shown, so they are waited for on their own.
            WaitFor(Function() Form.ButtonRDID.Enabled)
            Assert.False(Form.SerialPortProgram.IsOpen)
            Form.Close()
        End Using
    End Sub
End Class
