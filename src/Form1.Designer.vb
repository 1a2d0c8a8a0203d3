<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TreeViewFiles = New System.Windows.Forms.TreeView()
        Me.ButtonAddFiles = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ButtonProgram = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ComboBoxPort = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ComboBoxBaudrate = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxAddressesInclude = New System.Windows.Forms.TextBox()
        Me.ButtonSelectIncludeFile = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.SerialPortProgram = New DataFlashProgram.PolledSerialPort(Me.components)
        Me.ButtonRDID = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.CheckBoxValidate = New System.Windows.Forms.CheckBox()
        Me.ButtonMoveUp = New System.Windows.Forms.Button()
        Me.ButtonMoveDown = New System.Windows.Forms.Button()
        Me.ButtonDelete = New System.Windows.Forms.Button()
        Me.ButtonBulkErase = New System.Windows.Forms.Button()
        Me.CheckBoxSkipErase = New System.Windows.Forms.CheckBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabelFileInfo = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TimerTimeout = New DataFlashProgram.ThreadedTimer(Me.components)
        Me.TimerTransferSpeed = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonOpenFileList = New System.Windows.Forms.Button()
        Me.ButtonSaveFileList = New System.Windows.Forms.Button()
        Me.OpenFileDialogFileList = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialogFileList = New System.Windows.Forms.SaveFileDialog()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.ButtonWriteToFile = New System.Windows.Forms.Button()
        Me.SaveFileDialogWriteToFile = New System.Windows.Forms.SaveFileDialog()
        Me.ButtonRefrehPortList = New System.Windows.Forms.Button()
        Me.ButtonExportLibrary = New System.Windows.Forms.Button()
        Me.FolderBrowserDialogBascomExport = New System.Windows.Forms.FolderBrowserDialog()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TreeViewFiles
        '
        Me.TreeViewFiles.CheckBoxes = True
        Me.TreeViewFiles.Location = New System.Drawing.Point(12, 12)
        Me.TreeViewFiles.Name = "TreeViewFiles"
        Me.TreeViewFiles.Size = New System.Drawing.Size(231, 327)
        Me.TreeViewFiles.TabIndex = 0
        '
        'ButtonAddFiles
        '
        Me.ButtonAddFiles.Location = New System.Drawing.Point(12, 345)
        Me.ButtonAddFiles.Name = "ButtonAddFiles"
        Me.ButtonAddFiles.Size = New System.Drawing.Size(77, 23)
        Me.ButtonAddFiles.TabIndex = 1
        Me.ButtonAddFiles.Text = "Add File(s)..."
        Me.ButtonAddFiles.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        Me.OpenFileDialog1.Filter = "All Files|*.*"
        Me.OpenFileDialog1.Multiselect = True
        Me.OpenFileDialog1.RestoreDirectory = True
        '
        'ButtonProgram
        '
        Me.ButtonProgram.Location = New System.Drawing.Point(249, 161)
        Me.ButtonProgram.Name = "ButtonProgram"
        Me.ButtonProgram.Size = New System.Drawing.Size(141, 23)
        Me.ButtonProgram.TabIndex = 2
        Me.ButtonProgram.Text = "Program"
        Me.ButtonProgram.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(249, 51)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(26, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Port"
        '
        'ComboBoxPort
        '
        Me.ComboBoxPort.FormattingEnabled = True
        Me.ComboBoxPort.Location = New System.Drawing.Point(249, 67)
        Me.ComboBoxPort.Name = "ComboBoxPort"
        Me.ComboBoxPort.Size = New System.Drawing.Size(110, 21)
        Me.ComboBoxPort.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(249, 91)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Baud rate"
        '
        'ComboBoxBaudrate
        '
        Me.ComboBoxBaudrate.FormattingEnabled = True
        Me.ComboBoxBaudrate.Items.AddRange(New Object() {"600", "1200", "2400", "4800", "9600", "14400", "19200", "28800", "38400", "56000", "57600", "115200"})
        Me.ComboBoxBaudrate.Location = New System.Drawing.Point(249, 107)
        Me.ComboBoxBaudrate.Name = "ComboBoxBaudrate"
        Me.ComboBoxBaudrate.Size = New System.Drawing.Size(141, 21)
        Me.ComboBoxBaudrate.TabIndex = 6
        Me.ComboBoxBaudrate.Text = "115200"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(249, 12)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(200, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Generated include file with binary offsets:"
        '
        'TextBoxAddressesInclude
        '
        Me.TextBoxAddressesInclude.Location = New System.Drawing.Point(249, 28)
        Me.TextBoxAddressesInclude.Name = "TextBoxAddressesInclude"
        Me.TextBoxAddressesInclude.Size = New System.Drawing.Size(248, 20)
        Me.TextBoxAddressesInclude.TabIndex = 8
        '
        'ButtonSelectIncludeFile
        '
        Me.ButtonSelectIncludeFile.Location = New System.Drawing.Point(503, 26)
        Me.ButtonSelectIncludeFile.Name = "ButtonSelectIncludeFile"
        Me.ButtonSelectIncludeFile.Size = New System.Drawing.Size(65, 23)
        Me.ButtonSelectIncludeFile.TabIndex = 9
        Me.ButtonSelectIncludeFile.Text = "Select..."
        Me.ButtonSelectIncludeFile.UseVisualStyleBackColor = True
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.DefaultExt = "inc"
        Me.SaveFileDialog1.Filter = "Bascom Include File|*.inc"
        Me.SaveFileDialog1.RestoreDirectory = True
        '
        'ButtonRDID
        '
        Me.ButtonRDID.Location = New System.Drawing.Point(249, 190)
        Me.ButtonRDID.Name = "ButtonRDID"
        Me.ButtonRDID.Size = New System.Drawing.Size(141, 23)
        Me.ButtonRDID.TabIndex = 11
        Me.ButtonRDID.Text = "Read Flash Info"
        Me.ButtonRDID.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(396, 66)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(172, 302)
        Me.TextBox1.TabIndex = 12
        Me.TextBox1.Visible = False
        '
        'CheckBoxValidate
        '
        Me.CheckBoxValidate.AutoSize = True
        Me.CheckBoxValidate.Location = New System.Drawing.Point(296, 125)
        Me.CheckBoxValidate.Name = "CheckBoxValidate"
        Me.CheckBoxValidate.Size = New System.Drawing.Size(64, 17)
        Me.CheckBoxValidate.TabIndex = 13
        Me.CheckBoxValidate.Text = "Validate"
        Me.CheckBoxValidate.UseVisualStyleBackColor = True
        Me.CheckBoxValidate.Visible = False
        '
        'ButtonMoveUp
        '
        Me.ButtonMoveUp.Location = New System.Drawing.Point(95, 345)
        Me.ButtonMoveUp.Name = "ButtonMoveUp"
        Me.ButtonMoveUp.Size = New System.Drawing.Size(33, 23)
        Me.ButtonMoveUp.TabIndex = 14
        Me.ButtonMoveUp.Text = "Up"
        Me.ButtonMoveUp.UseVisualStyleBackColor = True
        '
        'ButtonMoveDown
        '
        Me.ButtonMoveDown.Location = New System.Drawing.Point(134, 345)
        Me.ButtonMoveDown.Name = "ButtonMoveDown"
        Me.ButtonMoveDown.Size = New System.Drawing.Size(53, 23)
        Me.ButtonMoveDown.TabIndex = 15
        Me.ButtonMoveDown.Text = "Down"
        Me.ButtonMoveDown.UseVisualStyleBackColor = True
        '
        'ButtonDelete
        '
        Me.ButtonDelete.Location = New System.Drawing.Point(193, 345)
        Me.ButtonDelete.Name = "ButtonDelete"
        Me.ButtonDelete.Size = New System.Drawing.Size(50, 23)
        Me.ButtonDelete.TabIndex = 16
        Me.ButtonDelete.Text = "Delete"
        Me.ButtonDelete.UseVisualStyleBackColor = True
        '
        'ButtonBulkErase
        '
        Me.ButtonBulkErase.Location = New System.Drawing.Point(249, 219)
        Me.ButtonBulkErase.Name = "ButtonBulkErase"
        Me.ButtonBulkErase.Size = New System.Drawing.Size(141, 23)
        Me.ButtonBulkErase.TabIndex = 17
        Me.ButtonBulkErase.Text = "Bulk erase"
        Me.ButtonBulkErase.UseVisualStyleBackColor = True
        '
        'CheckBoxSkipErase
        '
        Me.CheckBoxSkipErase.AutoSize = True
        Me.CheckBoxSkipErase.Location = New System.Drawing.Point(249, 138)
        Me.CheckBoxSkipErase.Name = "CheckBoxSkipErase"
        Me.CheckBoxSkipErase.Size = New System.Drawing.Size(121, 17)
        Me.CheckBoxSkipErase.TabIndex = 18
        Me.CheckBoxSkipErase.Text = "Skip erasing sectors"
        Me.CheckBoxSkipErase.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabelFileInfo, Me.ToolStripStatusLabel1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 376)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(576, 22)
        Me.StatusStrip1.TabIndex = 19
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabelFileInfo
        '
        Me.ToolStripStatusLabelFileInfo.Name = "ToolStripStatusLabelFileInfo"
        Me.ToolStripStatusLabelFileInfo.Size = New System.Drawing.Size(120, 17)
        Me.ToolStripStatusLabelFileInfo.Text = "ToolStripStatusLabel2"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(120, 17)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'TimerTimeout
        '
        Me.TimerTimeout.Interval = 1000
        '
        'TimerTransferSpeed
        '
        Me.TimerTransferSpeed.Interval = 1000
        '
        'ButtonOpenFileList
        '
        Me.ButtonOpenFileList.Location = New System.Drawing.Point(249, 316)
        Me.ButtonOpenFileList.Name = "ButtonOpenFileList"
        Me.ButtonOpenFileList.Size = New System.Drawing.Size(141, 23)
        Me.ButtonOpenFileList.TabIndex = 20
        Me.ButtonOpenFileList.Text = "Load file list..."
        Me.ButtonOpenFileList.UseVisualStyleBackColor = True
        '
        'ButtonSaveFileList
        '
        Me.ButtonSaveFileList.Location = New System.Drawing.Point(249, 345)
        Me.ButtonSaveFileList.Name = "ButtonSaveFileList"
        Me.ButtonSaveFileList.Size = New System.Drawing.Size(141, 23)
        Me.ButtonSaveFileList.TabIndex = 21
        Me.ButtonSaveFileList.Text = "Save file list..."
        Me.ButtonSaveFileList.UseVisualStyleBackColor = True
        '
        'OpenFileDialogFileList
        '
        Me.OpenFileDialogFileList.DefaultExt = "txt"
        Me.OpenFileDialogFileList.FileName = "FileList.txt"
        Me.OpenFileDialogFileList.Filter = "Text Files|*.txt"
        Me.OpenFileDialogFileList.RestoreDirectory = True
        '
        'SaveFileDialogFileList
        '
        Me.SaveFileDialogFileList.DefaultExt = "txt"
        Me.SaveFileDialogFileList.FileName = "FileList.txt"
        Me.SaveFileDialogFileList.Filter = "Text Files|*.txt"
        Me.SaveFileDialogFileList.RestoreDirectory = True
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(506, 9)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(62, 13)
        Me.LinkLabel1.TabIndex = 22
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Online Help"
        '
        'ButtonWriteToFile
        '
        Me.ButtonWriteToFile.Location = New System.Drawing.Point(249, 248)
        Me.ButtonWriteToFile.Name = "ButtonWriteToFile"
        Me.ButtonWriteToFile.Size = New System.Drawing.Size(141, 23)
        Me.ButtonWriteToFile.TabIndex = 23
        Me.ButtonWriteToFile.Text = "Write to file..."
        Me.ButtonWriteToFile.UseVisualStyleBackColor = True
        '
        'SaveFileDialogWriteToFile
        '
        Me.SaveFileDialogWriteToFile.DefaultExt = "bin"
        Me.SaveFileDialogWriteToFile.Filter = "Binary File|*.bin"
        Me.SaveFileDialogWriteToFile.RestoreDirectory = True
        '
        'ButtonRefrehPortList
        '
        Me.ButtonRefrehPortList.Location = New System.Drawing.Point(365, 65)
        Me.ButtonRefrehPortList.Name = "ButtonRefrehPortList"
        Me.ButtonRefrehPortList.Size = New System.Drawing.Size(25, 23)
        Me.ButtonRefrehPortList.TabIndex = 24
        Me.ButtonRefrehPortList.Text = "R"
        Me.ButtonRefrehPortList.UseVisualStyleBackColor = True
        '
        'ButtonExportLibrary
        '
        Me.ButtonExportLibrary.Location = New System.Drawing.Point(249, 287)
        Me.ButtonExportLibrary.Name = "ButtonExportLibrary"
        Me.ButtonExportLibrary.Size = New System.Drawing.Size(141, 23)
        Me.ButtonExportLibrary.TabIndex = 25
        Me.ButtonExportLibrary.Text = "Export Bascom files..."
        Me.ButtonExportLibrary.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(576, 398)
        Me.Controls.Add(Me.ButtonExportLibrary)
        Me.Controls.Add(Me.ButtonRefrehPortList)
        Me.Controls.Add(Me.ButtonWriteToFile)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.ButtonSaveFileList)
        Me.Controls.Add(Me.ButtonOpenFileList)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ButtonBulkErase)
        Me.Controls.Add(Me.ButtonDelete)
        Me.Controls.Add(Me.ButtonMoveDown)
        Me.Controls.Add(Me.ButtonMoveUp)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.ButtonRDID)
        Me.Controls.Add(Me.ButtonSelectIncludeFile)
        Me.Controls.Add(Me.TextBoxAddressesInclude)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.ComboBoxBaudrate)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ComboBoxPort)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ButtonProgram)
        Me.Controls.Add(Me.ButtonAddFiles)
        Me.Controls.Add(Me.TreeViewFiles)
        Me.Controls.Add(Me.CheckBoxSkipErase)
        Me.Controls.Add(Me.CheckBoxValidate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "SPI DataFlash Programmer"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TreeViewFiles As System.Windows.Forms.TreeView
    Friend WithEvents ButtonAddFiles As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ButtonProgram As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxPort As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxBaudrate As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextBoxAddressesInclude As System.Windows.Forms.TextBox
    Friend WithEvents ButtonSelectIncludeFile As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents SerialPortProgram As DataFlashProgram.PolledSerialPort
    Friend WithEvents ButtonRDID As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxValidate As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonMoveUp As System.Windows.Forms.Button
    Friend WithEvents ButtonMoveDown As System.Windows.Forms.Button
    Friend WithEvents ButtonDelete As System.Windows.Forms.Button
    Friend WithEvents ButtonBulkErase As System.Windows.Forms.Button
    Friend WithEvents CheckBoxSkipErase As System.Windows.Forms.CheckBox
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabelFileInfo As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TimerTimeout As DataFlashProgram.ThreadedTimer
    Friend WithEvents TimerTransferSpeed As System.Windows.Forms.Timer
    Friend WithEvents ButtonOpenFileList As System.Windows.Forms.Button
    Friend WithEvents ButtonSaveFileList As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialogFileList As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialogFileList As System.Windows.Forms.SaveFileDialog
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents ButtonWriteToFile As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialogWriteToFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ButtonRefrehPortList As System.Windows.Forms.Button
    Friend WithEvents ButtonExportLibrary As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialogBascomExport As System.Windows.Forms.FolderBrowserDialog

End Class
