' Sets up the main form and the serial link used to read a device's memory into on-screen register
' boxes. On load the form disables its buttons and lists the serial ports. It then builds grids of
' labels and textboxes in four panels, selects the 2K product and fills the gamma boxes from a
' default table. The register arrays built here are shared: the EEPROM read fills them by index,
' with address 16 landing in box 0, so the setup routines must run before any code that indexes
' them. Incoming serial bytes arrive on the port's event thread, are formatted as hex and handed
' to the UI thread through ReceivedText.
Imports System.Text
Imports System.IO.Ports
Imports System.Threading 'Needed for thread functions

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' End stops the whole application at once when this form closes, so no other form or pending
    ''' code keeps the process running.
    ''' </summary>
    Private Sub frmMain_unLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        End
    End Sub

    ''' <summary>
    ''' Me.Show comes before the control-building calls, and each created control is followed by
    ''' DoEvents, so the panels appear on screen while they fill. SetLUT must stay after
    ''' SetupGammaRegistersControls because it writes into the gamma textbox arrays that routine
    ''' creates.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Width = 1110

        DisableBtns()

        PollAvailableSerialPorts()

        Me.Show()

        SetupFPGARegistersControls()
        SetupRegistersControls()
        SetupGammaRegistersControls()
        SetupVGNRegistersControls()

        SerialTransmissionFlag = False

        DUT = "2Kx2K"
        CreateDefaultsFolder()

        SysGammaCombo.Items.Add("1.2")
        SysGammaCombo.Items.Add("1.6")
        SysGammaCombo.Items.Add("2.0")

        ' The product button handler is called directly with Nothing for sender and event args, so
        ' it must not use either. It runs before SetLUT, which exits early unless
        ' IsProductSelected returns True.
        Call btnProd2K_Click(Nothing, Nothing)

        SetLUT()

    End Sub

    ''' <summary>
    ''' SetDefaultLUT(0) fills DefaultLUT, then each of the eight rows 0 to 7 (matching
    ''' GammaTotalRegisters = 7) gets the same entry in its green, red and blue box. This means all
    ''' three colour columns start identical.
    ''' </summary>
    Private Sub SetLUT()
        If Not IsProductSelected() Then Exit Sub

        SetDefaultLUT(0)

        Dim rw As Integer
        For rw = 0 To 7

            txtBoxGammaArray(rw).Text = DefaultLUT(rw)
            RedGammaArray(rw).Text = DefaultLUT(rw)
            BlueGammaArray(rw).Text = DefaultLUT(rw)
            Application.DoEvents()
        Next

    End Sub

#Region "Setup"

    ''' <summary>
    ''' Passes a 50-character space-filled buffer to the GetUserName overload, then keeps only the
    ''' text before the first null character written into it.
    ''' </summary>
    Private Function GetUserName() As String
        Dim UserName As String = New String(" ", 50)
        Dim BufferSize As Integer = 50

        Me.GetUserName(UserName, BufferSize)

        GetUserName = UserName.Substring(0, UserName.IndexOf(vbNullChar))

    End Function
    ' ********************************** Poll Available Serial Ports 

    Private Sub PollAvailableSerialPorts()

        Dim I As Integer
        Dim J As Integer
        I = 0

        cmbPort.Items.Clear()
        ' GetPortNames returns an empty array when no ports exist; UBound is then -1, so the loop
        ' below adds nothing and the combo stays empty.
        myPort = SerialPort.GetPortNames()

        For J = I To UBound(myPort, 1)
            cmbPort.Items.Add(myPort(J))
        Next

    End Sub

    ''' <summary>
    ''' Configures 8 data bits, no parity and one stop bit at the given rate; the BaudRate string is
    ''' converted to a number on assignment. Open throws if the port is missing or busy, and in that
    ''' case the status textboxes are not updated.
    ''' </summary>
    Private Sub SerialPortInit(ByVal PortNum As String, ByVal BaudRate As String)

        SerialPort1.PortName = PortNum
        SerialPort1.BaudRate = BaudRate
        SerialPort1.Parity = Parity.None
        SerialPort1.StopBits = StopBits.One
        SerialPort1.DataBits = 8
        SerialPort1.Open()

        txtCurrentComPort.Text = PortNum
        txtCurrentBaudRate.Text = BaudRate

        ' Discarding both buffers right after opening stops stale bytes from counting toward
        ' ExpectedByteCount in SerialPort1_DataReceived.
        SerialPort1.DiscardInBuffer()
        SerialPort1.DiscardOutBuffer()

    End Sub
    '##################################################################################################
    'Function: ClearRegisterNames
    'Purpose: Clear the registers' labels text
    'Limitations: Register numbers must be in hexadecimal
    '##################################################################################################
    Private Sub ClearRegisterNames()

        Dim I As Integer

        ' The bound is inclusive, so RegistersCount = 118 resets 119 labels. Numbers below 16 get
        ' a leading zero to keep two hex digits: 10 gives "0Ah: " and 26 gives "1Ah: ".
        For I = 0 To RegistersCount
            lblArray(I).Text = ""
            If (I < 16) Then
                lblArray(I).Text = "0" & I.ToString("X") & "h: "
            Else
                lblArray(I).Text = "" & I.ToString("X") & "h: "
            End If
            Application.DoEvents()
        Next
    End Sub
    '##################################################################################################
    'Function: SetupRegistersControls
    'Purpose: Create the dynamically allocated controls, registers panel
    '##################################################################################################
    Private Sub SetupRegistersControls()
        ' Arrays are sized 0 to 118, giving 119 label/textbox pairs. btnReadEEPROM_Click fills
        ' them from addresses 16 to 134, which is exactly 119 addresses.
        RegistersCount = 118

        Dim I As Integer
        Dim XPosition As Integer = 0
        Dim YPosition As Integer = 8  'Reset the vertical position

        ReDim lblArray(RegistersCount)
        For I = 0 To RegistersCount
            lblArray(I) = New Label()

            lblArray(I).BorderStyle = BorderStyle.Fixed3D
            lblArray(I).Width = 90
            lblArray(I).Height = 20
            If (I < 16) Then
                lblArray(I).Text = "0" & I.ToString("X") & "h: "
            Else
                lblArray(I).Text = "" & I.ToString("X") & "h: "
            End If

            ' Labels are 20 high and start at Y = 8, so label i would sit at 8 + 20*i. At i = 22
            ' the position reaches 448 > 440, so labels 0 to 21 fill the first column and each
            ' later column starts 90 + 30 = 120 pixels to the right.
            If YPosition > 440 Then
                YPosition = 8
                XPosition = XPosition + lblArray(I).Width + 30
            End If

            lblArray(I).Top = YPosition
            lblArray(I).Left = XPosition
            YPosition = YPosition + lblArray(I).Height

            PanelRegisters.Controls.Add(lblArray(I))
            Application.DoEvents()
        Next

        'Create textboxes
        XPosition = 90
        YPosition = 8  'Reset the vertical position

        ReDim txtBoxArray(RegistersCount)
        For I = 0 To RegistersCount
            txtBoxArray(I) = New TextBox()
            txtBoxArray(I).Width = 25
            txtBoxArray(I).Height = 24
            txtBoxArray(I).BackColor = Color.Aqua
            txtBoxArray(I).Text = "00"

            If YPosition > 440 Then
                YPosition = 8
                XPosition = XPosition + txtBoxArray(I).Width + 95
            End If

            txtBoxArray(I).Top = YPosition
            txtBoxArray(I).Left = XPosition
            YPosition = YPosition + txtBoxArray(I).Height

            PanelRegisters.Controls.Add(txtBoxArray(I))
            Application.DoEvents()
        Next

    End Sub
    '##################################################################################################
    'Function: SetupFPGARegistersControls
    'Purpose: Create the dynamically allocated controls, FPGA panel
    '##################################################################################################
    Private Sub SetupFPGARegistersControls()
        ' The bound is inclusive, so 7 rows (0 to 6) are built. The tallest position, 8 + 20*6 =
        ' 128, never passes the 420 wrap limit, and every index is below 16, so each label gets
        ' the leading zero.
        Dim FPGATotalRegisters As Integer = 6
        Dim I As Integer
        Dim XPosition As Integer = 0
        Dim YPosition As Integer = 8  'Reset the vertical position

        ReDim lblFPGAArray(FPGATotalRegisters)
        For I = 0 To FPGATotalRegisters
            lblFPGAArray(I) = New Label()

            lblFPGAArray(I).BorderStyle = BorderStyle.Fixed3D
            lblFPGAArray(I).Width = 90
            lblFPGAArray(I).Height = 20
            If (I < 16) Then
                lblFPGAArray(I).Text = "0" & I.ToString("X") & "h: "
            Else
                lblFPGAArray(I).Text = "" & I.ToString("X") & "h: "
            End If

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + lblFPGAArray(I).Width + 30
            End If

            lblFPGAArray(I).Top = YPosition
            lblFPGAArray(I).Left = XPosition
            YPosition = YPosition + lblFPGAArray(I).Height

            PanelFPGA.Controls.Add(lblFPGAArray(I))
            Application.DoEvents()
        Next

        'Create textboxes
        XPosition = 90
        YPosition = 8  'Reset the vertical position

        ReDim txtBoxFPGAArray(FPGATotalRegisters)
        For I = 0 To FPGATotalRegisters
            txtBoxFPGAArray(I) = New TextBox()
            txtBoxFPGAArray(I).Width = 25
            txtBoxFPGAArray(I).Height = 24
            txtBoxFPGAArray(I).Text = "00"

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + txtBoxFPGAArray(I).Width + 95
            End If

            txtBoxFPGAArray(I).Top = YPosition
            txtBoxFPGAArray(I).Left = XPosition
            YPosition = YPosition + txtBoxFPGAArray(I).Height

            PanelFPGA.Controls.Add(txtBoxFPGAArray(I))
            Application.DoEvents()
        Next

    End Sub
    '##################################################################################################
    'Function: SetupGammaRegistersControls
    'Purpose: Create the dynamically allocated controls, gamma panel
    '##################################################################################################
    Private Sub SetupGammaRegistersControls()
        ' Builds 8 rows (0 to 7), each with a label showing only the hex index and no "h:" suffix.
        ' To its right sit three 35-wide textboxes at X = 90, 130 and 170, filled in the order
        ' red, green (txtBoxGammaArray), blue, leaving a 5-pixel gap between them.
        Dim GammaTotalRegisters As Integer = 7
        Dim I As Integer
        Dim XPosition As Integer = 0
        Dim YPosition As Integer = 8  'Reset the vertical position

        ReDim lblGammaArray(GammaTotalRegisters)
        For I = 0 To GammaTotalRegisters
            lblGammaArray(I) = New Label()

            lblGammaArray(I).BorderStyle = BorderStyle.Fixed3D
            lblGammaArray(I).Width = 90
            lblGammaArray(I).Height = 20
            lblGammaArray(I).Text = "" & I.ToString("X") & ""

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + lblGammaArray(I).Width + 30
            End If

            lblGammaArray(I).Top = YPosition
            lblGammaArray(I).Left = XPosition
            YPosition = YPosition + lblGammaArray(I).Height

            PanelGamma.Controls.Add(lblGammaArray(I))
            Application.DoEvents()
        Next

        'Create red textboxes
        XPosition = 90
        YPosition = 8  'Reset the vertical position

        ReDim RedGammaArray(GammaTotalRegisters)
        For I = 0 To GammaTotalRegisters
            RedGammaArray(I) = New TextBox()
            RedGammaArray(I).Width = 35
            RedGammaArray(I).Height = 24
            RedGammaArray(I).Text = "00"

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + RedGammaArray(I).Width + 95
            End If

            RedGammaArray(I).Top = YPosition
            RedGammaArray(I).Left = XPosition
            YPosition = YPosition + RedGammaArray(I).Height

            PanelGamma.Controls.Add(RedGammaArray(I))
            Application.DoEvents()
        Next

        'Create green textboxes
        XPosition = 130
        YPosition = 8  'Reset the vertical position

        ReDim txtBoxGammaArray(GammaTotalRegisters)
        For I = 0 To GammaTotalRegisters
            txtBoxGammaArray(I) = New TextBox()
            txtBoxGammaArray(I).Width = 35
            txtBoxGammaArray(I).Height = 24
            txtBoxGammaArray(I).Text = "00"

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + txtBoxGammaArray(I).Width + 95
            End If

            txtBoxGammaArray(I).Top = YPosition
            txtBoxGammaArray(I).Left = XPosition
            YPosition = YPosition + txtBoxGammaArray(I).Height

            PanelGamma.Controls.Add(txtBoxGammaArray(I))
            Application.DoEvents()
        Next

        'Create blue textboxes
        XPosition = 170
        YPosition = 8  'Reset the vertical position

        ReDim BlueGammaArray(GammaTotalRegisters)
        For I = 0 To GammaTotalRegisters
            BlueGammaArray(I) = New TextBox()
            BlueGammaArray(I).Width = 35
            BlueGammaArray(I).Height = 24
            BlueGammaArray(I).Text = "00"

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + BlueGammaArray(I).Width + 95
            End If

            BlueGammaArray(I).Top = YPosition
            BlueGammaArray(I).Left = XPosition
            YPosition = YPosition + BlueGammaArray(I).Height

            PanelGamma.Controls.Add(BlueGammaArray(I))
            Application.DoEvents()
        Next

    End Sub
    '##################################################################################################
    'Function: SetupVGNRegistersControls
    'Purpose: Create the dynamically allocated controls, VIDEO GAIN Tab
    '##################################################################################################
    Private Sub SetupVGNRegistersControls()
        ' Builds 8 rows (0 to 7) of a label showing the hex index plus one 35-wide textbox at X =
        ' 90. No row reaches the 420 wrap limit.
        Dim I As Integer
        Dim VGNTotalRegisters As Integer
        Dim XPosition As Integer
        Dim YPosition As Integer

        VGNTotalRegisters = 7

        XPosition = 0
        YPosition = 8  'Reset the vertical position

        ReDim lblVGNArray(VGNTotalRegisters)
        For I = 0 To VGNTotalRegisters
            lblVGNArray(I) = New Label()

            lblVGNArray(I).BorderStyle = BorderStyle.Fixed3D
            lblVGNArray(I).Width = 90
            lblVGNArray(I).Height = 20
            lblVGNArray(I).Text = "" & I.ToString("X") & ""

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + lblVGNArray(I).Width + 30
            End If

            lblVGNArray(I).Top = YPosition
            lblVGNArray(I).Left = XPosition
            YPosition = YPosition + lblVGNArray(I).Height

            PanelVGN.Controls.Add(lblVGNArray(I))
            Application.DoEvents()
        Next

        'Create textboxes
        XPosition = 90
        YPosition = 8  'Reset the vertical position

        ReDim txtBoxVGNArray(VGNTotalRegisters)
        For I = 0 To VGNTotalRegisters
            txtBoxVGNArray(I) = New TextBox()
            txtBoxVGNArray(I).Width = 35
            txtBoxVGNArray(I).Height = 24
            txtBoxVGNArray(I).Text = "00"

            If YPosition > 420 Then
                YPosition = 8
                XPosition = XPosition + txtBoxVGNArray(I).Width + 95
            End If

            txtBoxVGNArray(I).Top = YPosition
            txtBoxVGNArray(I).Left = XPosition
            YPosition = YPosition + txtBoxVGNArray(I).Height

            PanelVGN.Controls.Add(txtBoxVGNArray(I))
            Application.DoEvents()

        Next

    End Sub

#End Region

    '###############################################################################
    '
    ' Serial Port Class Functions
    '

    '###############################################################################

    Private Sub SerialPort1_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived


        ' This handler runs on the serial port's event thread, not the UI thread. While fewer than
        ' ExpectedByteCount bytes are buffered it returns without reading; those bytes stay queued
        ' and are counted again on the next DataReceived event.
        Dim byteslength As Integer

        byteslength = SerialPort1.BytesToRead
        If (byteslength >= ExpectedByteCount) Then

            ' A VB array bound of byteslength - 1 gives exactly byteslength elements, so Read
            ' takes every byte that was available at the check.
            Dim Buffer(byteslength - 1) As Byte
            SerialPort1.Read(Buffer, 0, byteslength)

            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder(Buffer.Length * 4)

            For Each b As Byte In Buffer
                ' Each byte becomes two hex digits plus a trailing space, and the result is
                ' upper-cased afterwards. For example, bytes 0x0A and 0xFF become "0A FF ". The
                ' StringBuilder reserves 4 characters per byte, although each byte only uses 3.
                sb.Append(Convert.ToString(b, 16).PadLeft(2, "0"c).PadRight(3, " "c))
                System.Windows.Forms.Application.DoEvents()
            Next
            ReceivedText(sb.ToString.ToUpper)

            ' RxString is assigned only after ReceivedText returns, and Invoke waits for the UI
            ' update to finish. So code watching RxString sees the new value after rtbReceived
            ' already shows it.
            RxString = sb.ToString.ToUpper

        Else
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Writes to rtbReceived without any thread check, so it must only be called from the UI
    ''' thread.
    ''' </summary>
    Private Sub ReceivedByte(ByVal [text] As String)
        rtbReceived.Text = [text].ToString

    End Sub
    ''' <summary>
    ''' When called from the port's event thread, this method re-invokes itself through the
    ''' SetTextCallback delegate on the form's thread. Me.Invoke blocks until that call sets the
    ''' text.
    ''' </summary>
    Private Sub ReceivedText(ByVal [text] As String)
        ' InvokeRequired required() compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.

        If Me.rtbReceived.InvokeRequired Then
            Dim x As New SetTextCallback(AddressOf ReceivedText)
            Me.Invoke(x, New Object() {([text])})
        Else

            Me.rtbReceived.Text = ([text])


        End If

    End Sub
    ''' <summary>
    ''' A port name can only be changed while the port is closed; on an open port the combo choice
    ''' is rejected with a message.
    ''' </summary>
    Private Sub cmbPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If SerialPort1.IsOpen = False Then
            SerialPort1.PortName = cmbPort.Text
        Else
            MsgBox("Valid only if port is Closed", MsgBoxStyle.Critical)

        End If

    End Sub


    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub

    ''' <summary>
    ''' Reads addresses 0 to 186 one by one. Addresses 0–4 form the serial text, 5–10 are appended
    ''' to the lot after "L1", and 11–14 form the wafer text. Address 15 is logged only, 16–134 fill
    ''' register boxes 0–118, and 135–149, 151–165 and 167–182 are logged as hex. Addresses 183–186
    ''' go through ReadOLEDEEPROM, while 150 and 166 are never read.
    ''' </summary>
    Public Sub btnReadEEPROM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadEEPROM.Click

        If Not IsProductSelected() Then Exit Sub

        Dim tempbyte As Byte = 0
        Dim loopCounter As Integer

        If SerialPort1.IsOpen = False Then

            ' The port is opened with whatever name and settings it last had, without calling
            ' SerialPortInit.
            SerialPort1.Open()

        End If

        ' The buttons stay disabled throughout the read because the DoEvents calls below let the
        ' UI handle clicks while the loop runs.
        DisableBtns()

        txtBoxArray(0).Text = "00"

        ' The lot field starts with the fixed prefix "L1", and the six characters from addresses 5
        ' to 10 are appended to it.
        txtNumLot.Text = "L1"
        txtNumWafer.Text = ""
        txtNumSerial.Text = ""

        For loopCounter = 0 To 186
            If loopCounter = 0 Then
                tempbyte = ReadOLEDSerial(loopCounter)
            End If

            If loopCounter < 5 Then
                tempbyte = ReadOLEDSerial(loopCounter)
                txtNumSerial.Text = txtNumSerial.Text & (Chr(tempbyte))
                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Chr(tempbyte) & vbCrLf
            End If

            If loopCounter > 4 And loopCounter < 11 Then
                tempbyte = ReadOLEDSerial(loopCounter)
                txtNumLot.Text = txtNumLot.Text & (Chr(tempbyte))
                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Chr(tempbyte) & vbCrLf
            End If
            If loopCounter > 10 And loopCounter < 15 Then
                tempbyte = ReadOLEDSerial(loopCounter)
                txtNumWafer.Text = txtNumWafer.Text & (Chr(tempbyte))
                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Chr(tempbyte) & vbCrLf
            End If

            If loopCounter = 15 Then
                tempbyte = ReadOLEDSerial(loopCounter)
                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Chr(tempbyte) & vbCrLf
            End If

            If loopCounter > 15 And loopCounter < 15 + 120 Then
                tempbyte = ReadOLEDSerial(loopCounter)
                ' Pads values below 0x10 to two hex digits: 0x0A becomes "0A" and 0xB3 stays "B3".
                ' This matches the "00" format the boxes were created with.
                If tempbyte < &H10 Then
                    txtBoxArray(loopCounter - 16).Text = "0" & Hex(tempbyte)
                Else
                    txtBoxArray(loopCounter - 16).Text = Hex(tempbyte)
                End If

                ' txtBoxChangeBackColor is called for every box after its text changes, so each
                ' box's colour is refreshed as soon as its value is loaded.
                txtBoxChangeBackColor(loopCounter - 16)
                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Hex(tempbyte) & vbCrLf
            End If
            If loopCounter > 134 And loopCounter < 150 Then
                tempbyte = ReadOLEDSerial(loopCounter)

                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Hex(tempbyte) & vbCrLf
            End If
            If loopCounter > 150 And loopCounter < 166 Then
                tempbyte = ReadOLEDSerial(loopCounter)
                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Hex(tempbyte) & vbCrLf
            End If

            If loopCounter > 166 And loopCounter < 183 Then
                tempbyte = ReadOLEDSerial(loopCounter)

                Msgs.Text = Msgs.Text & "Reg: " & loopCounter & ", Value:  " & Hex(tempbyte) & vbCrLf
            End If

            If loopCounter = 183 Then
                Msgs.Text = Msgs.Text & loopCounter & ": " & ReadOLEDEEPROM(loopCounter) & vbCrLf
            ElseIf loopCounter = 184 Then
                Msgs.Text = Msgs.Text & loopCounter & ": " & ReadOLEDEEPROM(loopCounter) & vbCrLf
            ElseIf loopCounter > 184 Then
                Msgs.Text = Msgs.Text & loopCounter & ": " & ReadOLEDEEPROM(loopCounter) & vbCrLf
            End If

            ' This check fires only once addresses 16 to 18 have filled boxes 0 to 2. Three FF
            ' bytes there stop the read and re-enable the buttons before ScanDirection and
            ' FlagFailCodeEntered are set.
            If loopCounter > 17 And txtBoxArray(0).Text = "FF" And txtBoxArray(1).Text = "FF" And txtBoxArray(2).Text = "FF" Then
                MessageBox.Show("Serial communication or device Issue, Confirm a good device is plugged in, then Check cables")
                ' On this early exit the port is left open and ScanDirection and
                ' FlagFailCodeEntered keep their previous values.
                EnableBtns()
                Exit Sub
            End If


            ' The 1 ms pause and DoEvents between reads keep the form repainting during the 187
            ' sequential reads.
            Thread.Sleep(1)
            Application.DoEvents()
        Next loopCounter


        ' These two values are set only when all 187 addresses have been read without hitting the
        ' FF check.
        ScanDirection = ProbeScanDirection.OddRowFirst
        FlagFailCodeEntered = False

        EnableBtns()

        ' The port is closed only on this normal-completion path, so the next read must reopen it,
        ' as the check at the top of this method does.
        If SerialPort1.IsOpen = True Then
            SerialPort1.Close()
        End If

    End Sub

End Class
