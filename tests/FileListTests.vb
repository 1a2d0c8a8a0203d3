Imports System.IO
Imports System.IO.Ports

''' <summary>
''' The jobs that need no programmer board: start, file list, include file, ports, file lists and
''' Write to file, and the rules they rest on.
''' </summary>
<Collection("Form1")>
Public Class FileListTests

    <Fact>
    Public Sub LoadRestoresTheSavedPicksAndSetsTheTitle()
        ' Takes the first port the system lists, so the test needs at least one serial port; the
        ' picks are stored before the form is shown because loading the form reads them.
        Dim Port As String = SerialPort.GetPortNames()(0)
        Settings.ComPort = Port
        Settings.BaudRate = 57600
        Settings.IncludeFileName = "/tmp/addresses.inc"

        Dim Form As Form1 = ShowForm()

        Assert.Equal("SPI DataFlash Programmer 1.0", Form.Text)
        Assert.Equal(Port, Form.ComboBoxPort.SelectedItem)
        ' The baud rate is kept as the number 57600 but listed in the box as the text "57600".
        Assert.Equal("57600", Form.ComboBoxBaudrate.SelectedItem)
        Assert.Equal("/tmp/addresses.inc", Form.TextBoxAddressesInclude.Text)
        Form.Close()
    End Sub

    <Fact>
    Public Sub FileListShowsCountSizesAndAddresses()
        Dim Folder As String = NewFolder()
        Dim Data As String = MakeFile(Path.Combine(Folder, "data.bin"), 1024)
        ' Fifty pixels ten wide make a 10x5 image, which at two bytes a pixel converts to 100
        ' bytes.
        Dim Logo As String = MakePng(Path.Combine(Folder, "logo.png"), 10, Enumerable.Repeat(Color.Red, 50).ToArray())
        Dim Form As Form1 = ShowForm()
        Dim Files As TreeNodeCollection = Form.TreeViewFiles.Nodes

        AddFiles(Form, Data, Logo)
        Assert.Equal({"data.bin", "logo.png"}, Files.Cast(Of TreeNode).Select(Function(Node) Node.Text))
        ' Added images come ticked and other files unticked, and a ticked image counts at its
        ' converted size.
        Assert.False(Files(0).Checked)
        Assert.True(Files(1).Checked)

        Form.TreeViewFiles.SelectedNode = Files(1)
        ' The total is 1024 + 100 = 1124 bytes, and 1124 / 1024 = 1.0977 shows as 1.10Kb; the
        ' image follows data.bin's 1024 bytes, so its address is &H400.
        Assert.Equal("2 File(s), 1.10Kb, Selected: 100B (Converted to BIN 10x5px), Adress: &&H000400", Form.ToolStripStatusLabelFileInfo.Text)

        Form.ButtonMoveUp.PerformClick()
        Assert.Equal("logo.png", Files(0).Text)
        Assert.EndsWith("Adress: &&H000000", Form.ToolStripStatusLabelFileInfo.Text)
        Form.TreeViewFiles.SelectedNode = Files(1)
        ' With the image moved first, data.bin follows its 100 bytes, at &H64.
        Assert.EndsWith("Selected: 1024B, Adress: &&H000064", Form.ToolStripStatusLabelFileInfo.Text)

        ' Unticked, the image counts with its file's own size.
        Files(0).Checked = False
        Form.TreeViewFiles.SelectedNode = Files(0)
        Assert.EndsWith("Selected: " & New FileInfo(Logo).Length & "B, Adress: &&H000000", Form.ToolStripStatusLabelFileInfo.Text)

        ' The selected image moves back to the end, and Delete then removes that selected node,
        ' leaving only data.bin.
        Form.ButtonMoveDown.PerformClick()
        Assert.Equal("logo.png", Files(1).Text)
        Form.ButtonDelete.PerformClick()
        Assert.Equal(1, Files.Count)
        Assert.StartsWith("1 File(s), 1024B", Form.ToolStripStatusLabelFileInfo.Text)
        Form.Close()
    End Sub

    <Fact>
    Public Sub IncludeFileBaudRateAndPortPicksAreRemembered()
        Dim IncludeFile As String = Path.Combine(NewFolder(), "addresses.inc")
        Dim Form As Form1 = ShowForm()

        ' The path is typed into the dialog; the pick reaches Settings at once, and so does a path
        ' typed straight into the box.
        ClickAndAnswer(Form.ButtonSelectIncludeFile, IncludeFile)
        Assert.Equal(IncludeFile, Form.TextBoxAddressesInclude.Text)
        Assert.Equal(IncludeFile, Settings.IncludeFileName)
        Form.TextBoxAddressesInclude.Text = "typed.inc"
        Assert.Equal("typed.inc", Settings.IncludeFileName)

        ' The chosen text is stored in Settings as a number.
        Form.ComboBoxBaudrate.SelectedItem = "9600"
        Assert.Equal(9600, Settings.BaudRate)

        ' Refreshing the list keeps the remembered port even though it is not listed.
        Settings.ComPort = "/dev/unplugged"
        Form.ButtonRefrehPortList.PerformClick()
        Assert.Equal("/dev/unplugged", Settings.ComPort)
        ' Choosing a listed port replaces the remembered one.
        Form.ComboBoxPort.SelectedIndex = 0
        Assert.Equal(SerialPort.GetPortNames()(0), Settings.ComPort)
        Form.Close()
    End Sub

    <Fact>
    Public Sub FileListIsSavedRelativeToItsFileAndLoadedBack()
        Dim Folder As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(Folder, "my pics"))
        Dim Data As String = MakeFile(Path.Combine(Folder, "data.bin"), 10)
        ' The folder name holds a space, so the saved path shows whether it is kept as typed.
        Dim Logo As String = MakePng(Path.Combine(Folder, "my pics", "logo.png"), 1, Color.Blue)
        Dim ListFile As String = Path.Combine(Folder, "list.txt")
        Dim Form As Form1 = ShowForm()
        AddFiles(Form, Data, Logo)

        ClickAndAnswer(Form.ButtonSaveFileList, ListFile)
        ' Paths are saved relative to the list file's folder, with forward slashes, one per line
        ' and nothing else.
        Assert.Equal({"data.bin", "my pics/logo.png"}, File.ReadAllLines(ListFile))

        Form.ButtonDelete.PerformClick()
        ClickAndAnswer(Form.ButtonOpenFileList, ListFile)
        Dim Files As TreeNodeCollection = Form.TreeViewFiles.Nodes
        ' Loading turns each line back into a full path, kept in the node's Tag.
        Assert.Equal({Path.Combine(Folder, "data.bin"), Path.Combine(Folder, "my pics/logo.png")}, Files.Cast(Of TreeNode).Select(Function(Node) CStr(Node.Tag)))
        ' The list holds only paths, so the ticks seen after loading come from each file's type
        ' again.
        Assert.False(Files(0).Checked)
        Assert.True(Files(1).Checked)
        Form.Close()
    End Sub

    <Fact>
    Public Sub WriteToFilePacksTheFilesAndWritesTheirAddresses()
        Dim Folder As String = NewFolder()
        ' A 3x2 picture: white, black and red on the first row, lime, blue and white on the
        ' second.
        Dim Picture As String = MakePng(Path.Combine(Folder, "My Pic.png"), 3, Color.White, Color.Black, Color.Red, Color.Lime, Color.Blue, Color.White)
        Dim Raw As String = MakeFile(Path.Combine(Folder, "raw.bin"), 300)
        Dim Output As String = Path.Combine(Folder, "out.bin")
        Dim Form As Form1 = ShowForm()
        AddFiles(Form, Picture, Raw)
        Form.TextBoxAddressesInclude.Text = Path.Combine(Folder, "out.inc")

        ClickAndAnswer(Form.ButtonWriteToFile, Output)

        ' Each pixel in 16-bit 5-6-5 form, high byte first: white FFFF, black 0000, red F800, lime
        ' 07E0, blue 001F; six pixels give 12 bytes, and the raw file follows right after them.
        Dim Pixels() As Byte = {&HFF, &HFF, 0, 0, &HF8, 0, 7, &HE0, 0, &H1F, &HFF, &HFF}
        Assert.Equal(Pixels.Concat(File.ReadAllBytes(Raw)), File.ReadAllBytes(Output))
        ' Each name is the file name lowercased with the space dropped, and the picture's png
        ' becomes _bin because it is written converted; raw.bin starts at 12, after the picture,
        ' and 12 + 300 gives the total 312.
        Assert.Equal({"Const Flash_mypic_bin = 0", "Const Flash_mypic_bin_size = 12", "Const Flash_mypic_bin_width = 3", "Const Flash_mypic_bin_height = 2", "",
                      "Const Flash_raw_bin = 12", "Const Flash_raw_bin_size = 300", "",
                      "Const Flash_totalsize = 312"}, File.ReadAllLines(Path.Combine(Folder, "out.inc")))
        Assert.Equal(Output, Settings.OutputFileName)
        Form.Close()
    End Sub

    <Fact>
    Public Sub FileSizeStringSwitchesUnitsPastTheLimits()
        ' Up to 1024 bytes the size is shown in bytes; 1025 / 1024 = 1.0009 shows as 1.00Kb; Kb
        ' runs up to exactly 1 MiB, shown as 1024.00Kb, and one byte more switches to Mb.
        Assert.Equal("1024B", Form1.FileSizeString(1024))
        Assert.Equal("1.00Kb", Form1.FileSizeString(1025))
        Assert.Equal("1024.00Kb", Form1.FileSizeString(&H100000))
        Assert.Equal("1.00Mb", Form1.FileSizeString(&H100001))
    End Sub

    <Fact>
    Public Sub MakeRelativePathClimbsAndUnescapes()
        ' The base is a folder ending in a slash; the result keeps the space unescaped and climbs
        ' with ../ when the target lies outside the base.
        Assert.Equal("sub dir/a.png", Form1.MakeRelativePath("/list/", "/list/sub dir/a.png").TrimEnd("/"c))
        Assert.Equal("../a.png", Form1.MakeRelativePath("/list/", "/a.png").TrimEnd("/"c))
        ' An empty base is rejected with ArgumentNullException.
        Assert.Throws(Of ArgumentNullException)(Function() Form1.MakeRelativePath("", "/a.png"))
    End Sub

    <Fact>
    Public Sub ColorTo16RoundsEachChannelToTheNearestLevel()
        ' The form is only built, not shown, since ColorTo16 is private and is called by
        ' reflection.
        Dim Form As New Form1
        ' Red and blue have 31 levels and green 63: 4 / 255 * 31 = 0.49 and 2 / 255 * 63 = 0.49
        ' round to 0, while 5 / 255 * 31 = 0.61 and 3 / 255 * 63 = 0.74 round to 1, giving 1 << 11
        ' Or 1 << 5 Or 1 = &H821.
        Assert.Equal(CUShort(0), CallPrivate(Form, "ColorTo16", Color.FromArgb(4, 2, 4)))
        Assert.Equal(CUShort(&H821), CallPrivate(Form, "ColorTo16", Color.FromArgb(5, 3, 5)))
        Assert.Equal(CUShort(&HFFFF), CallPrivate(Form, "ColorTo16", Color.White))
    End Sub
End Class
