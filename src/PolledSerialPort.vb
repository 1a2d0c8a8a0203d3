Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Form1's port. Mono's SerialPort throws NotImplementedException from ReceivedBytesThreshold and
''' never raises DataReceived, and Form1 needs both. This port keeps the threshold itself and, while
''' it is open, raises its own DataReceived once that many bytes are buffered, as the .NET port does.
''' </summary>
Public Class PolledSerialPort
    Inherits SerialPort

    Public Shadows Event DataReceived As SerialDataReceivedEventHandler

    ''' <summary>
    ''' The number of buffered bytes that raises DataReceived.
    ''' </summary>
    Public Shadows Property ReceivedBytesThreshold As Integer = 1

    Private PollThread As Thread

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyBase.New(Container)
    End Sub

    Public Shadows Sub Open()
        MyBase.Open()
        PollThread = New Thread(AddressOf Poll)
        PollThread.IsBackground = True
        PollThread.Start()
    End Sub

    ''' <summary>
    ''' Runs until the port is closed, or until a later Open starts another poll.
    ''' </summary>
    Private Sub Poll()
        Dim Args As SerialDataReceivedEventArgs = CType(Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {SerialData.Chars}, Nothing), SerialDataReceivedEventArgs)
        Try
            Do While IsOpen AndAlso PollThread Is Thread.CurrentThread
                If BytesToRead >= ReceivedBytesThreshold Then
                    RaiseEvent DataReceived(Me, Args)
                Else
                    Thread.Sleep(1)
                End If
            Loop
        Catch ex As Exception
            ' The port was closed while it was being read.
        End Try
    End Sub
End Class
