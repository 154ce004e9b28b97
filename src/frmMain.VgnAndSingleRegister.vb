' Reads and writes single device registers over SerialPort1 for the button and combo-box handlers
' on the main form. Each register function builds a nine-byte frame ending in bytes 0A 0D and
' sends it. It then spins on Application.DoEvents until the shared RxString text contains "0A 0D"
' or _100msCounter passes its limit. SerialTransmissionFlag is the shared busy flag: a function
' returns an empty string while it is set, sets it before sending, and clears it once a reply is
' parsed. Handlers turn hex text boxes into numbers and show the results in text boxes.
Imports System.IO.Ports
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Declarations "


    ' ===========================================================
    ' ============= Write/Read 1 Reg =================

    Delegate Sub SetTextCallback(ByVal [text] As String)

#End Region

    ''' <summary>
    ''' Sweeps indexes 0 to 7. For each one it writes the index to register &amp;H10, waits 50 ms,
    ''' then reads that index's value into its box in txtBoxVGNArray.
    ''' </summary>
    Private Sub ReadVGNButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadVGNButton.Click

        ' **********************************************
        ' CXXTAR, Read VGN
        ' **********************************************

        ' Check if a product is selected
        If IsProductSelected() = False Then
            Exit Sub
        End If

        ' DoEvents runs inside the sweep, so clicks are still handled; disabling the buttons keeps
        ' a second click from starting an overlapping sweep.
        DisableBtns()

        ' Get VGAIN, update spreadsheet
        For i As Integer = 0 To 7

            ' Index 0 is written and read here and again below, so its box ends up holding the
            ' second reading.
            If i = 0 Then
                WriteRegister(&H10, i)
                Thread.Sleep(50)

                txtBoxVGNArray(i).Text = ReadVGNRegister(i)
            End If

            ' Write to VTGABSEL register first
            txtBoxArray(16).Text = "0" + CStr(i)
            WriteRegister(&H10, i)
            Application.DoEvents()
            Thread.Sleep(50)
            txtBoxVGNArray(i).Text = ReadVGNRegister(i)
            Application.DoEvents()
        Next

        EnableBtns()
    End Sub

    ''' <summary>
    ''' Returns a 16-bit value as decimal text, or "" when busy or when RegAddr is outside 0 to 255.
    ''' </summary>
    Private Function ReadVGNRegister(RegAddr As Integer) As String
        Dim WriteBuffer(9) As Byte
        Dim CharVal() As Char
        Dim ReadString As String
        Dim HexValStr As String
        Dim HexValStr2nd As String
        Dim retStr As String

        If SerialTransmissionFlag = True Then
            Return ""
        End If

        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        SerialTransmissionFlag = True

        ExpectedByteCount = 7

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        ' Frame layout: three fixed header bytes, the register address, three zero bytes, then LF
        ' and CR.
        WriteBuffer(0) = &H43
        WriteBuffer(1) = &H41
        WriteBuffer(2) = &H30
        WriteBuffer(3) = RegAddr
        WriteBuffer(4) = 0
        WriteBuffer(5) = 0
        WriteBuffer(6) = 0
        WriteBuffer(7) = &HA
        WriteBuffer(8) = &HD

        RxString = ""
        SerialPort1.Write(WriteBuffer, 0, 9)
        Application.DoEvents()

        ' Wait for return value
        _100msCounter = 0

        ' RxString holds received bytes as two-digit hex pairs separated by spaces, so each byte
        ' takes three characters.
        Do Until RxString.Contains("0A 0D")   ' ^(([0-9a-fA-F]{2} )+)?0A 0D$

            Application.DoEvents()

            ' This gives up after the counter passes 2, a far shorter wait than the limit of 20 in
            ' Read1Register and Write1Register.
            If _100msCounter > 2 Then
                Return (CheckSerialResponseTime())
            End If
        Loop

        ReadString = RxString
        ' Characters 6-7 are the third reply byte (high) and 9-10 are the fourth (low). For
        ' example, a reply of "43 41 01 2C 0A 0D" gives 01 and 2C, so 1*256 + 44 = 300.
        CharVal = ReadString.ToCharArray(6, 2)
        HexValStr = New String(CharVal)
        ReadString = RxString
        CharVal = ReadString.ToCharArray(9, 2)
        HexValStr2nd = New String(CharVal)
        retStr = CStr(Hex2Dec(HexValStr2nd) + Hex2Dec(HexValStr) * 256)

        SerialTransmissionFlag = False

        Return retStr

    End Function

    ''' <summary>
    ''' Only "1.2", "1.6" and "2.0" write a fixed gamma, passed as ten times the value. Any other
    ''' text is only copied to txtSystemGamma, and the LUT refresh runs in every case.
    ''' </summary>
    Private Sub SysGammaCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SysGammaCombo.SelectedIndexChanged
        Dim t As String

        txtSystemGamma.Text = SysGammaCombo.Text

        t = SysGammaCombo.Text
        Select Case t
            Case "1.2"
                WriteFixedSystemGamma(12)
            Case "1.6"
                WriteFixedSystemGamma(16)
            Case "2.0"
                WriteFixedSystemGamma(20)
        End Select

        ' quick update
        btnUpdateLUT_Click(0, Nothing)

    End Sub

    ''' <summary>
    ''' Returns the third reply byte as two hex characters. dev is not range-checked here, and the
    ''' click handlers pass it as a Byte.
    ''' </summary>
    Private Function Read1Register(dev As Integer, RegAddr As Integer) As String
        Dim WriteBuffer(9) As Byte
        Dim CharVal() As Char
        Dim ReadString As String
        Dim HexValStr As String

        If SerialTransmissionFlag = True Then
            Return ""
        End If

        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        SerialTransmissionFlag = True

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        ExpectedByteCount = 7

        RxString = ""


        WriteBuffer(0) = &H43
        ' The second byte selects a read; Write1Register sends &H77 in this place.
        WriteBuffer(1) = &H72
        WriteBuffer(2) = dev
        WriteBuffer(3) = RegAddr
        WriteBuffer(4) = 0
        WriteBuffer(5) = 0
        WriteBuffer(6) = 0
        WriteBuffer(7) = &HA
        WriteBuffer(8) = &HD

        SerialPort1.Write(WriteBuffer, 0, 9)
        Application.DoEvents()

        ' Wait for return value
        _100msCounter = 0
        Do Until RxString.Contains("0A 0D")   ' ^(([0-9a-fA-F]{2} )+)?0A 0D$
            Application.DoEvents()
            If _100msCounter > 20 Then
                Return (CheckSerialResponseTime())
            End If
        Loop

        ReadString = RxString
        CharVal = ReadString.ToCharArray(6, 2)
        HexValStr = New String(CharVal)

        SerialTransmissionFlag = False

        Thread.Sleep(2)

        Return HexValStr

    End Function


    ''' <summary>
    ''' Sends data in byte 4 and returns the fourth reply byte as hex text. It returns "" if the
    ''' port is busy or if data or RegAddr is outside 0 to 255.
    ''' </summary>
    Private Function Write1Register(dev As Integer, RegAddr As Integer, data As Integer) As String
        Dim WriteBuffer(9) As Byte
        Dim CharVal() As Char
        Dim ReadString As String
        Dim HexValStr As String

        If SerialTransmissionFlag = True Then
            Return ""
        End If

        If data > 255 Or data < 0 Then
            Return ""
        End If

        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        SerialTransmissionFlag = True

        ExpectedByteCount = 7

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        RxString = ""


        WriteBuffer(0) = &H43
        WriteBuffer(1) = &H77
        WriteBuffer(2) = dev
        WriteBuffer(3) = RegAddr
        WriteBuffer(4) = data
        WriteBuffer(5) = 0
        WriteBuffer(6) = 0
        WriteBuffer(7) = &HA
        WriteBuffer(8) = &HD

        SerialPort1.Write(WriteBuffer, 0, 9)
        Application.DoEvents()

        ' Wait for return value
        _100msCounter = 0
        Do Until RxString.Contains("0A 0D")   ' ^(([0-9a-fA-F]{2} )+)?0A 0D$
            Application.DoEvents()
            If _100msCounter > 20 Then
                Return (CheckSerialResponseTime())
            End If
        Loop

        ReadString = RxString
        CharVal = ReadString.ToCharArray(9, 2)
        HexValStr = New String(CharVal)

        SerialTransmissionFlag = False

        Return HexValStr

    End Function


    Private Sub Write1RegBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Write1RegBtn.Click

        If DevAddBox.Text = "" Then
            Exit Sub
        End If

        Dim DevAddress As Byte
        Dim RegAddress As Byte
        Dim RegData As Integer
        Dim ReadBack As String

        ' The addresses are Byte, so hex text above FF cannot be stored in them.
        DevAddress = Hex2Dec(DevAddBox.Text)
        RegAddress = Hex2Dec(Read1RegBox.Text)
        ' The data field is hex, as the address fields are; Write1Register refuses a value above
        ' FF.
        RegData = Hex2Dec(Write1RegBox.Text)

        ReadBack = Write1Register(DevAddress, RegAddress, RegData)

        ' DevAddress prints in decimal, so "1A" in the box shows as 26 next to the hex reply.
        txtSoftMesg.Text = "Read1Reg :" + DevAddress.ToString + "  = " & ReadBack & vbCrLf

    End Sub

    ''' <summary>
    ''' Reads one register using the same hex device and register boxes as the write button, and
    ''' shows the reply in txtSoftMesg.
    ''' </summary>
    Private Sub Read1RegBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Read1RegBtn.Click
        If DevAddBox.Text = "" Then
            Exit Sub
        End If

        Dim DevAddress As Byte
        Dim RegAddress As Byte
        Dim ReadBack As String
        DevAddress = Hex2Dec(DevAddBox.Text)
        RegAddress = Hex2Dec(Read1RegBox.Text)


        ReadBack = Read1Register(DevAddress, RegAddress)

        txtSoftMesg.Text = "Read1Reg :" + DevAddress.ToString + "  = " & ReadBack & vbCrLf

    End Sub
End Class
