' Stand-in for the update server, not the server itself. It listens on 127.0.0.1 at the port named
' first on its command line and answers every HTTP GET, whatever its path, with the update XML file
' named second, read anew for each request. The program reaches it through http_proxy.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module UpdateServer
    Sub Main(ByVal Args() As String)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Try
                    Dim Stream As NetworkStream = Client.GetStream()
                    Dim Reader As New StreamReader(Stream, Encoding.ASCII)
                    ' The request line and headers end at a blank line.
                    Do Until String.IsNullOrEmpty(Reader.ReadLine())
                    Loop
                    Dim Body() As Byte = File.ReadAllBytes(Args(1))
                    Dim Header() As Byte = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/xml" & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                    Stream.Write(Header, 0, Header.Length)
                    Stream.Write(Body, 0, Body.Length)
                Catch ex As IOException
                    ' The client hung up early; the next one is served as usual.
                End Try
            End Using
        Loop
    End Sub
End Module
