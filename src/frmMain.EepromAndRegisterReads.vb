' Drives a display or video board over SerialPort1 with nine-byte command frames. Each frame has
' three command bytes, an address byte, a data byte, two more bytes (usually zero) and then bytes
' 10 and 13. Every exchange clears the shared RxString, writes its bytes and spins on
' Application.DoEvents until RxString contains the text "0A 0D" or the shared _100msCounter, reset
' to zero just before the wait, passes a per-command limit. Readers take a two-character hex pair
' out of RxString at a fixed offset, and most of them use SerialTransmissionFlag as a busy mark so
' one exchange cannot start while another is waiting. The button handlers loop these exchanges
' over the register text boxes, and EEPROMWrite sends a whole EEPROM image byte by byte and ends
' with a save command.
Option Explicit On
Imports System.IO.Ports

Imports System.Runtime.InteropServices


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Checks the exact lengths the EEPROM layout expects: lot 6, wafer 4 and serial 5 characters.
    ''' Each wrong field raises its own message box, so up to three can appear. The method returns
    ''' nothing and stops nothing by itself.
    ''' </summary>
    Private Sub checkValidSerialInfo()
        If txtNumLot.Text.Length <> 6 Then
            MessageBox.Show("Lot # is incorrect, return unit to displaycheck station")
        End If
        If txtNumWafer.Text.Length <> 4 Then
            MessageBox.Show("Wafer # is incorrect, return unit to displaycheck station")
        End If
        If txtNumSerial.Text.Length <> 5 Then
            MessageBox.Show("Serial # is incorrect, return unit to displaycheck station")
        End If

    End Sub


#Region "Register Read and Write"

    ''' <summary>
    ''' Paints register box i Aqua or GreenYellow depending on lastcolor, and flips lastcolor only
    ''' when i equals RegistersCount. Each complete pass over the boxes therefore uses the other
    ''' colour, showing which boxes the latest pass reached. Example: with lastcolor False a pass
    ''' paints Aqua and flips to True at the last index, so the next pass paints GreenYellow.
    ''' </summary>
    Private Sub txtBoxChangeBackColor(ByVal i As Integer)
        If lastcolor = False Then
            txtBoxArray(i).BackColor = Color.Aqua
        ElseIf lastcolor = True Then
            txtBoxArray(i).BackColor = Color.GreenYellow
        End If

        If i = RegistersCount Then
            If lastcolor = False Then
                lastcolor = True
            Else
                lastcolor = False
            End If
        End If

    End Sub


#End Region


    '--------------------------------------------------------------------------------
    '-- Function: EEPROM Write --------------------------------------------------------------
    '-- This function writes data corresponding to LCOS Panel 1 to the EEPROM ---------------------------
    '-- onboard the Video Board that in turn corresponds to Panel 1 -------------
    '--------------------------------------------------------------------------------
    '
    '   PARAMETER:  NONE
    '
    '   RETURN:     NONE
    Public Sub EEPROMWrite()

        ' addr has ten elements but only the first nine are ever sent. The same array is reused
        ' for every command below, and each step overwrites all nine bytes before writing.
        Dim addr(9) As Byte
        Dim LoopByte As Byte

        ' The port is opened on demand here, as in every other sender, and this method does not
        ' close it.
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If


        Application.DoEvents()

        ' A Cp1 frame with no address or data goes first, and its acknowledgment must arrive
        ' before any Cw1 write starts.
        addr(0) = AscW("C")
        addr(1) = AscW("p")
        addr(2) = AscW("1")
        addr(3) = 0
        addr(4) = 0
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        ' RxString is cleared before writing so that a terminator left from an earlier reply
        ' cannot satisfy the wait below.
        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Threading.Thread.Sleep(1)

        Application.DoEvents()
        ' Nothing in this method advances _100msCounter, so the timeout depends on other code
        ' raising it while DoEvents lets pending events run.
        _100msCounter = 0

        ' This wait ends when RxString holds the text "0A 0D", which is the hex form of the 10, 13
        ' terminator. Each wait here gives up after 35 ticks with no reply, and the write stops.
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 35 Then Exit Sub
        End While
        ' An extra 30 ms pause follows only this first acknowledgment, before the Cw1 writes
        ' begin.
        Threading.Thread.Sleep(30)

        ' EEPROM bytes 0 to 4 take the character codes of the serial number, one character per
        ' write; Mid is 1-based, hence LoopByte + 1. A serial shorter than five characters makes
        ' Asc fail on an empty string, which is why the click handler checks lengths first.
        ' Characters beyond the fifth are ignored.
        For LoopByte = 0 To 4

            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte
            addr(4) = Asc(Mid(txtNumSerial.Text, LoopByte + 1, 1))  'Write Serial No
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
        Next

        ' Bytes 5 to 10 take the last six characters of the lot text. LoopByte - 4 maps addresses
        ' 5..10 to positions 1..6 of Strings.Right(lot, 6), so a longer lot keeps its tail, not
        ' its head.
        For LoopByte = 5 To 10

            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte
            addr(4) = Asc(Mid(Strings.Right(txtNumLot.Text, 6), LoopByte - 4, 1))  'Write lot number
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
        Next

        ' Bytes 11 to 14 take the first four wafer characters, at positions LoopByte - 10 = 1..4.
        ' Byte 15 is not written by any loop in this method.
        For LoopByte = 11 To 14

            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte
            addr(4) = Asc(Mid(txtNumWafer.Text, LoopByte - 10, 1))  'Write wafer number
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
        Next

        'This part is the 8 bit per reg
        For LoopByte = 16 To 134

            ' Bytes 16 to 134 carry register boxes 0 to 118 (LoopByte - 16), 119 values in all,
            ' each parsed from hex by Hex2Dec into one byte. A Byte loop variable is enough here
            ' because the highest address used is 186.
            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte
            addr(4) = Hex2Dec(txtBoxArray(LoopByte - 16).Text)   'Write register
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
        Next


        ' num indexes the eight VGN boxes while LoopByte steps by two. Each value takes two
        ' consecutive EEPROM bytes, high byte first at LoopByte and low byte at LoopByte + 1, so
        ' this loop fills 135 to 150.
        Dim num As Byte = 0
        'This part is the VGN VALUE
        For LoopByte = 135 To 149 Step 2

            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte
            ' The high byte is the truncated value / 256 and the low byte is value Mod 256.
            ' Example: text "1000" gives 3 (1000 / 256 = 3.906, cut by Fix) and 232, and 3 * 256 +
            ' 232 = 1000. Empty text gives Val 0, so both bytes are 0. A value above 65535 gives a
            ' high byte over 255, and the Byte assignment throws.
            addr(4) = Fix(Val(txtBoxVGNArray(num).Text) / 256)   'Write register
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte + 1
            addr(4) = Fix(Val(txtBoxVGNArray(num).Text) Mod 256)  'Write register
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
            num = num + 1
        Next

        'This part is the VGN VALUE again
        num = 0
        ' The same eight VGN values are written a second time, to bytes 151 to 166, with num reset
        ' so the copy starts again from box 0.
        For LoopByte = 151 To 165 Step 2

            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte
            addr(4) = Fix(Val(txtBoxVGNArray(num).Text) / 256)   'Write register
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte + 1
            addr(4) = Fix(Val(txtBoxVGNArray(num).Text) Mod 256)  'Write register
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
            num = num + 1
        Next


        'This part is to store the value to eeprom
        num = 0
        ' The gamma boxes fill bytes 167 to 182 using the same high-then-low split as the VGN
        ' values.
        For LoopByte = 167 To 181 Step 2

            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte
            addr(4) = Fix(Val(txtBoxGammaArray(num).Text) / 256)   'Write register
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
            addr(0) = AscW("C")
            addr(1) = AscW("w")
            addr(2) = AscW("1")
            addr(3) = LoopByte + 1
            addr(4) = Fix(Val(txtBoxGammaArray(num).Text) Mod 256)  'Write register
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Threading.Thread.Sleep(1)

            Application.DoEvents()
            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 35 Then Exit Sub
            End While
            num = num + 1
        Next


        'Write month, day and year of EEPROM test
        addr(0) = AscW("C")
        ' Bytes 183 and 184 hold the current month (1-12) and day of month (1-31) as plain
        ' numbers, not characters.
        addr(1) = AscW("w")
        addr(2) = AscW("1")
        addr(3) = 183
        addr(4) = Month(Today)   'Write register
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Threading.Thread.Sleep(1)

        Application.DoEvents()
        _100msCounter = 0


        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 35 Then Exit Sub
        End While
        addr(0) = AscW("C")
        addr(1) = AscW("w")
        addr(2) = AscW("1")
        addr(3) = 184
        addr(4) = DateAndTime.Day(Today)  'Write register
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Threading.Thread.Sleep(1)

        Application.DoEvents()
        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 35 Then Exit Sub
        End While
        addr(0) = AscW("C")
        addr(1) = AscW("w")
        addr(2) = AscW("1")
        addr(3) = 185
        ' Year(Today) is an Integer, so Strings.Left and Strings.Right work on its decimal text,
        ' and each two-digit piece is converted back to a number. A four-digit year is stored as
        ' its first two digits in byte 185 and its last two in byte 186, each a value from 0 to
        ' 99, not as character codes.
        addr(4) = Strings.Left(Year(Today), 2)  'Write register
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Threading.Thread.Sleep(1)

        Application.DoEvents()
        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 35 Then Exit Sub
        End While
        addr(0) = AscW("C")
        addr(1) = AscW("w")
        addr(2) = AscW("1")
        addr(3) = 186
        addr(4) = Strings.Right(Year(Today), 2)  'Write register
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Threading.Thread.Sleep(1)

        Application.DoEvents()
        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 35 Then Exit Sub
        End While

        'This is to STORE THE VALUE BACK TO EEPROM.
        'EEPROM Save
        addr(0) = AscW("C")
        ' Cq1, which the code's own comment names the EEPROM save, is sent only after every Cw1
        ' write has been acknowledged. Any earlier Exit Sub means it is never sent, so a partial
        ' write is not followed by a save.
        addr(1) = AscW("q")
        addr(2) = AscW("1")
        addr(3) = 0
        addr(4) = 0
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Threading.Thread.Sleep(1)

        Application.DoEvents()
        _100msCounter = 0

        ' When this last wait succeeds, _100msCounter is left at 35 or less. btnEEPROMWrite_Click
        ' relies on that value to tell success from a timeout exit.
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 35 Then Exit Sub

        End While
    End Sub


    ''' <summary>
    ''' Reads registers 0 through DUTRegistersCount one by one into the matching text boxes,
    ''' recolouring each box as it is filled. It stops at once if no product is selected. It aborts
    ''' with a cabling message as soon as boxes 0, 1 and 2 all hold "FF", which is the text a
    ''' timed-out read yields.
    ''' </summary>
    Private Sub btnReadRegisters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadRegisters.Click
        Dim LoopByte As Integer

        If IsProductSelected() = False Then Exit Sub

        Me.txtBoxArray(0).Text = ""

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        For LoopByte = 0 To DUTRegistersCount
            ' Register 0 is read twice and the first result is discarded; only the second read
            ' lands in box 0.
            If LoopByte = 0 Then
                ReadRegister(LoopByte)
            End If
            txtBoxArray(LoopByte).Text = ReadRegister(LoopByte)
            Application.DoEvents()
            txtBoxChangeBackColor(LoopByte)

            ' The check runs after every read, so during the first two iterations boxes 1 and 2
            ' still show text from before this pass.
            If txtBoxArray(0).Text = "FF" And txtBoxArray(1).Text = "FF" And txtBoxArray(2).Text = "FF" Then
                MessageBox.Show("Serial communication or device Issue, Confirm a good device is plugged in, then Check cables")
                EnableBtns()
                Exit Sub
            End If
            Application.DoEvents()
        Next


    End Sub


    ''' <summary>
    ''' Upper-cases each register box, then writes its hex value through WriteRegister, pausing 10
    ''' ms before each write. The buttons are disabled for the whole loop and re-enabled only at the
    ''' end.
    ''' </summary>
    Private Sub btnWriteRegisters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteRegisters.Click
        Dim LoopByte As Integer


        If IsProductSelected() = False Then Exit Sub
        Dim ReturnString(DUTRegistersCount) As String
        DisableBtns()

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        For LoopByte = 0 To DUTRegistersCount
            ' Upper-casing writes back into the box, so the user sees the normalised hex and
            ' Hex2Dec receives upper-case digits.
            txtBoxArray(LoopByte).Text = UCase(txtBoxArray(LoopByte).Text)
            Threading.Thread.Sleep(10)
            ReturnString(LoopByte) = WriteRegister(LoopByte, Hex2Dec(txtBoxArray(LoopByte).Text))

            ' Registers 20 and 21 get a 60 ms pause after their write instead of the usual 2 ms.
            If LoopByte = 20 Or LoopByte = 21 Then
                Threading.Thread.Sleep(60)
            Else
                Threading.Thread.Sleep(2)
            End If
            txtBoxChangeBackColor(LoopByte)
            Application.DoEvents()

            ' DiscardOutBuffer drops any bytes still queued for transmission before the next
            ' register is written.
            SerialPort1.DiscardOutBuffer()
        Next


        EnableBtns()

    End Sub

    ''' <summary>
    ''' Refuses short serial, lot or wafer text, runs EEPROMWrite, and then reports a communication
    ''' fault if the write ended on a timeout.
    ''' </summary>
    Sub btnEEPROMWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEEPROMWrite.Click


        If IsProductSelected() = False Then Exit Sub

        ' Each character of the serial, lot and wafer texts fills one EEPROM byte, so shorter
        ' texts are refused before anything is written.
        If Len(txtNumSerial.Text) < 5 Or Len(txtNumLot.Text) < 6 Or Len(txtNumWafer.Text) < 4 Then
            MessageBox.Show("Serial # needs 5 characters, Lot # 6 and Wafer # 4.")
            Exit Sub
        End If

        Application.DoEvents()
        EEPROMWrite()
        ' EEPROMWrite stops when a wait passes 35 ticks with no reply.
        If _100msCounter > 35 Then
            MessageBox.Show("Serial communication or device Issue, Confirm a good device is plugged in, then Check cables")
        End If

        Threading.Thread.Sleep(1)
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Used on timeout paths. It clears SerialTransmissionFlag and returns "FF" if _100msCounter is
    ''' above 2, otherwise "00". Every caller in this code reaches it only after the counter has
    ''' passed its own limit of 2, 5 or 20, so here it always yields "FF".
    ''' </summary>
    Private Function CheckSerialResponseTime() As String

        If _100msCounter > 2 Then
            SerialTransmissionFlag = False
            Return "FF"
        Else
            SerialTransmissionFlag = False
            Return "00"
        End If

    End Function

    ''' <summary>
    ''' Reads one register with a CR0 frame and returns its value as two hex characters taken from
    ''' RxString offsets 6 and 7. It returns "" without sending when another exchange holds
    ''' SerialTransmissionFlag or RegAddr is outside 0-255. It returns "FF" after more than 20 ticks
    ''' without the terminator. Unlike the XGA and FPGA readers, it leaves the buttons alone.
    ''' </summary>
    Private Function ReadRegister(ByVal RegAddr As Integer) As String


        If SerialTransmissionFlag = True Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""

        SerialTransmissionFlag = True

        'control some of these buttons
        'No command can be sent, when a command is being processed
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        ExpectedByteCount = 7
        RxString = ""

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("R")
        addr(2) = AscW("0")
        addr(3) = RegAddr
        addr(4) = 0
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13


        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 20 Then Return CheckSerialResponseTime()
        End While

        ' If RxString holds the reply as two-digit hex pairs separated by single spaces, as the
        ' "0A 0D" test implies, pairs start at offsets 0, 3, 6 and 9. Characters 6 and 7 are
        ' therefore the third reply byte. A reply text shorter than eight characters makes
        ' ToCharArray throw.
        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(6, 2)

        Dim resultstr As String
        resultstr = New String(stringarray)

        'Since the serial communication is much faster then the Display board, have to invoice a small delay before any other new action
        SerialTransmissionFlag = False


        ' The 2 ms pause comes after the flag is cleared, so it delays the return to the caller
        ' before its next frame.
        Threading.Thread.Sleep(2)
        Return resultstr

    End Function

    ''' <summary>
    ''' Sends a CR1 read with 'S' in byte 6, the only frame here that fills that byte. The buttons
    ''' are disabled during the wait and re-enabled on both the success and timeout paths. The
    ''' timeout is 2 ticks, much shorter than ReadRegister's 20.
    ''' </summary>
    Private Function ReadRegisterXGA(ByVal RegAddr As Integer) As String


        If SerialTransmissionFlag = True Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""


        'No command can be sent, when a command is being processed
        DisableBtns()

        SerialTransmissionFlag = True

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        ExpectedByteCount = 7


        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("R")
        addr(2) = AscW("1")
        addr(3) = RegAddr
        addr(4) = 0
        addr(5) = 0
        addr(6) = AscW("S")
        addr(7) = 10
        addr(8) = 13


        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()


        _100msCounter = 0
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                EnableBtns()
                Return CheckSerialResponseTime()
            End If
        End While

        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(6, 2)

        Dim resultstr As String
        resultstr = New String(stringarray)

        EnableBtns()
        ReadRegisterXGA = resultstr
        SerialTransmissionFlag = False

    End Function


    ''' <summary>
    ''' Sends a CGF frame carrying RegAddr in both the address and data bytes. Besides returning the
    ''' third reply byte as hex, it appends the address and the whole raw reply text to txtSoftMesg
    ''' as a log line.
    ''' </summary>
    Private Function ReadFPGARegister(ByVal RegAddr As Integer) As String


        If SerialTransmissionFlag = True Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""


        'No command can be sent, when a command is being processed
        DisableBtns()

        SerialTransmissionFlag = True

        ExpectedByteCount = 7

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("G")
        addr(2) = AscW("F")
        addr(3) = RegAddr
        addr(4) = RegAddr
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13


        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0

        ' The wait gives up after 2 ticks with no terminator and returns "FF".
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                EnableBtns()
                Return CheckSerialResponseTime()
            End If
        End While


        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(6, 2)

        Dim resultstr As String
        resultstr = New String(stringarray)
        EnableBtns()
        ReadFPGARegister = resultstr

        txtSoftMesg.Text = txtSoftMesg.Text & "FPGA address : " & RegAddr.ToString & " Data : " & RxString & vbCrLf

        SerialTransmissionFlag = False
    End Function

    ''' <summary>
    ''' Sends a CN0 frame with RegAddr and the table number tbl. The third and fourth reply bytes
    ''' are the low and high halves of a 16-bit value, returned as decimal text. Example: pairs "34"
    ''' then "12" give 52 + 18 * 256 = 4660, returned as "4660".
    ''' </summary>
    Private Function ReadGammaRegister(ByVal RegAddr As Byte, ByVal tbl As Byte) As String


        If SerialTransmissionFlag = True Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""

        'No command can be sent, when a command is being processed
        SerialTransmissionFlag = True


        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("N")
        addr(2) = AscW("0")
        addr(3) = RegAddr
        addr(4) = tbl
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13


        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then Return CheckSerialResponseTime()

        End While

        Dim stringarray(1) As Char
        Dim stringarray2(1) As Char
        stringarray = RxString.ToCharArray(6, 2)
        ' Offset 9 is the fourth reply byte, the high half.
        stringarray2 = RxString.ToCharArray(9, 2)

        Dim resultstr As String
        Dim resultstr2 As String
        Dim resultstr3 As String
        resultstr = New String(stringarray)
        resultstr2 = New String(stringarray2)

        resultstr3 = Hex2Dec(resultstr) + Hex2Dec(resultstr2) * 256

        SerialTransmissionFlag = False
        Return resultstr3

    End Function

    ''' <summary>
    ''' Sends a Cs0 query; the third reply byte divided by 100 becomes the gamma text, so "DC" (220)
    ''' shows as 2.2. On timeout the box keeps its old text, and only the flag and buttons are
    ''' restored.
    ''' </summary>
    Private Sub ReadSystemGamma()

        If SerialTransmissionFlag = True Then Exit Sub

        'No command can be sent, when a command is being processed
        DisableBtns()
        SerialTransmissionFlag = True

        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("s")
        addr(2) = AscW("0")
        addr(3) = 0
        addr(4) = 0
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                SerialTransmissionFlag = False
                EnableBtns()
                Exit Sub
            End If
        End While

        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(6, 2)

        Dim resultstr As String

        resultstr = New String(stringarray)
        EnableBtns()
        txtSystemGamma.Text = Hex2Dec(resultstr) / 100

        SerialTransmissionFlag = False

    End Sub
    ''' <summary>
    ''' Sends the gamma from txtSystemGamma as hundredths in the data byte of a Cn0 frame, clamped
    ''' to 25-250 so it fits one byte. The clamp also rewrites the box. Examples: "2.2" sends 220;
    ''' "3" becomes 250 and the box shows 2.5; empty text gives Val 0, so 25 is sent and the box
    ''' shows 0.25.
    ''' </summary>
    Private Sub WriteSystemGamma()

        If SerialTransmissionFlag = True Then Exit Sub

        'No command can be sent, when a command is being processed
        DisableBtns()

        SerialTransmissionFlag = True

        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim gamma As Integer
        ' Val reads only the leading number and ignores trailing text, so "1.8x" gives 1.8 and
        ' then 180.
        gamma = Val(txtSystemGamma.Text) * 100

        If gamma > 250 Then
            gamma = 250
            txtSystemGamma.Text = "2.5"

        ElseIf gamma < 25 Then
            gamma = 25
            txtSystemGamma.Text = "0.25"

        End If

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("n")
        addr(2) = AscW("0")
        addr(3) = 0
        addr(4) = gamma
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                SerialTransmissionFlag = False
                EnableBtns()
                Exit Sub
            End If
        End While

        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(6, 2)

        Dim resultstr As String

        resultstr = New String(stringarray)

        EnableBtns()

        SerialTransmissionFlag = False

    End Sub

    ''' <summary>
    ''' Unlike WriteSystemGamma, this does not clamp. gamma must be 0-255, or the Byte assignment
    ''' throws.
    ''' </summary>
    Private Sub WriteFixedSystemGamma(ByVal gamma As Integer)

        If SerialTransmissionFlag = True Then Exit Sub

        'No command can be sent, when a command is being processed
        DisableBtns()

        SerialTransmissionFlag = True

        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("n")
        addr(2) = AscW("0")
        addr(3) = 0
        ' This is the same Cn0 frame as WriteSystemGamma, but the caller's value goes into the
        ' data byte directly and the text box is left untouched.
        addr(4) = gamma
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13


        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                SerialTransmissionFlag = False
                EnableBtns()
                Exit Sub
            End If
        End While

        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(6, 2)

        Dim resultstr As String

        resultstr = New String(stringarray)

        EnableBtns()

        SerialTransmissionFlag = False

    End Sub


    ''' <summary>
    ''' Sends a Ce1 frame with RegAddr in both the address and data bytes. The result is the fourth
    ''' reply byte (offset 9) as two hex characters, not the third as in the register readers.
    ''' </summary>
    Public Function ReadOLEDEEPROM(ByVal RegAddr As Integer) As String


        If SerialTransmissionFlag = True Then Return ""

        SerialTransmissionFlag = True

        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("e")
        addr(2) = AscW("1")
        addr(3) = RegAddr
        addr(4) = RegAddr
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13


        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        ' The wait gives up after 5 ticks, as ReadOLEDSerial does, and returns "FF". RegAddr is not
        ' range-checked, so a value above 255 throws when it is placed in the frame byte.
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 5 Then Return CheckSerialResponseTime()
        End While

        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(9, 2)

        Dim resultstr As String
        resultstr = New String(stringarray)

        ReadOLEDEEPROM = resultstr
        SerialTransmissionFlag = False
    End Function


    ''' <summary>
    ''' Uses a different protocol from the framed readers: single bytes 'e', 'H', the address and
    ''' then 'r', each written alone with 1 ms gaps, and ExpectedByteCount set to 3 instead of 7.
    ''' The result is the first reply byte, at offset 0 of RxString. It does not open the port
    ''' itself, so SerialPort1 must already be open.
    ''' </summary>
    Private Function ReadOLEDEEPROMSXGA(ByVal RegAddr As Integer) As String

        If SerialTransmissionFlag = True Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""

        'No command can be sent, when a command is being processed
        SerialTransmissionFlag = True

        ExpectedByteCount = 3

        Dim addr(1) As Byte

        'control some of these buttons
        addr(0) = AscW("e")
        SerialPort1.Write(addr, 0, 1)

        Threading.Thread.Sleep(1)

        addr(0) = AscW("H")
        SerialPort1.Write(addr, 0, 1)

        Threading.Thread.Sleep(1)

        addr(0) = RegAddr
        SerialPort1.Write(addr, 0, 1)

        Threading.Thread.Sleep(1)

        addr(0) = AscW("r")
        ' RxString is cleared only just before 'r' is sent, so any reply text that arrived after
        ' the earlier bytes is dropped.
        RxString = ""
        SerialPort1.Write(addr, 0, 1)
        Application.DoEvents()

        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then Return CheckSerialResponseTime()
        End While


        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(0, 2)

        Dim resultstr As String
        resultstr = New String(stringarray)
        ReadOLEDEEPROMSXGA = resultstr

        SerialTransmissionFlag = False
    End Function

    ''' <summary>
    ''' Sends the same Ce1 request as ReadOLEDEEPROM, but returns the fourth reply byte as a Byte
    ''' through Hex2Dec. It sets SerialTransmissionFlag without testing it first. After more than 5
    ''' ticks without the terminator, it returns the Hex2Dec conversion of "FF".
    ''' </summary>
    Public Function ReadOLEDSerial(ByVal RegAddr As Integer) As Byte

        SerialTransmissionFlag = True

        'control some of these buttons
        'No command can be sent, when a command is being processed

        ExpectedByteCount = 7

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim addr(9) As Byte
        addr(0) = AscW("C")
        addr(1) = AscW("e")
        addr(2) = AscW("1")
        addr(3) = RegAddr
        addr(4) = RegAddr
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13


        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 5 Then
                Return Hex2Dec(CheckSerialResponseTime)
            End If
        End While


        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(9, 2)

        Dim resultstr As String
        Dim RegisterByte As Byte
        resultstr = New String(stringarray)

        RegisterByte = Hex2Dec(resultstr)
        SerialTransmissionFlag = False
        Return RegisterByte

    End Function


    ''' <summary>
    ''' Scans i from 1 to 255, sending a C1 frame with i in bytes 2 and 3. It logs to txtSoftMesg
    ''' every reply whose third byte is not "FF", with i in decimal and hex plus the raw reply. The
    ''' first reply that takes more than 2 ticks ends the whole scan. Before scanning it overwrites
    ''' the serial number box with a fixed text and does not restore it.
    ''' </summary>
    Private Sub testI2Cbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles testI2Cbtn.Click
        Dim i As Integer
        Dim addr(9) As Byte

        If SerialTransmissionFlag = True Then Exit Sub


        'No command can be sent, when a command is being processed
        SerialTransmissionFlag = True

        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        txtNumSerial.Text = "XSAZZ"

        'writes to i2c registers of LCOS chip via our FPGA communication.
        For i = 1 To 255
            addr(0) = AscW("C")
            addr(1) = AscW("1")
            addr(2) = i
            addr(3) = i
            addr(4) = 0
            addr(5) = 0
            addr(6) = 0
            addr(7) = 10
            addr(8) = 13

            RxString = ""
            SerialPort1.Write(addr, 0, 9)
            Application.DoEvents()



            _100msCounter = 0

            While RxString.Contains("0A 0D") = False
                Application.DoEvents()
                If _100msCounter > 2 Then
                    SerialTransmissionFlag = False
                    Exit Sub
                End If
            End While

            Dim stringarray(1) As Char
            stringarray = RxString.ToCharArray(6, 2)

            Dim resultstr As String

            resultstr = New String(stringarray)

            ' Replies whose third byte is "FF" are skipped, so the log lists only the other
            ' addresses.
            If resultstr <> "FF" Then
                'At this point -- its unknown whether register and value is correct so hold for now
                txtSoftMesg.Text = txtSoftMesg.Text & "RegAddr : " & i.ToString & ", " & Hex(i) & " Data: " & RxString & vbCrLf
            End If

        Next

        SerialTransmissionFlag = False

    End Sub

    ''' <summary>
    ''' data is sent as both the address and the data byte, so it must be 0-255.
    ''' </summary>
    Private Sub WriteI2Cdata(ByVal data As Integer)

        ' Sends a CW1 frame with data in both the address and data bytes and waits up to 4 ticks.
        ' It neither tests nor sets SerialTransmissionFlag before sending, but clears it on both
        ' exits. EnableBtns runs only when the terminator arrives.
        Dim addr(9) As Byte

        'No command can't be sent, when a command is being processed
        ExpectedByteCount = 7


        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        'writes to i2c registers of LCOS chip via our FPGA communication.
        addr(0) = AscW("C")
        addr(1) = AscW("W")
        addr(2) = AscW("1")
        addr(3) = data
        addr(4) = data
        addr(5) = 0
        addr(6) = 0
        addr(7) = 10
        addr(8) = 13

        RxString = ""
        SerialPort1.Write(addr, 0, 9)
        Application.DoEvents()


        _100msCounter = 0
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 4 Then
                SerialTransmissionFlag = False
                Exit Sub
            End If
        End While

        Dim stringarray(1) As Char
        stringarray = RxString.ToCharArray(6, 2)

        Dim resultstr As String

        resultstr = New String(stringarray)
        EnableBtns()

        SerialTransmissionFlag = False
    End Sub


End Class
