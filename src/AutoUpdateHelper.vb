Imports System.Net
Imports System.Threading

''' <summary>
''' Looks for a newer version of the program on the update server when the program starts.
''' </summary>
Public Class AutoUpdateHelper

    ''' <summary>
    ''' Fetches the update XML, for example &lt;update&gt;&lt;version&gt;1.1&lt;/version&gt;&lt;url&gt;...&lt;/url&gt;&lt;/update&gt;,
    ''' on a background thread, so the form starts at once. When it names a newer version, the user
    ''' is told and may open its download address. Otherwise nothing is said.
    ''' </summary>
    Public Shared Sub CheckUpdate(ByVal UpdateUrl As String)
        Dim CheckThread As New Thread(Sub() OfferUpdate(FindNewerVersion(UpdateUrl)))
        CheckThread.IsBackground = True
        CheckThread.Start()
    End Sub

    ''' <summary>
    ''' Returns the update XML when it names a version newer than the program's, else Nothing. A
    ''' server that can't be reached, or an answer that can't be read, gives Nothing too.
    ''' </summary>
    Friend Shared Function FindNewerVersion(ByVal UpdateUrl As String) As XElement
        Try
            Using Client As New WebClient
                Dim Update As XElement = XElement.Parse(Client.DownloadString(UpdateUrl))
                If New Version(Update.<version>.Value) > My.Application.Info.Version Then Return Update
            End Using
        Catch ex As Exception
            ' The program starts as usual without a word.
        End Try
        Return Nothing
    End Function

    Private Shared Sub OfferUpdate(ByVal Update As XElement)
        If Update Is Nothing Then Exit Sub
        If MessageBox.Show("Version " & Update.<version>.Value & " is available." & vbNewLine & "Open its download page?", "Update", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
            Try
                Process.Start(Update.<url>.Value)
            Catch ex As Exception
                ' Without a browser the address is shown instead, so the program keeps running.
                MessageBox.Show(ex.Message & vbNewLine & Update.<url>.Value, "Update")
            End Try
        End If
    End Sub
End Class
