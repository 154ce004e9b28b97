' Stand-in for the 2K x 2K OLED display board and its controller, a device that can't be had
' here. It opens its end of a pseudo-terminal pair (the program's end is /dev/ttyUSB0), keeps
' the board's state (registers, FPGA registers, gamma tables, system gamma, EEPROM, temperature
' sensor, boot loader flash) and answers the program's frames from that state, paced like a
' 9600-baud line. It prints one line for each frame it answers.
' Usage: mono Board.exe <pty path> [board temperature in degrees C, 25 unless given]
Imports System.Diagnostics
Imports System.IO
Imports System.Threading

Module Board

    Private Const TEMPOUT As Integer = &H12
    Private Const TEMPOFF As Integer = &H68
    Private Const FLASH_SIZE As Integer = 32768

    Private LineIn As FileStream
    Private LineOut As FileStream
    Private Registers(255) As Byte
    Private FPGARegisters(255) As Byte
    Private GammaTables As New Dictionary(Of Integer, Integer()) From {{4, New Integer(255) {}}, {2, New Integer(255) {}}, {1, New Integer(255) {}}}
    Private SystemGamma As Byte
    Private EEPROM(255) As Byte
    Private EEPROMBuffer(255) As Byte
    Private Flash(FLASH_SIZE - 1) As Byte
    Private Temperature As Double = 25
    Private Const FirmwareVersion As Byte = &H15
    Private FrameStart As Stopwatch

    Sub Main(ByVal args() As String)
        If args.Length > 1 Then Temperature = Double.Parse(args(1), Globalization.CultureInfo.InvariantCulture)
        For i As Integer = 0 To 255
            EEPROM(i) = &HFF
        Next
        For i As Integer = 0 To FLASH_SIZE - 1
            Flash(i) = &HFF
        Next
        ' One stream each way: a stream that both reads and writes puts read bytes back on the line.
        LineIn = New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        LineOut = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        ' What the program sent while the board was off is not seen: the bytes the line holds at
        ' power-up are dropped, until it has been quiet for 300 ms.
        Dim first(0) As Byte
        Dim pending As Tasks.Task(Of Integer) = LineIn.ReadAsync(first, 0, 1)
        While pending.Wait(300)
            pending = LineIn.ReadAsync(first, 0, 1)
        End While
        Console.WriteLine("Board on " & args(0) & ", " & Temperature & " C, firmware " & FirmwareVersion.ToString("X2"))
        Do
            Dim b As Integer
            If pending IsNot Nothing Then
                b = If(pending.Result = 1, first(0), -1)
                pending = Nothing
            Else
                b = LineIn.ReadByte()
            End If
            If b < 0 Then Exit Do
            FrameStart = Stopwatch.StartNew()
            If b = AscW("C") Then
                Dim frame() As Byte = ReadBytes(8)
                If frame Is Nothing Then Exit Do
                Answer(frame(0), frame(1), frame(2), frame(3), frame(4), frame(5))
            ElseIf b = AscW("E") Then
                Console.WriteLine("Boot loader entered")
                Reply(New Byte() {AscW("A")})
            ElseIf b = 0 Then
                Dim header() As Byte = ReadBytes(3)
                Dim data() As Byte = If(header Is Nothing, Nothing, ReadBytes(header(2)))
                If data Is Nothing Then Exit Do
                ProgramPage(header.Concat(data).ToArray())
            End If
        Loop
    End Sub

    Private Function ReadBytes(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        For i As Integer = 0 To count - 1
            Dim b As Integer = LineIn.ReadByte()
            If b < 0 Then Return Nothing
            buffer(i) = b
        Next
        Return buffer
    End Function

    ''' <summary>
    ''' Writes the whole reply at once, no sooner than a 9600-baud line would have carried the
    ''' 9-byte frame and the reply (about 1 ms a byte), and the board had a few ms to act on it.
    ''' </summary>
    Private Sub Reply(ByVal bytes() As Byte)
        Dim wait As Long = 20 - FrameStart.ElapsedMilliseconds
        If wait > 0 Then Thread.Sleep(CInt(wait))
        LineOut.Write(bytes, 0, bytes.Length)
        LineOut.Flush()
    End Sub

    ''' <summary>
    ''' The temperature register reads the sensor, 10 counts low until calibrated, plus the
    ''' signed offset in TEMPOFF; every other register reads what was written.
    ''' </summary>
    Private Function RegisterValue(ByVal address As Integer) As Byte
        If address <> TEMPOUT Then Return Registers(address)
        Dim raw As Integer = CInt(Math.Round((Temperature + 60) * 255 / 140)) - 10
        Dim offset As Integer = If(Registers(TEMPOFF) > 127, Registers(TEMPOFF) - 256, Registers(TEMPOFF))
        Return CByte(Math.Max(0, Math.Min(255, raw + offset)))
    End Function

    Private Sub Answer(ByVal c1 As Byte, ByVal c2 As Byte, ByVal a As Byte, ByVal d1 As Byte, ByVal d2 As Byte, ByVal d3 As Byte)
        Dim command As String = ChrW(c1) & ChrW(c2)
        Dim v As Integer = 0, w As Integer = 0
        Select Case command
            Case "R0"
                v = RegisterValue(a)
            Case "W0"
                If a <> TEMPOUT Then Registers(a) = d1
                w = RegisterValue(a)
            Case "V0"
                v = FirmwareVersion
            Case "GF"
                v = FPGARegisters(a)
            Case "H0"
                FPGARegisters(a) = d1
                v = FPGARegisters(a)
            Case "N0"
                If Not GammaTables.ContainsKey(d1) Then Return
                v = GammaTables(d1)(a) And &HFF
                w = GammaTables(d1)(a) >> 8
            Case "K0"
                If Not GammaTables.ContainsKey(d3) Then Return
                GammaTables(d3)(a) = d1 * 256 + d2
                v = GammaTables(d3)(a) And &HFF
                w = GammaTables(d3)(a) >> 8
            Case "U0"
                Console.WriteLine("LUT updated: red " & String.Join(" ", GammaTables(4).Take(8)) & ", green " &
                                  String.Join(" ", GammaTables(2).Take(8)) & ", blue " &
                                  String.Join(" ", GammaTables(1).Take(8)) & ", system gamma " & SystemGamma / 100)
            Case "n0"
                SystemGamma = d1
                v = SystemGamma
            Case "A0"
                If a > 7 Then Return
                v = EEPROM(135 + 2 * a)
                w = EEPROM(136 + 2 * a)
            Case "AO"
                Dim count As Integer = CInt(Math.Round(1023 * (Temperature + 60) / 140))
                v = count >> 8
                w = count And &HFF
            Case "e1"
                w = EEPROM(a)
            Case "p1"
                Array.Copy(EEPROM, EEPROMBuffer, EEPROM.Length)
            Case "w1"
                EEPROMBuffer(a) = d1
                w = EEPROMBuffer(a)
            Case "q1"
                Array.Copy(EEPROMBuffer, EEPROM, EEPROM.Length)
            Case Else
                If c1 <> AscW("1") Then Return
                ' I2C probe of register c2 of the OLED chip: the chip has registers 0 to 76h.
                v = If(c2 <= &H76, RegisterValue(c2), &HFF)
        End Select
        If c1 = AscW("1") Then command = "1" & c2.ToString("X2")
        Console.WriteLine(String.Format("{0} {1:X2} {2:X2} {3:X2} {4:X2} -> {5:X2} {6:X2}", command, a, d1, d2, d3, v, w))
        Reply(New Byte() {c1, c2, CByte(v), CByte(w), 0, 10, 13})
    End Sub

    ''' <summary>
    ''' A boot loader page: hi, lo, the count 40h and that many data bytes, written into the flash
    ''' image at hi * 256 + lo. Answers K, or N when the page falls outside the image.
    ''' </summary>
    Private Sub ProgramPage(ByVal page() As Byte)
        Dim address As Integer = page(0) * 256 + page(1)
        Dim data() As Byte = page.Skip(3).ToArray()
        Dim accepted As Boolean = page(2) = &H40 AndAlso address + data.Length <= FLASH_SIZE
        If accepted Then Array.Copy(data, 0, Flash, address, data.Length)
        Console.WriteLine(String.Format("Page {0:X4}: {1} {2}", address, BitConverter.ToString(data).Replace("-", " "), If(accepted, "K", "N")))
        Reply(New Byte() {AscW(If(accepted, "K", "N"))})
    End Sub

End Module
