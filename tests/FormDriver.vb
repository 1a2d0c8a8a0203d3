Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The update-server stand-in that Form1_Load's update check reaches through http_proxy, so that no
''' test calls the real host. It serves UpdateXml, which offers the program's own version unless a
''' test says otherwise. Every test class that shows Form1 is in this collection.
''' </summary>
<CollectionDefinition("Form1")>
Public Class UpdateServerFixture
    Implements ICollectionFixture(Of UpdateServerFixture), IDisposable

    Friend Shared ReadOnly UpdateXml As String = Path.Combine(NewFolder(), "updates.xml")
    Private ReadOnly Server As Process

    Public Sub New()
        File.WriteAllText(UpdateXml, "<update><version>1.0</version><url>http://updates.example/</url></update>")
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & Port)
        Server = StartStub("UpdateServer.exe", Port & " " & UpdateXml)
        WaitFor(Function() Listens(Port))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub

    Private Shared Function Listens(ByVal Port As Integer) As Boolean
        Try
            Using Client As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Drives Form1 the way a user does: the form is shown, its buttons are clicked, and its dialogs
''' are answered by typing into them.
''' </summary>
Module FormDriver
    Friend ReadOnly Property Settings As DataFlashProgram.My.MySettings
        Get
            Return Global.DataFlashProgram.My.Settings
        End Get
    End Property

    Friend Function StartStub(ByVal Exe As String, ByVal Arguments As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Exe) & " " & Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
    End Function

    Friend Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    Friend Function ShowForm() As Form1
        Dim Form As New Form1
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    ''' <summary>
    ''' Clicks the button and answers the dialog that it opens, once that is the active window: the
    ''' answer is typed into the dialog's focused box over what it holds (unless it is ""), then
    ''' Enter is pressed. A dialog still open after some seconds is escaped, so that the test goes on
    ''' to fail instead of hanging.
    ''' </summary>
    Friend Sub ClickAndAnswer(ByVal Button As Button, ByVal Answer As String)
        Dim Keys As New Timer With {.Interval = 500}
        Dim Ticks As Integer = 0
        Dim Stage As Integer = 0
        AddHandler Keys.Tick, Sub()
                                  Ticks += 1
                                  If Ticks > 20 Then SendKeys.Send("{ESC}")
                                  If Form.ActiveForm Is Nothing OrElse TypeOf Form.ActiveForm Is Form1 Then Exit Sub
                                  Stage += 1
                                  If Stage = 1 AndAlso Answer <> "" Then SendKeys.Send("{END}+{HOME}" & Answer)
                                  If Stage = 2 Then SendKeys.Send("{ENTER}")
                              End Sub
        Keys.Start()
        Button.PerformClick()
        Keys.Dispose()
    End Sub

    Friend Sub AddFiles(ByVal Form As Form1, ByVal ParamArray FileNames() As String)
        For Each FileName As String In FileNames
            ClickAndAnswer(Form.ButtonAddFiles, FileName)
        Next
    End Sub

    ''' <summary>
    ''' Keeps the form's messages flowing, so that worker threads' Invoke calls complete, until the
    ''' condition holds.
    ''' </summary>
    Friend Sub WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 30)
        Dim Timeout As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            Assert.True(Now < Timeout, "timed out waiting")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Friend Function CallPrivate(ByVal Form As Form1, ByVal Name As String, ByVal ParamArray Arguments() As Object) As Object
        Return GetType(Form1).GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, Arguments)
    End Function

    ''' <summary>
    ''' Writes a PNG whose pixels are given row by row.
    ''' </summary>
    Friend Function MakePng(ByVal FileName As String, ByVal Width As Integer, ByVal ParamArray Pixels() As Color) As String
        Using Image As New Bitmap(Width, Pixels.Length \ Width)
            For I As Integer = 0 To Pixels.Length - 1
                Image.SetPixel(I Mod Width, I \ Width, Pixels(I))
            Next
            Image.Save(FileName, Imaging.ImageFormat.Png)
        End Using
        Return FileName
    End Function

    Friend Function MakeFile(ByVal FileName As String, ByVal Size As Integer) As String
        Dim Data(Size - 1) As Byte
        Dim Random As New Random(Size)
        Random.NextBytes(Data)
        File.WriteAllBytes(FileName, Data)
        Return FileName
    End Function
End Module
