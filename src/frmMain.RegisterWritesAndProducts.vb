' Drives a connected device over SerialPort1. Each transfer builds a short command, writes it,
' then pumps the message loop until RxString contains "0A 0D" or _100msCounter (advanced by
' tmr100ms) passes a limit, and then picks hex digit pairs out of the reply.
' SerialTransmissionFlag is the shared guard: each transfer returns early if it is set, sets it
' before sending and clears it once a reply is parsed. Product buttons set DUT and call
' SetupProduct, which fixes the register count, scrollbar ranges and default register boxes that
' later reads and gamma writes index into. DisableBtns and EnableBtns bracket the longer
' operations, and the scrollbar handlers write a register and read it back.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO.Ports
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads one register by sending four single bytes: 'e', 'H', the address and 'r'. Each is its
    ''' own Write call with a 1 ms pause after it. The result is the first hex pair of the reply,
    ''' converted by Hex2Dec. Returns 0 without sending if another transfer holds
    ''' SerialTransmissionFlag or the address is outside 0-255.
    ''' </summary>
    Private Function ReadOLEDSerialSXGA(ByVal RegAddr As Integer) As Byte

        If SerialTransmissionFlag = True Then
            Return 0
        End If
        If RegAddr > 255 Or RegAddr < 0 Then
            Return 0
        End If

        SerialTransmissionFlag = True
        ' ExpectedByteCount is shared state set before every send: 3 for this single-register
        ' read, 7 for the nine-byte command frames and 29 for the full register dump.
        ExpectedByteCount = 3

        ' Only element 0 is used; each Write call below sends exactly one byte from it.
        Dim DataStream(1) As Byte 'Declare 2 byte variable

        DataStream(0) = Asc("e") 'enable write
        SerialPort1.Write(DataStream, 0, 1)
        Threading.Thread.Sleep(1)

        DataStream(0) = Asc("H") 'high bands
        SerialPort1.Write(DataStream, 0, 1)
        Threading.Thread.Sleep(1)

        ' RegAddr is an Integer assigned into a Byte under Option Strict Off; the 0-255 check
        ' above keeps this implicit conversion from overflowing.
        DataStream(0) = RegAddr
        SerialPort1.Write(DataStream, 0, 1)
        Threading.Thread.Sleep(1)

        DataStream(0) = Asc("r") 'read address
        ' RxString is cleared just before the final byte goes out, so the wait loop only reacts to
        ' a reply to this request.
        RxString = "" 'Reset Rx String to null
        SerialPort1.Write(DataStream, 0, 1)

        Application.DoEvents()

        ' _100msCounter is advanced by tmr100ms_Tick, which only runs while DoEvents pumps
        ' messages; resetting it here starts the timeout for this request.
        _100msCounter = 0

        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            ' More than 2 ticks counts as no reply. That is roughly 300 ms if the timer fires
            ' every 100 ms. The fallback value comes from CheckSerialResponseTime and goes through
            ' Hex2Dec.
            If _100msCounter > 2 Then
                Return Hex2Dec(CheckSerialResponseTime())
            End If
        Loop

        Dim Tempstring(1) As Char 'read 2 bytes
        ' Characters 0 and 1 are the first hex pair of the reply. With two digits and a space per
        ' byte, a reply starting "4B 0A 0D" gives "4B".
        Tempstring = RxString.ToCharArray(0, 2) 'Example 00 - address of register in serial string
        Dim RegisterStr As String
        Dim register1 As Byte
        RegisterStr = New String(Tempstring) 'Example if Rxstring is 004B000A0D, Extract 004B.
        register1 = Hex2Dec(RegisterStr)

        ' Cleared once the reply has been parsed, so the next transfer can start.
        SerialTransmissionFlag = False
        Return register1

    End Function

    ''' <summary>
    ''' Writes one byte to a register with a nine-byte frame: "CW", band '0', address, data, two
    ''' zero bytes, then LF and CR. Returns "" without sending when busy or when either value is
    ''' outside 0-255. Opens the port if it is closed, as SetupProduct leaves it. Waits up to 20
    ''' timer ticks for the "0A 0D" terminator and returns the fourth hex pair of the reply.
    ''' </summary>
    Private Function WriteRegister(ByVal RegAddr As Integer, ByVal data As Integer) As String
        ' Ten elements are allocated, but Write sends only indexes 0-8.
        Dim DataStream(9) As Byte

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
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If

        ' Cleared before the frame is written so a terminator left from an earlier exchange cannot
        ' end the wait loop early.
        RxString = ""

        DataStream(0) = Asc("C") 'Commmand Byte 1
        DataStream(1) = Asc("W") 'Command Byte 2
        DataStream(2) = Asc("0") 'Band Address
        DataStream(3) = RegAddr 'Register Address
        DataStream(4) = data
        DataStream(5) = 0 'false
        DataStream(6) = 0 'false
        DataStream(7) = 10 'line feed
        DataStream(8) = 13 'carriage return
        SerialPort1.Write(DataStream, 0, 9)

        Application.DoEvents()

        _100msCounter = 0
        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            ' This frame allows more than 20 ticks, ten times the limit of the single-byte read.
            If _100msCounter > 20 Then
                Return CheckSerialResponseTime()
            End If
        Loop

        Dim Tempstring(1) As Char
        ' Each reply byte takes three characters (two hex digits and a space), so index 9 starts
        ' the fourth byte. In "43 57 30 4B 0A 0D" it picks "4B".
        Tempstring = RxString.ToCharArray(9, 2)
        Dim RegisterStr As String
        RegisterStr = New String(Tempstring)

        SerialTransmissionFlag = False
        Return RegisterStr
    End Function

    ''' <summary>
    ''' Uses the same nine-byte layout as WriteRegister but with band '1' and an 'S' in byte 6. The
    ''' form's buttons stay disabled while it waits, and the timeout is only 2 ticks. Returns the
    ''' fourth hex pair of the reply, or "" when busy or out of range.
    ''' </summary>
    Private Function WriteRegisterXGA(ByVal RegAddr As Integer, ByVal data As Integer) As String

        If SerialTransmissionFlag = True Then
            Return ""
        End If
        If data > 255 Or data < 0 Then
            Return ""
        End If
        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        ' Buttons are disabled before the flag is set; EnableBtns below turns them back on after
        ' the reply is parsed.
        Call DisableBtns()
        SerialTransmissionFlag = True

        ExpectedByteCount = 7
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If

        Dim DataStream(9) As Byte

        DataStream(0) = Asc("C")
        DataStream(1) = Asc("W")
        DataStream(2) = Asc("1") 'Access Secondary Decode/Encode Registers
        DataStream(3) = RegAddr 'Register Address
        DataStream(4) = data
        DataStream(5) = 0 'false
        DataStream(6) = Asc("S") 'Confirmation that next byte is final one
        DataStream(7) = 10 'line feed
        DataStream(8) = 13 'carriage return
        RxString = "" 'Reset Rx String to null
        SerialPort1.Write(DataStream, 0, 9)
        Application.DoEvents()

        _100msCounter = 0

        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then
                Return CheckSerialResponseTime()
            End If
        Loop

        Dim Tempstring(1) As Char 'read 2 bytes
        ' Index 9 is the fourth hex pair, the same reply byte that WriteRegister returns.
        Tempstring = RxString.ToCharArray(9, 2)
        Dim RegisterStr As String
        RegisterStr = New String(Tempstring) 'Example if Rxstring is 004B000A0D, Extract 004B.

        Call EnableBtns()
        SerialTransmissionFlag = False
        Return RegisterStr
    End Function

    ''' <summary>
    ''' Sends a "CH0" frame with the address and data, laid out otherwise like WriteRegister, with a
    ''' 20-tick timeout. Returns the third hex pair of the reply (index 6) rather than the fourth.
    ''' </summary>
    Private Function WriteFPGARegister(ByVal RegAddr As Integer, ByVal data As Integer) As String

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

        Dim DataStream(9) As Byte

        DataStream(0) = Asc("C")
        DataStream(1) = Asc("H")
        DataStream(2) = Asc("0")
        DataStream(3) = RegAddr 'Register Address
        DataStream(4) = data
        DataStream(5) = 0 'false
        DataStream(6) = 0 'false
        DataStream(7) = 10 'line feed
        DataStream(8) = 13 'carriage return
        RxString = ""
        SerialPort1.Write(DataStream, 0, 9)

        Application.DoEvents()

        _100msCounter = 0
        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 20 Then
                Return CheckSerialResponseTime()
            End If
        Loop
        Dim Tempstring(1) As Char
        ' Byte n of the reply starts at character 3 × (n − 1), so index 6 is the third byte.
        Tempstring = RxString.ToCharArray(6, 2) ' start at 6th byte
        Dim RegisterStr As String
        RegisterStr = New String(Tempstring)

        SerialTransmissionFlag = False
        Return RegisterStr
    End Function

    ''' <summary>
    ''' Sends a "CK0" frame that carries two data bytes and a table selector in bytes 4-6, where the
    ''' other write frames put zeros. The gamma write handlers pass the high byte, the low byte and
    ''' a table code of 4, 2 or 1. data1 and data2 are only checked against 255; the callers in this
    ''' file pass Byte values, which are already non-negative.
    ''' </summary>
    Private Function WriteGammaRegister(ByVal RegAddr As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal tbl As Byte) As String

        If SerialTransmissionFlag = True Then
            Return ""
        End If
        If data1 > 255 Then
            Return ""
        End If
        If data2 > 255 Then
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

        Dim DataStream(9) As Byte
        DataStream(0) = Asc("C")
        DataStream(1) = Asc("K")
        DataStream(2) = Asc("0")
        DataStream(3) = RegAddr 'Register Address
        DataStream(4) = data1
        DataStream(5) = data2
        ' tbl takes the slot that WriteRegisterXGA uses for 'S', so the frame stays nine bytes
        ' with LF and CR last.
        DataStream(6) = tbl
        DataStream(7) = 10 'line feed
        DataStream(8) = 13 'carriage return
        RxString = ""
        SerialPort1.Write(DataStream, 0, 9)

        Application.DoEvents()

        _100msCounter = 0
        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 20 Then
                Return CheckSerialResponseTime()
            End If
        Loop

        Dim Tempstring(1) As Char
        ' Returns the third hex pair of the reply, as WriteFPGARegister does.
        Tempstring = RxString.ToCharArray(6, 2) ' start at 6th byte
        Dim RegisterStr As String
        RegisterStr = New String(Tempstring)
        SerialTransmissionFlag = False
        Return RegisterStr
    End Function
    'Read Register 99 - firmware version
    Private Function ReadFWVersion() As String

        ' Asks for the firmware version with a "CV0" frame whose other payload bytes are zero.
        ' Allows 35 ticks; on timeout it clears the flag and returns "", leaving txtFWversion
        ' blank. On success the text box shows the parsed value scaled down by 10, while the raw
        ' hex pair is returned.
        If SerialTransmissionFlag = True Then
            Return ""
        End If

        SerialTransmissionFlag = True 'in serial transmission
        ExpectedByteCount = 3
        txtFWversion.Text = ""

        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        ' Both buffers are emptied before sending so stale bytes already waiting cannot supply the
        ' terminator or the version digits.
        SerialPort1.DiscardOutBuffer() ' flush out buffer
        SerialPort1.DiscardInBuffer() 'flushh out buffer

        Dim DataStream(9) As Byte
        DataStream(0) = Asc("C")
        DataStream(1) = Asc("V")
        DataStream(2) = Asc("0")
        DataStream(3) = 0 'Register is not an address
        DataStream(4) = 0 'false
        DataStream(5) = 0 'false
        DataStream(6) = 0 'false
        DataStream(7) = 10 'line feed
        DataStream(8) = 13 'carriage return
        RxString = ""
        SerialPort1.Write(DataStream, 0, 9)

        Application.DoEvents()

        _100msCounter = 0

        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 35 Then
                SerialTransmissionFlag = False 'no longer in serial transmission
                Return ""
            End If

        Loop
        Dim Tempstring(1) As Char 'convert received string into a char array of 2 bytes
        Dim FWVERStr As String
        Dim FWVERInt As Single
        FWVERStr = ""
        ' RxString holds at least the terminator once the loop exits; the check keeps FWVERStr as
        ' "" if it were empty.
        If RxString <> "" Then
            Tempstring = RxString.ToCharArray(6, 2)
            FWVERStr = Tempstring(0) & Tempstring(1) 'Convert the Firmware revision string to a hex string
        End If

        ' The parsed hex pair is divided by 10 into a Single, so a pair that Hex2Dec turns into 15
        ' displays as 1.5.
        FWVERInt = Hex2Dec(FWVERStr) / 10

        txtFWversion.Text = FWVERInt.ToString 'Convert the HEX string to a decimal string once more
        SerialTransmissionFlag = False 'no longer in serial transmission
        Return FWVERStr
    End Function

    'Read Register for SVGA production
    Private Sub ReadRegisterSVGA()
        ' Reads the whole register set with a single 'R' byte. It fills txtBoxArray(0) through
        ' txtBoxArray(DUTRegistersCount) from the reply, three characters per register. After 35
        ' ticks without the terminator, every box shows "XX" and is recoloured instead.
        Dim i, j, k As Int32

        If SerialTransmissionFlag = True Then
            Exit Sub
        End If
        SerialTransmissionFlag = True

        ExpectedByteCount = 29

        Dim DataStream(1) As Byte 'Declare 2 byte variable
        DataStream(0) = Asc("R") 'Load 1 byte in

        RxString = "" 'Reset Rx String to null
        SerialPort1.Write(DataStream, 0, 1)

        Application.DoEvents()

        _100msCounter = 0

        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 35 Then ' about 3.5 seconds
                ' The loop is inclusive, so DUTRegistersCount + 1 boxes are marked; that is 61
                ' when SetupProduct has set 60 for XGA.
                For i = 0 To DUTRegistersCount
                    txtBoxArray(i).Text = "XX"
                    txtBoxChangeBackColor(i)
                Next
                SerialTransmissionFlag = False
                Exit Sub
            End If
        Loop

        Dim Tempstring(1) As Char 'read 2 bytes
        Dim RTRBOutputString As String
        j = 0

        For k = 0 To DUTRegistersCount
            Tempstring = RxString.ToCharArray(j, 2) 'Example 00 - address of register in serial string
            RTRBOutputString = New String(Tempstring) 'Example if Rxstring is 004B000A0D, Extract 004B.
            ' Any "FF" pair is displayed as "00", so no box shows FF after this read.
            If RTRBOutputString = "FF" Then
                RTRBOutputString = "00"
            End If
            txtBoxArray(k).Text = RTRBOutputString

            'update color indication
            Call txtBoxChangeBackColor(k)
            ' Skips the two hex digits and the separating space. Register k is read from index 3k,
            ' so register 10 starts at character 30.
            j = j + 3

            ' Lets the form repaint each box as it is filled.
            Application.DoEvents()

        Next

        SerialTransmissionFlag = False
    End Sub

    ''' <summary>
    ''' Sends a "CU0" command with a zero payload and waits up to 260 ticks for the terminator, far
    ''' longer than any other command here. Buttons are disabled for the whole wait and re-enabled
    ''' on both the timeout and the reply path.
    ''' </summary>
    Private Sub btnUpdateLUT_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnUpdateLUT.Click

        If SerialTransmissionFlag = True Then
            Exit Sub
        End If

        ' DUT must be set; IsProductSelected shows a message and the handler stops before touching
        ' the port.
        If Not IsProductSelected() Then
            Exit Sub
        End If

        SerialTransmissionFlag = True
        DisableBtns()
        ExpectedByteCount = 7
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If

        Dim DataStream(9) As Byte

        DataStream(0) = Asc("C")
        DataStream(1) = Asc("U")
        DataStream(2) = Asc("0") 'Band Address
        DataStream(3) = 0 'Register Address
        DataStream(4) = 0
        DataStream(5) = 0
        DataStream(6) = 0
        DataStream(7) = 10 'line feed
        DataStream(8) = 13 'carriage return
        RxString = "" 'Reset Rx String to null
        SerialPort1.Write(DataStream, 0, 9)

        Application.DoEvents()

        _100msCounter = 0

        'Wait loop until received correct string
        Do While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 260 Then
                SerialTransmissionFlag = False
                EnableBtns()
                Exit Sub
            End If
        Loop

        Dim Tempstring(1) As Char
        Tempstring = RxString.ToCharArray(6, 2)
        Dim RegisterStr As String
        RegisterStr = New String(Tempstring)
        EnableBtns()
        SerialTransmissionFlag = False

    End Sub

    ''' <summary>
    ''' Builds a nine-character string from "CR0", Chr(5) and five Chr(0) characters and writes it
    ''' as text. It sends no LF/CR pair and does not wait for a reply. The flag is held only while
    ''' Write runs.
    ''' </summary>
    Private Sub btnSendCommand_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim c1() As Char
        Dim FinalString As String

        If SerialTransmissionFlag = True Then
            Exit Sub
        End If

        SerialTransmissionFlag = True
        ReDim c1(8)
        c1(0) = "C"
        c1(1) = "R"
        c1(2) = "0"
        c1(3) = Chr(5)
        c1(4) = Chr(0)
        c1(5) = Chr(0)
        c1(6) = Chr(0)
        c1(7) = Chr(0)
        c1(8) = Chr(0)

        FinalString = New String(c1)
        SerialPort1.Write(FinalString)

        SerialTransmissionFlag = False

    End Sub

    ''' <summary>
    ''' Selects DSVGA, reconfigures the form through SetupProduct and refreshes the port list. A
    ''' missing port only produces a warning; the product stays selected either way.
    ''' </summary>
    Private Sub setProdDSVGA()
        DUT = "DSVGA"
        SetupProduct()
        PollAvailableSerialPorts()

        If cmbPort.Text = "" Then
            MessageBox.Show("Please select a Comm Port.")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as setProdDSVGA, for XGA.
    ''' </summary>
    Private Sub btnProdXGA_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnProdXGA.Click
        DUT = "XGA"
        SetupProduct()
        PollAvailableSerialPorts()

        If cmbPort.Text = "" Then
            MessageBox.Show("Please select a Comm Port.")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Handles btnProdSXGA150.Click and sets DUT to "2Kx2K". It skips PollAvailableSerialPorts, so
    ''' the port check uses whatever cmbPort already shows.
    ''' </summary>
    Private Sub btnProd2K_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnProdSXGA150.Click

        DUT = "2Kx2K"
        SetupProduct()

        If cmbPort.Text = "" Then
            MessageBox.Show("Please select a Comm Port.")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Selects "2Kx2K" exactly as btnProd2K_Click does.
    ''' </summary>
    Private Sub btnProdDSVGA_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        DUT = "2Kx2K"
        SetupProduct()

        If cmbPort.Text = "" Then
            MessageBox.Show("Please select a Comm Port.")
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Same sequence as setProdDSVGA, for SXGA096.
    ''' </summary>
    Private Sub btnProdSXGA096_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnProdSXGA096.Click
        DUT = "SXGA096"
        SetupProduct()
        PollAvailableSerialPorts()

        If cmbPort.Text = "" Then
            MessageBox.Show("Please select a Comm Port.")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Puts the product buttons back to the default control colour so SetupProduct can then mark
    ''' only the chosen one green. Also enables btnReadEEPROM.
    ''' </summary>
    Private Sub SetupControlsForTesting()
        btnReadEEPROM.Enabled = True
        btnProdRev2.BackColor = Color.FromKnownColor(KnownColor.Control)
        btnProd3D.BackColor = Color.FromKnownColor(KnownColor.Control)
        btnProdVGA.BackColor = Color.FromKnownColor(KnownColor.Control)
        btnProdSXGA.BackColor = Color.FromKnownColor(KnownColor.Control)
        btnProdWUXGA.BackColor = Color.FromKnownColor(KnownColor.Control)

        btnProdXGA.BackColor = Color.FromKnownColor(KnownColor.Control)
        btnProdSXGA096.BackColor = Color.FromKnownColor(KnownColor.Control)
        btnProdSXGA150.BackColor = Color.FromKnownColor(KnownColor.Control)
    End Sub

    ''' <summary>
    ''' Reconfigures the form for the product in DUT. It closes the port and sets ExpectedByteCount,
    ''' the register count, scrollbar ranges and labels for that product. It then reloads default
    ''' register values and names. A DUT that matches no branch keeps the previous counts and
    ''' ranges.
    ''' </summary>
    Private Sub SetupProduct()

        SetupControlsForTesting()

        ' The port is closed here; WriteRegister and the other frame writers reopen it on their
        ' next call.
        If SerialPort1.IsOpen Then
            SerialPort1.Close()
        End If

        If DUT = "XGA" Then
            btnProdXGA.BackColor = Color.LawnGreen
            ExpectedByteCount = 7
            btnReadEEPROM.Text = "Setup"
            ' Highest register index rather than a count: loops run from 0 to 60, which covers 61
            ' registers.
            DUTRegistersCount = 60
            txtNumWafer.Visible = True
            ' The scrlBRT1 maximum is 240 here, 224 for SXGA096, SXGA150 and DSVGA, and 249 for
            ' 2Kx2K. scrlBRT2 is 0-127 for every product.
            scrlBRT1.Minimum = 0 : scrlBRT1.Maximum = 240
            scrlBRT2.Minimum = 0 : scrlBRT2.Maximum = 127

            lblScrll1.Text = "IDRF"
            lblScrl2.Text = "DIMCTL"

        ElseIf DUT = "SXGA096" Then
            btnProdSXGA096.BackColor = Color.LawnGreen
            ExpectedByteCount = 7
            btnReadEEPROM.Text = "Setup"
            DUTRegistersCount = 68
            scrlBRT1.Minimum = 0 : scrlBRT1.Maximum = 224
            scrlBRT2.Minimum = 0 : scrlBRT2.Maximum = 127

            lblScrll1.Text = "IDRF"
            lblScrl2.Text = "DIMCTL"

        ElseIf DUT = "2Kx2K" Then
            btnProdSXGA096.BackColor = Color.LawnGreen
            ExpectedByteCount = 7
            btnReadEEPROM.Text = "Read"
            DUTRegistersCount = 118
            scrlBRT1.Minimum = 0 : scrlBRT1.Maximum = 249
            scrlBRT2.Minimum = 0 : scrlBRT2.Maximum = 127

            lblScrll1.Text = "IDRF"
            lblScrl2.Text = "DIMCTL"

        ElseIf DUT = "SXGA150" Then
            btnProdSXGA096.BackColor = Color.LawnGreen
            ExpectedByteCount = 7
            btnReadEEPROM.Text = "Read"
            DUTRegistersCount = 66
            scrlBRT1.Minimum = 0 : scrlBRT1.Maximum = 224
            scrlBRT2.Minimum = 0 : scrlBRT2.Maximum = 127

            lblScrll1.Text = "IDRF"
            lblScrl2.Text = "DIMCTL"

        ElseIf DUT = "DSVGA" Then
            btnProdSXGA150.BackColor = Color.LawnGreen
            ExpectedByteCount = 7
            btnReadEEPROM.Text = "Read"
            DUTRegistersCount = 68
            scrlBRT1.Minimum = 0 : scrlBRT1.Maximum = 224
            scrlBRT2.Minimum = 0 : scrlBRT2.Maximum = 127
            ' Only DSVGA also sets starting positions. Assigning Value does not raise the Scroll
            ' events that write registers.
            scrlBRT1.Value = 30
            scrlBRT2.Value = 64

            lblScrll1.Text = "IDRF"
            lblScrl2.Text = "DIMCTL"

        End If

        ' Labels are cleared first because SetupRegNames appends DefaultRegNames to the existing
        ' text; otherwise switching products would pile up names.
        ClearRegisterNames()

        Call ClearDefaultRegValues()
        ' Defaults are cleared and reloaded for this DUT before the boxes are filled. DefaultRegs
        ' must therefore hold indexes up to DUTRegistersCount.
        Call SetDefaultRegisterValues(DUT)
        For i As Integer = 0 To DUTRegistersCount
            txtBoxArray(i).Text = DefaultRegs(i)
            txtBoxArray(i).BackColor = Color.GreenYellow
            Application.DoEvents()
        Next i
        Call SetDefaultRegistersNames(DUT)
        SetupRegNames()
        ScanDirection = 0
    End Sub

    ''' <summary>
    ''' Turns the controls back on after an operation. It covers every control DisableBtns turns
    ''' off, plus the product buttons that DisableBtns leaves enabled.
    ''' </summary>
    Private Sub EnableBtns()
        btnReadRegisters.Enabled = True
        btnWriteRegisters.Enabled = True

        btnProdXGA.Enabled = True
        btnProdWUXGA.Enabled = True
        btnProdSXGA.Enabled = True
        btnProd3D.Enabled = True
        btnProdVGA.Enabled = True
        btnProdRev2.Enabled = True

        btnProdSXGA096.Enabled = True
        btnProdSXGA150.Enabled = True
        btnReadEEPROM.Enabled = True

        LoadDefaultGamma.Enabled = True

        A2DReadbtn.Enabled = True
        gbx2.Enabled = True
        CalibrateBtn.Enabled = True
        cmdReadBtn.Enabled = True
        btnReadBRT.Enabled = True

        btnOpenFile.Enabled = True
        btnWriteFile.Enabled = True

        ReadVGNButton.Enabled = True

        btnUpdateLUT.Enabled = True
        btnGammaRead.Enabled = True
        btnReadBlueGamma.Enabled = True
        btnWriteBlueGamma.Enabled = True
        BtnReadGreenGamma.Enabled = True
        btnWriteGreenGamma.Enabled = True
        btnFPGARead.Enabled = True
        btnGammaWrite.Enabled = True
        btnFPGAWrite.Enabled = True
        btnSetSystemGamma.Enabled = True

        btnFPGARead.Enabled = True

        btnGammaRead.Enabled = True

        btnFPGAWrite.Enabled = True

        btnFPGAWrite.Enabled = True
        btnGammaRead.Enabled = True

        btnUpdateLUT.Enabled = True

        scrlBRT1.Enabled = True
        scrlBRT2.Enabled = True

    End Sub

    ''' <summary>
    ''' Locks out the read, write, gamma, file and calibration buttons, btnProdXGA, btnProdSXGA150
    ''' and both scrollbars while an operation runs.
    ''' </summary>
    Private Sub DisableBtns()
        btnReadRegisters.Enabled = False
        btnWriteRegisters.Enabled = False
        btnProdSXGA150.Enabled = False
        btnReadEEPROM.Enabled = False
        CalibrateBtn.Enabled = False
        cmdReadBtn.Enabled = False
        gbx2.Enabled = False
        btnWriteRegisters.Enabled = False

        btnProdXGA.Enabled = False

        btnReadEEPROM.Enabled = False

        A2DReadbtn.Enabled = False
        btnSetSystemGamma.Enabled = False
        btnUpdateLUT.Enabled = False
        LoadDefaultGamma.Enabled = False
        btnReadBRT.Enabled = False
        btnOpenFile.Enabled = False
        btnWriteFile.Enabled = False
        ReadVGNButton.Enabled = False
        btnUpdateLUT.Enabled = False
        btnGammaRead.Enabled = False
        btnGammaWrite.Enabled = False
        btnReadBlueGamma.Enabled = False
        btnWriteBlueGamma.Enabled = False
        BtnReadGreenGamma.Enabled = False
        btnWriteGreenGamma.Enabled = False
        btnSetSystemGamma.Enabled = False
        btnFPGARead.Enabled = False

        btnFPGAWrite.Enabled = False
        btnGammaRead.Enabled = False
        btnUpdateLUT.Enabled = False

        scrlBRT1.Enabled = False
        scrlBRT2.Enabled = False

    End Sub

    ''' <summary>
    ''' Re-enables the controls directly, without touching SerialTransmissionFlag or
    ''' AccessingSerialPort.
    ''' </summary>
    Private Sub btnForceEnableBtns_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        EnableBtns()
    End Sub

    Private Function IsProductSelected() As Boolean
        ' DUT is empty until a product handler has set it; every guarded handler depends on this
        ' returning False, with a message, in that state.
        If DUT = "" Then
            MessageBox.Show("Select Product to be Tested.")
            Return False
        End If

        Return True
    End Function

    Private Sub btnDefaults_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        If Not IsProductSelected() Then
            Exit Sub
        End If

        SetDefaultRegisterValues(DUT)
        ' Fills a fixed 68 boxes (indexes 0-67), not DUTRegistersCount + 1.
        For i As Integer = 0 To 67
            txtBoxArray(i).Text = DefaultRegs(i)
            Application.DoEvents()
        Next i
    End Sub
    Private Sub btnFinish_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        If Not IsProductSelected() Then
            Exit Sub
        End If

        DisableBtns()
        txtNumSerial.Text = "" 'Reset Serial Number
        EnableBtns()

    End Sub
    Private Sub SetupRegNames()

        If Not IsProductSelected() Then
            Exit Sub
        End If

        ' Bounded by RegistersCount rather than DUTRegistersCount, and appends to the current
        ' label text.
        For i As Integer = 0 To RegistersCount
            lblArray(i).Text = lblArray(i).Text + DefaultRegNames(i)
            Application.DoEvents()
        Next i

    End Sub
    Private Sub tmr100ms_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmr100ms.Tick
        ' The counter stops at 1000. Every timeout limit in this file (at most 260) is reached
        ' well before that cap.
        If _100msCounter < 1000 Then
            _100msCounter = _100msCounter + 1
            Application.DoEvents()
        End If

    End Sub
    ''' <summary>
    ''' Reads the eight red gamma entries at addresses 0-7 with table code 4, pausing 5 ms between
    ''' reads. ReadRegister(0) is issued once before the first gamma read.
    ''' </summary>
    Private Sub btnGammaRead_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnGammaRead.Click

        If Not IsProductSelected() Then
            Exit Sub
        End If

        DisableBtns()
        RedGammaArray(0).Text = "1" 'Function requires at least one scroll bar selected, only 1 option here
        For Address As Byte = 0 To 7
            If Address = 0 Then
                Call ReadRegister(Address)
            End If
            ' At index 0 this replaces the "1" placed above once the value arrives.
            RedGammaArray(Address).Text = ReadGammaRegister(Address, 4)
            System.Threading.Thread.Sleep(5)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub
    ''' <summary>
    ''' Reads the eight green gamma entries with table code 2, in the same sequence as the red read.
    ''' </summary>
    Private Sub BtnReadGreenGamma_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles BtnReadGreenGamma.Click

        If Not IsProductSelected() Then
            Exit Sub
        End If

        DisableBtns()
        txtBoxGammaArray(0).Text = "1" 'Function requires at least one scroll bar selected, only 1 option here
        For Address As Integer = 0 To 7
            If Address = 0 Then
                Call ReadRegister(Address)
            End If
            txtBoxGammaArray(Address).Text = ReadGammaRegister(Address, 2)
            System.Threading.Thread.Sleep(5)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub
    ''' <summary>
    ''' Reads the eight blue gamma entries with table code 1, in the same sequence as the red read.
    ''' </summary>
    Private Sub btnReadBlueGamma_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnReadBlueGamma.Click

        If Not IsProductSelected() Then
            Exit Sub
        End If

        DisableBtns()
        BlueGammaArray(0).Text = "1" 'Function requires at least one scroll bar selected, only 1 option here
        For Address As Integer = 0 To 7
            If Address = 0 Then
                Call ReadRegister(Address)
            End If
            BlueGammaArray(Address).Text = ReadGammaRegister(Address, 1)
            System.Threading.Thread.Sleep(5)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub
    ''' <summary>
    ''' Writes the eight red entries with table code 4, splitting each box's decimal value into high
    ''' and low bytes. It mirrors them into the main register boxes as two-digit hex. Entry n lands
    ''' in txtBoxArray(48 + 2n) for the low byte and 49 + 2n for the high byte, so entries 0-7 cover
    ''' boxes 48-63. Busy checking is left to WriteGammaRegister, which returns "" while a transfer
    ''' is in progress.
    ''' </summary>
    Private Sub btnGammaWrite_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnGammaWrite.Click
        DisableBtns()
        For Address As Integer = 0 To 7
            ' For example, text "1000" gives 1000 / 256 = 3.906, and Fix makes 3. The low byte is
            ' then 1000 - 768 = 232.
            Dim gammaMSB As Byte = Fix(Val(RedGammaArray(Address).Text) / &H100)
            Dim gammaLSB As Byte = Val(RedGammaArray(Address).Text) - gammaMSB * &H100
            WriteGammaRegister(Address, gammaMSB, gammaLSB, 4)
            ' Values below 16 get a leading zero so each box holds two hex digits: 232 shows as
            ' "E8" and 3 as "03".
            If gammaLSB < 16 Then
                txtBoxArray((Address * 2) + 48).Text = "0" & Hex(gammaLSB)
            Else
                txtBoxArray((Address * 2) + 48).Text = Hex(gammaLSB)
            End If
            If gammaMSB < 16 Then
                txtBoxArray((Address * 2) + 49).Text = "0" & Hex(gammaMSB)
            Else
                txtBoxArray((Address * 2) + 49).Text = Hex(gammaMSB)
            End If
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()

        Next
        EnableBtns()
        ' Drops anything left in the receive buffer once all eight writes are done.
        SerialPort1.DiscardInBuffer()
    End Sub
    ''' <summary>
    ''' Writes the eight green entries with table code 2. It splits and mirrors them exactly as the
    ''' red handler does, into the same boxes 48-63.
    ''' </summary>
    Private Sub btnWriteGreenGamma_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnWriteGreenGamma.Click
        DisableBtns()
        For Address As Integer = 0 To 7
            Dim gammaMSB As Byte = Fix(Val(txtBoxGammaArray(Address).Text) / &H100)
            Dim gammaLSB As Byte = Val(txtBoxGammaArray(Address).Text) - gammaMSB * &H100
            WriteGammaRegister(Address, gammaMSB, gammaLSB, 2)

            If gammaLSB < 16 Then
                txtBoxArray((Address * 2) + 48).Text = "0" & Hex(gammaLSB)
            Else
                txtBoxArray((Address * 2) + 48).Text = Hex(gammaLSB)
            End If
            If gammaMSB < 16 Then
                txtBoxArray((Address * 2) + 49).Text = "0" & Hex(gammaMSB)
            Else
                txtBoxArray((Address * 2) + 49).Text = Hex(gammaMSB)
            End If
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next
        EnableBtns()
        SerialPort1.DiscardInBuffer()
    End Sub
    ''' <summary>
    ''' Writes the eight blue entries with table code 1. It splits and mirrors them exactly as the
    ''' red handler does, into the same boxes 48-63.
    ''' </summary>
    Private Sub btnWriteBlueGamma_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnWriteBlueGamma.Click
        DisableBtns()
        For Address As Integer = 0 To 7
            Dim gammaMSB As Byte = Fix(Val(BlueGammaArray(Address).Text) / &H100)
            Dim gammaLSB As Byte = Val(BlueGammaArray(Address).Text) - gammaMSB * &H100
            WriteGammaRegister(Address, gammaMSB, gammaLSB, 1)
            If gammaLSB < 16 Then
                txtBoxArray((Address * 2) + 48).Text = "0" & Hex(gammaLSB)
            Else
                txtBoxArray((Address * 2) + 48).Text = Hex(gammaLSB)
            End If
            If gammaMSB < 16 Then
                txtBoxArray((Address * 2) + 49).Text = "0" & Hex(gammaMSB)
            Else
                txtBoxArray((Address * 2) + 49).Text = Hex(gammaMSB)
            End If

            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next

        EnableBtns()
        SerialPort1.DiscardInBuffer()
    End Sub
    ''' <summary>
    ''' Writes the system gamma, then runs the LUT update through its click handler. That handler
    ''' still applies its own busy and product checks.
    ''' </summary>
    Private Sub btnSetSystemGamma_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSetSystemGamma.Click
        Call WriteSystemGamma()
        btnUpdateLUT_Click(0, Nothing)

    End Sub
    ''' <summary>
    ''' Writes the new scrollbar position to register 15, waits 30 ms, reads the register back into
    ''' txtBoxArray(15) and records the position in txtBRT2. EndScroll and ThumbTrack events are
    ''' ignored. Dragging therefore writes nothing until the thumb is released (ThumbPosition),
    ''' while arrow or page steps write at once.
    ''' </summary>
    Private Sub scrlBRT2_Scroll(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ScrollEventArgs) Handles scrlBRT2.Scroll
        Dim scroll As Integer
        'check for scroll position change
        If eventArgs.Type = ScrollEventType.EndScroll Then
            Exit Sub
        ElseIf eventArgs.Type = ScrollEventType.ThumbTrack Then
            Exit Sub
        End If

        ' DoEvents inside the transfer can deliver another Scroll event; this flag makes that
        ' event return instead of starting a second write.
        If AccessingSerialPort = True Then Exit Sub

        If Not IsProductSelected() Then
            Exit Sub
        End If

        DisableBtns()

        scroll = eventArgs.NewValue ' get value of brightness level scrollbar
        AccessingSerialPort = True
        ' The 0-127 range that SetupProduct sets keeps the value inside WriteRegister's 0-255
        ' check.
        WriteRegister(15, scroll)

        Threading.Thread.Sleep(30)

        txtBoxArray(15).Text = ReadRegister(15)

        txtBRT2.Text = scroll 'keep track of brightness scrollbar value

        AccessingSerialPort = False
        EnableBtns()
    End Sub
    ''' <summary>
    ''' Same flow as scrlBRT2_Scroll, for register 14, txtBoxArray(14) and txtBRT1.
    ''' </summary>
    Private Sub scrlBRT1_Scroll(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ScrollEventArgs) Handles scrlBRT1.Scroll

        Dim scroll As Integer
        'check for scroll position change
        If eventArgs.Type = ScrollEventType.EndScroll Then
            Exit Sub
        ElseIf eventArgs.Type = ScrollEventType.ThumbTrack Then
            Exit Sub
        End If

        If AccessingSerialPort = True Then Exit Sub

        If Not IsProductSelected() Then
            Exit Sub
        End If

        DisableBtns()

        scroll = eventArgs.NewValue ' get value of brightness level scrollbar
        AccessingSerialPort = True
        ' The maximums of 224 to 249 from SetupProduct stay within WriteRegister's 0-255 range, so
        ' every position is sent.
        WriteRegister(14, scroll)

        Threading.Thread.Sleep(30)

        txtBoxArray(14).Text = ReadRegister(14)

        txtBRT1.Text = scroll

        AccessingSerialPort = False
        EnableBtns()
    End Sub

End Class
