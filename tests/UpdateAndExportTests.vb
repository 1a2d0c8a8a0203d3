Imports System.IO

<Collection("Form1")>
Public Class UpdateAndExportTests

    <Fact>
    Public Sub UpdateCheckFindsOnlyANewerVersion()
        ' The address that Form1_Load checks; http_proxy leads it to the stand-in.
        Const UpdateUrl As String = "http://updates.example/downloads/dataflash/updates.xml"
        ' Keeps the original file text so the finally block can put it back, and so the last
        ' assertion can run against that original text.
        Dim SameVersion As String = File.ReadAllText(UpdateServerFixture.UpdateXml)
        Try
            ' Swaps in a feed with version 1.1 and its own url, so FindNewerVersion should return
            ' that element.
            File.WriteAllText(UpdateServerFixture.UpdateXml, "<update><version>1.1</version><url>http://updates.example/new</url></update>")
            Assert.Equal("http://updates.example/new", AutoUpdateHelper.FindNewerVersion(UpdateUrl).<url>.Value)
        Finally
            ' Restores the original even when the assertion fails, so other tests in the Form1
            ' collection see it unchanged.
            File.WriteAllText(UpdateServerFixture.UpdateXml, SameVersion)
        End Try
        ' With the original text back, FindNewerVersion should find nothing newer and return
        ' Nothing.
        Assert.Null(AutoUpdateHelper.FindNewerVersion(UpdateUrl))
    End Sub

    <Fact>
    Public Sub ExportWritesTheEmbeddedBascomFiles()
        Dim Folder As String = NewFolder()
        Dim Form As Form1 = ShowForm()
        Form.FolderBrowserDialogBascomExport.SelectedPath = Folder

        ClickAndAnswer(Form.ButtonExportLibrary, "")

        For Each Name As String In {"SPI-Flash.inc", "SPI_DataFlash_Programmer.bas"}
            ' The manifest resource names are the file names prefixed with "DataFlashProgram.".
            Using Embedded As New StreamReader(GetType(Form1).Assembly.GetManifestResourceStream("DataFlashProgram." & Name))
                ' Each exported file must match its embedded resource text exactly.
                Assert.Equal(Embedded.ReadToEnd(), File.ReadAllText(Path.Combine(Folder, Name)))
            End Using
        Next
        Form.Close()
    End Sub
End Class
