' Stand-in for the programmer board: an AVR running SPI_DataFlash_Programmer.bas with a 16 MiB SPI
' NOR flash on it. Not the board itself. It speaks the board's serial protocol on the pseudo-terminal
' named first on its command line and keeps the flash's contents in the file named second.
Imports System.IO

Module ProgrammerBoard
    Const FlashSize As Integer = &H1000000
    Const SectorSize As Integer = &H10000
    Const PageSize As Integer = 256
    Const Ready As Byte = &HF0

    ''' <summary>
    ''' The port is read and written through two streams: one FileStream for both sends back what
    ''' it has buffered from a read.
    ''' </summary>
    Private PortIn As FileStream
    Private PortOut As FileStream
    Private Flash As FileStream

    Sub Main(ByVal Args() As String)
        Flash = New FileStream(Args(1), FileMode.OpenOrCreate, FileAccess.ReadWrite)
        If Flash.Length <> FlashSize Then EraseRange(0, FlashSize)
        PortIn = New FileStream(Args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        PortOut = New FileStream(Args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Console.WriteLine("Programmer board ready on " & Args(0))

        Dim CommandMode As Boolean = False
        Do
            Dim Command As Byte = ReadBytes(1)(0)
            If Not CommandMode Then
                ' While idle, only &HAA is heard: it starts a session.
                If Command = &HAA Then
                    CommandMode = True
                    Send(New Byte() {Ready})
                End If
                Continue Do
            End If
            Select Case Command
                Case &HAA
                    CommandMode = False
                    Send(New Byte() {Ready})
                Case 1
                    EraseRange(ReadAddress(1), SectorSize)
                    Send(New Byte() {Ready})
                Case 2
                    EraseRange(0, FlashSize)
                    Send(New Byte() {Ready})
                Case 3
                    ProgramPage(ReadAddress(2), ReadBytes(PageSize))
                    Send(New Byte() {Ready})
                Case 4
                    Send(ReadFlash(ReadAddress(2), PageSize))
                Case 5
                    Send(Identification())
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Reads exactly Count bytes from the port. The board stops when the cable is gone.
    ''' </summary>
    Private Function ReadBytes(ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Done As Integer = 0
        Do While Done < Count
            Dim Got As Integer = PortIn.Read(Data, Done, Count - Done)
            If Got <= 0 Then End
            Done += Got
        Loop
        Return Data
    End Function

    ''' <summary>
    ''' Reads the address bytes sent high byte first: A2 selects the 64 KiB sector, A1 the page in it.
    ''' </summary>
    Private Function ReadAddress(ByVal Count As Integer) As Integer
        Dim Data() As Byte = ReadBytes(Count)
        Dim Address As Integer = 0
        For I As Integer = 0 To 2
            Address <<= 8
            If I < Count Then Address = Address Or Data(I)
        Next
        Return Address
    End Function

    Private Sub Send(ByVal Data() As Byte)
        PortOut.Write(Data, 0, Data.Length)
        PortOut.Flush()
    End Sub

    Private Function ReadFlash(ByVal Address As Integer, ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Flash.Position = Address
        Flash.Read(Data, 0, Count)
        Return Data
    End Function

    ''' <summary>
    ''' An erase sets every byte of the range to &amp;HFF.
    ''' </summary>
    Private Sub EraseRange(ByVal Address As Integer, ByVal Count As Integer)
        Dim Erased(Count - 1) As Byte
        For I As Integer = 0 To Count - 1
            Erased(I) = &HFF
        Next
        Flash.Position = Address
        Flash.Write(Erased, 0, Count)
        Flash.Flush()
    End Sub

    ''' <summary>
    ''' Like a NOR flash, programming can only clear bits: each byte becomes old And new.
    ''' </summary>
    Private Sub ProgramPage(ByVal Address As Integer, ByVal Data() As Byte)
        Dim Page() As Byte = ReadFlash(Address, PageSize)
        For I As Integer = 0 To PageSize - 1
            Page(I) = Page(I) And Data(I)
        Next
        Flash.Position = Address
        Flash.Write(Page, 0, PageSize)
        Flash.Flush()
    End Sub

    ''' <summary>
    ''' The 81 bytes that the chip's read-identification command returns: manufacturer id, memory
    ''' type and capacity (2^n bytes), the length of what follows, then the chip's Common Flash
    ''' Interface table from byte &amp;H10 on, which tells its size, page size and sector layout.
    ''' </summary>
    Private Function Identification() As Byte()
        Dim Id(80) As Byte
        Dim SizeCode As Byte = CByte(Math.Log(FlashSize, 2))
        Dim Sectors As Integer = FlashSize \ SectorSize - 1
        Id(0) = &H1
        Id(1) = &H20
        Id(2) = SizeCode
        Id(3) = CByte(Id.Length - 4)
        Id(&H10) = Asc("Q")
        Id(&H11) = Asc("R")
        Id(&H12) = Asc("Y")
        Id(&H13) = 2 ' command set
        Id(&H27) = SizeCode
        Id(&H28) = 2 ' interface: serial
        Id(&H2A) = CByte(Math.Log(PageSize, 2)) ' largest write: one page
        Id(&H2C) = 1 ' one region of uniform sectors
        Id(&H2D) = CByte(Sectors And &HFF)
        Id(&H2E) = CByte(Sectors >> 8)
        Id(&H2F) = CByte((SectorSize \ 256) And &HFF)
        Id(&H30) = CByte((SectorSize \ 256) >> 8)
        Return Id
    End Function
End Module
