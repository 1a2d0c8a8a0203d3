Imports System.Threading

''' <summary>
''' Form1's time-out timer. Form1 starts it on its worker threads, and Mono's Windows Forms timer,
''' started on a thread without a message queue, waits until some window is activated before it
''' ticks at all. This timer ticks on a thread-pool thread instead, Interval milliseconds after it
''' is started and then every Interval, until it is stopped. Form1's Tick handler reaches the form
''' through its Invoke helpers.
''' </summary>
Public Class ThreadedTimer
    Inherits System.Windows.Forms.Timer

    Private Running As Boolean
    Private ReadOnly Clock As New Threading.Timer(AddressOf Elapsed)

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyBase.New(Container)
    End Sub

    Public Overrides Property Enabled As Boolean
        Get
            Return Running
        End Get
        Set(ByVal value As Boolean)
            Running = value
            Clock.Change(If(value, Interval, Timeout.Infinite), Interval)
        End Set
    End Property

    Private Sub Elapsed(ByVal State As Object)
        If Running Then OnTick(EventArgs.Empty)
    End Sub
End Class
