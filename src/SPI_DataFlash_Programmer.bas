'-------------------------------------------------------------------------------
' SPI_DataFlash_Programmer.bas
' Firmware of the programmer board: an AVR with an SPI flash on its hardware SPI
' port. It answers the SPI DataFlash Programmer over the UART, one command at a
' time; the PC waits for each answer before it sends the next command.
'
'   &HAA                 while idle: answers &HF0 and enters command mode
'   &HAA                 in command mode: answers &HF0 and leaves it
'   1, S                 erases the 64 KiB sector S; &HF0 when done
'   2                    erases the whole chip; &HF0 when done
'   3, A2, A1, 256 bytes programs the page at A2:A1:00; &HF0 when done
'   4, A2, A1            sends back the 256 bytes of that page
'   5                    sends the chip's 81-byte identification block
'-------------------------------------------------------------------------------
$regfile = "m32def.dat"
$crystal = 14745600
$baud = 115200
$hwstack = 64
$swstack = 32
$framesize = 32

Config Spi = Hard , Interrupt = Off , Data Order = Msb , Master = Yes , Polarity = Low , Phase = 0 , Clockrate = 4 , Noss = 1
Config Portb.4 = Output
Flash_cs Alias Portb.4
Set Flash_cs
Spiinit

' The flash chip's own commands
Const Cmd_write_enable = &H06
Const Cmd_read_status = &H05
Const Cmd_read = &H03
Const Cmd_page_program = &H02
Const Cmd_sector_erase = &HD8
Const Cmd_chip_erase = &HC7
Const Cmd_read_id = &H9F

Dim Command As Byte , A2 As Byte , A1 As Byte , Zero As Byte , Ready As Byte
Dim Spi_byte As Byte , Status As Byte , I As Word
Dim Page(256) As Byte

Zero = 0
Ready = &HF0

Do
   ' Idle: only &HAA is heard.
   Command = Waitkey()
   If Command = &HAA Then
      Printbin Ready
      Gosub Command_mode
   End If
Loop

Command_mode:
   Do
      Command = Waitkey()
      Select Case Command
         Case &HAA
            Printbin Ready
            Exit Do
         Case 1
            A2 = Waitkey()
            Gosub Write_enable
            Reset Flash_cs
            Spi_byte = Cmd_sector_erase : Spiout Spi_byte , 1
            Spiout A2 , 1 : Spiout Zero , 1 : Spiout Zero , 1
            Set Flash_cs
            Gosub Wait_ready
            Printbin Ready
         Case 2
            Gosub Write_enable
            Reset Flash_cs
            Spi_byte = Cmd_chip_erase : Spiout Spi_byte , 1
            Set Flash_cs
            Gosub Wait_ready
            Printbin Ready
         Case 3
            A2 = Waitkey() : A1 = Waitkey()
            For I = 1 To 256
               Page(i) = Waitkey()
            Next
            Gosub Write_enable
            Reset Flash_cs
            Spi_byte = Cmd_page_program : Spiout Spi_byte , 1
            Spiout A2 , 1 : Spiout A1 , 1 : Spiout Zero , 1
            Spiout Page(1) , 128 : Spiout Page(129) , 128
            Set Flash_cs
            Gosub Wait_ready
            Printbin Ready
         Case 4
            A2 = Waitkey() : A1 = Waitkey()
            Reset Flash_cs
            Spi_byte = Cmd_read : Spiout Spi_byte , 1
            Spiout A2 , 1 : Spiout A1 , 1 : Spiout Zero , 1
            Spiin Page(1) , 128 : Spiin Page(129) , 128
            Set Flash_cs
            For I = 1 To 256
               Printbin Page(i)
            Next
         Case 5
            Reset Flash_cs
            Spi_byte = Cmd_read_id : Spiout Spi_byte , 1
            Spiin Page(1) , 81
            Set Flash_cs
            For I = 1 To 81
               Printbin Page(i)
            Next
      End Select
   Loop
Return

Write_enable:
   Reset Flash_cs
   Spi_byte = Cmd_write_enable : Spiout Spi_byte , 1
   Set Flash_cs
Return

' Polls the status register until the chip's busy bit (bit 0) clears.
Wait_ready:
   Reset Flash_cs
   Spi_byte = Cmd_read_status : Spiout Spi_byte , 1
   Do
      Spiin Status , 1
   Loop Until Status.0 = 0
   Set Flash_cs
Return

End
