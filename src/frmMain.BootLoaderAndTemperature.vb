' Implements the main form's handlers for display register access, defaults files, serial port
' setup, bootloader programming from Intel hex files, and temperature sensor calibration.
' Program_Click drives the bootloader path: LoadHexFile fills mem, ConnectToBootLoader performs
' the "E"/"A" handshake, and writeProgram sends each non-blank page, with setAddress writing the
' header for each page. The nine-byte command handlers share SerialTransmissionFlag as a busy
' guard, clear RxString before sending, and then poll it for the "0A 0D" terminator. Each polling
' loop resets _100msCounter to zero and gives up once it passes a fixed limit, while
' Application.DoEvents keeps the form responsive. btnReadBRT_Click instead uses
' AccessingSerialPort as its re-entry guard.
Imports System.IO
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Bytes per bootloader page: writeProgram steps through memory by this amount, and setAddress
    ''' sends it as the fourth header byte (64 = &amp;H40).
    ''' </summary>
    Private Const PAGE_SIZE = 64

    ''' <summary>
    ''' Reads registers 14 and 15 into their text boxes, converts the hex text, and updates the two
    ''' scroll bars and value boxes. It returns at once while AccessingSerialPort is set, so a
    ''' second click cannot start overlapping reads.
    ''' </summary>
    Private Sub btnReadBRT_Click(sender As Object, e As EventArgs) Handles btnReadBRT.Click
        If AccessingSerialPort = True Then Exit Sub

        If IsProductSelected() = False Then Exit Sub

        DisableBtns()
        Dim tmpValue, tmpValue2 As Integer
        AccessingSerialPort = True

        txtBoxArray(14).Text = ReadRegister(14)
        txtBoxArray(15).Text = ReadRegister(15)

        tmpValue = Hex2Dec(txtBoxArray(14).Text)
        tmpValue2 = Hex2Dec(txtBoxArray(15).Text)

        ' The upper bound is exclusive, so a reading of 255 (or anything out of range) refreshes
        ' only the text boxes and leaves the scroll bars and value boxes unchanged.
        If tmpValue < 255 And tmpValue >= 0 And tmpValue2 < 255 And tmpValue2 >= 0 Then

            scrlBRT1.Value = tmpValue
            ' For REV2 and 3D the second control runs inverted: a register value of 200 sets
            ' scrlBRT2 to 55, while txtBRT2 still shows 200.
            If DUT = "REV2" Or DUT = "3D" Then
                scrlBRT2.Value = 255 - tmpValue2
            Else
                scrlBRT2.Value = tmpValue2
            End If

            txtBRT1.Text = tmpValue
            txtBRT2.Text = tmpValue2

        End If
        AccessingSerialPort = False

        EnableBtns()

    End Sub

    ''' <summary>
    ''' Toggles ScanDirection between 0 and 1 and writes register 2 with 3 when switching to 1, or 0
    ''' when switching back. For a DUT not listed, only the flag toggles and nothing is written.
    ''' </summary>
    Private Sub btnFlip_Click(sender As Object, e As EventArgs)

        If IsProductSelected() = False Then Exit Sub
        DisableBtns()
        Dim cnt As Integer
        Dim tmpstring(DUTRegistersCount) As String
        cnt = 0
        If ScanDirection = 0 Then
            ScanDirection = 1
            Select Case DUT
                Case "WUXGA"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("03"))
                Case "XGA"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("03"))
                Case "SXGA096"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("03"))
                Case "DSVGA"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("03"))
            End Select
        Else
            ScanDirection = 0
            Select Case DUT
                Case "WUXGA"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("00"))
                Case "XGA"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("00"))
                Case "SXGA096"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("00"))
                Case "DSVGA"
                    tmpstring(cnt) = WriteRegister(2, Hex2Dec("00"))
            End Select
        End If

        ' A short pause plus DoEvents lets pending UI messages run before the buttons are enabled
        ' again.
        Threading.Thread.Sleep(1)
        Application.DoEvents()
        EnableBtns()

    End Sub

    ''' <summary>
    ''' Exposes the currently selected product string to callers outside the form.
    ''' </summary>
    Public Function GetDUT() As String
        GetDUT = DUT
    End Function

    ''' <summary>
    ''' Stores the single-letter serial mode code; "I" here, "S" in the SPI handler below.
    ''' </summary>
    Private Sub radioSerialModeI2C_CheckedChanged(sender As Object, e As EventArgs)
        DeviceSerialMode = "I"
    End Sub

    Private Sub radioSerialModeSPI_CheckedChanged(sender As Object, e As EventArgs)
        DeviceSerialMode = "S"
    End Sub

    ''' <summary>
    ''' Builds the startup folder path and creates the directory only when it does not already
    ''' exist.
    ''' </summary>
    Private Sub CreateDefaultsFolder()
        Dim strPath As String = ""
        Dim DirInfo As DirectoryInfo

        strPath = Application.StartupPath & "\"
        DirInfo = New DirectoryInfo(strPath)
        If DirInfo.Exists = True Then Exit Sub
        DirInfo.Create()

    End Sub

    ''' <summary>
    ''' Loads defaults from "&lt;StartupPath&gt;\&lt;DUT&gt;.txt", the same name
    ''' btnWriteDefaultsFile_Click writes. If the file is missing, it shows a message and falls back
    ''' to btnDefaults_Click.
    ''' </summary>
    Private Sub btnOpenDefaultsFile_Click(sender As Object, e As EventArgs) Handles btnOpenFile.Click
        Dim DefaultsFileName As String = ""
        DefaultsFileName = Application.StartupPath & "\" & DUT & ".txt"
        If File.Exists(DefaultsFileName) = False Then
            MessageBox.Show("Defaults file does not exist. Save to file for a custom set of default values.")
            btnDefaults_Click(Nothing, Nothing)
        Else
            Dim fileLineStr As String = ""
            Dim lines As String()
            Dim Index As Integer

            OpenDefaultsFile(DefaultsFileName, fileLineStr)
            ' The file is written with CR LF, so splitting on CR leaves a leading LF on every line
            ' after the first; Trim removes it.
            lines = fileLineStr.Split(Chr(13))
            ' The bound is inclusive, so the file must hold at least RegistersCount + 1 lines;
            ' fewer lines raise an index error.
            For Index = 0 To RegistersCount
                txtBoxArray(Index).Text = lines(Index).Trim
                Threading.Thread.Sleep(1)
                Application.DoEvents()
            Next
        End If
    End Sub

    ''' <summary>
    ''' After a Yes confirmation, writes text boxes 0 through RegistersCount, one per line with CR
    ''' LF, to the per-DUT file that btnOpenDefaultsFile_Click reads.
    ''' </summary>
    Private Sub btnWriteDefaultsFile_Click(sender As Object, e As EventArgs) Handles btnWriteFile.Click
        Dim defaultClick As DialogResult = MessageBox.Show("Are you sure about changing default registers?", "Important Question", MessageBoxButtons.YesNo)
        If defaultClick = DialogResult.No Then
            Exit Sub
        Else
            Dim DefaultsFileName As String = ""
            Dim Index As Integer
            Dim TextStr As String

            DefaultsFileName = Application.StartupPath & "\" & DUT & ".txt"

            TextStr = ""
            For Index = 0 To RegistersCount
                TextStr = TextStr & txtBoxArray(Index).Text & Chr(13) & Chr(10)
                Threading.Thread.Sleep(1)
                Application.DoEvents()
            Next
            SaveDefaultsFile(DefaultsFileName, TextStr)

        End If
    End Sub

    ''' <summary>
    ''' Chooses 38400 baud for SXGA and 9600 for every other product. It then closes the port if it
    ''' was left open, since the handlers below open it on demand.
    ''' </summary>
    Private Sub cmbPort_SelectedIndexChanged_1(sender As Object, e As EventArgs) Handles cmbPort.SelectedIndexChanged
        If DUT = "SXGA" Then
            SerialPortInit(cmbPort.Text, "38400")
        Else
            SerialPortInit(cmbPort.Text, "9600")
        End If
        If SerialPort1.IsOpen = True Then SerialPort1.Close()
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Sends the address as three bytes, high to low, followed by PAGE_SIZE. B3 is always 0, so only
    ''' addresses below &amp;H10000 are represented. Example: &amp;H1C0 gives B2 = 1 and B1 =
    ''' &amp;HC0, so the bytes 00 01 C0 40 are sent. TmpS is only used for the message.
    ''' </summary>
    Private Sub setAddress(ByVal I As Long)
        Dim TmpS As String

        Dim B3 = 0
        Dim B2 As Byte
        Dim B1 As Byte
        Dim mTx(1) As Byte
        TmpS = Hex(I)
        ' Pad with leading "0"s up to a length of 6
        While Len(TmpS) < 6 : TmpS = "0" & TmpS : End While
        With SerialPort1
            If I > 255 Then
                B2 = Fix(I / 256)
                ' Split Low Word high and low byte
                I = I - (B2 * 256)
            Else
                B2 = 0
            End If
            If I > 0 Then
                B1 = I
            Else
                B1 = 0
            End If

            ' The bytes go out one at a time from mTx(0) in the order B3, B2, B1, page size,
            ' forming the four-byte header that writeProgram follows with the page's data bytes.
            mTx(0) = B3
            SerialPort1.Write(mTx, 0, 1)
            mTx(0) = B2
            SerialPort1.Write(mTx, 0, 1)
            mTx(0) = B1
            SerialPort1.Write(mTx, 0, 1)
            mTx(0) = PAGE_SIZE
            SerialPort1.Write(mTx, 0, 1)

            Msgs.Text = "Address: " & TmpS
        End With
    End Sub

    ''' <summary>
    ''' Walks mem in PAGE_SIZE pages and sends only pages holding at least one byte other than
    ''' &amp;HFF, the fill value LoadHexFile uses. For each such page, it sends the address header
    ''' and 64 data bytes, then waits for a reply. A timeout leaves the sub early without sending
    ''' later pages.
    ''' </summary>
    Private Sub writeProgram()

        Dim atLeastOneByteToProgram As Boolean

        Dim L As Long          'iterates from start to end by PageSize
        Dim M As Integer             'iterates from 0 to pageSize
        Dim crc As Integer

        Dim ACKread As String
        Dim mTx(1) As Byte

        ' Only this range is sent; mem contents below &H100 are never programmed.
        MEM_START = &H100
        MEM_END = &H7FFF

        ACKread = Nothing

        crc = 0

        ' The loop limit is &H7FBF, so starting at &H100 in &H40 steps the last page begins at
        ' &H7F80 and the bytes &H7FC0 to &H7FFF are not sent.
        For L = MEM_START To MEM_END - PAGE_SIZE Step PAGE_SIZE

            If crc = 0 Then crc = 16

            ' First check if we need to program this page
            atLeastOneByteToProgram = False
            ' Exits at the first non-blank byte, so a page with any loaded data is programmed in
            ' full, including its &HFF bytes.
            For M = 0 To PAGE_SIZE - 1
                If mem(L + M) <> &HFF Then
                    atLeastOneByteToProgram = True
                    Exit For
                End If
            Next

            If atLeastOneByteToProgram Then

                With SerialPort1
                    ' Drops stale input so that the reply read below belongs to this page, then
                    ' pauses 160 ms before the header.
                    SerialPort1.DiscardInBuffer()
                    Thread.Sleep(10 * 16)

                    ACKread = Nothing
                    setAddress(L)

                    For M = 0 To PAGE_SIZE - 1
                        mTx(0) = mem(L + M)
                        SerialPort1.Write(mTx, 0, 1)
                    Next

                    ' Read prompt 
                    Application.DoEvents()
                    Thread.Sleep(3 * 10)
                    ' Starts the reply timeout from zero for this page.
                    _100msCounter = 0
                    ' ACKread starts as Nothing, and VB string comparison treats Nothing as equal
                    ' to "". So the loop runs until ReadExisting returns any text at all. A
                    ' leading "K" means the page was accepted; a leading "N" adds "Write Failed".
                    ' Any other reply also ends the wait. No reply within 20 ticks also adds
                    ' "Write Failed" and stops the programming.
                    While ACKread = ""
                        Application.DoEvents()
                        If _100msCounter > 20 Then
                            Msgs.Text = Msgs.Text & "Write Failed" & vbCrLf
                            Exit Sub
                        End If
                        ACKread = SerialPort1.ReadExisting()
                        If InStr(ACKread, "K") = 1 Then
                            ' Just get another back
                        ElseIf InStr(ACKread, "N") = 1 Then
                            ' Error in loading address
                            Msgs.Text = Msgs.Text & "Write Failed" & vbCrLf

                        End If

                        Application.DoEvents()
                    End While

                    ' Pauses again after the reply, then clears any unsent output before the next
                    ' page.
                    Thread.Sleep(10 * 16)

                    SerialPort1.DiscardOutBuffer()
                End With
            End If

            crc = crc - 1
        Next
    End Sub

    ''' <summary>
    ''' Requires a selected port and a ".hex" file that LoadHexFile parses successfully. It then
    ''' opens the port, performs the bootloader handshake and programs. " Finished." is appended
    ''' even when writeProgram stopped on a timeout.
    ''' </summary>
    Private Sub Program_Click(sender As Object, e As EventArgs) Handles Program.Click

        Dim connected As Boolean = False
        If cmbPort.Text = "" Then
            MsgBox("Select a Comm Port First.")
            Exit Sub
        End If

        With OpenFileDialog1
            OpenFileDialog1.Title = "Hex file to load"
            OpenFileDialog1.DefaultExt = ".hex"
            OpenFileDialog1.Filter = "Hex (*.hex)|*.hex|All Files (*.*)|*.*"
            If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub

            ' user has not selected a file/double clicked cancel
            If Len(OpenFileDialog1.FileName) = 0 Then Exit Sub
            ' I honestly think that can't check the file type if they can browse in All Files. 
            If LCase(Microsoft.VisualBasic.Right(OpenFileDialog1.FileName, 4)) <> ".hex" Then
                MsgBox("Invalid file")
                Exit Sub
            End If

            ProgramFileTextBox.Text = OpenFileDialog1.FileName
            ' A parse failure ends the click before the port is touched; LoadHexFile has already
            ' shown its own message.
            If LoadHexFile(OpenFileDialog1.FileName) = False Then Exit Sub
        End With

        ' The port must be open before the bootloader handshake. ConnectToBootLoader also opens it
        ' if needed.
        If SerialPort1.IsOpen = False Then SerialPort1.Open()

        connected = ConnectToBootLoader()
        Application.DoEvents()

        If connected = False Then
            MsgBox("You must be connected to the bootloader first")
            Exit Sub
        End If

        writeProgram()
        Application.DoEvents()
        Msgs.Text = Msgs.Text & " Finished." & vbCrLf

    End Sub

    ''' <summary>
    ''' Makes up to 20 attempts, each sending "E" and then polling up to 20 more times for a reply
    ''' containing "A" anywhere. One attempt takes about 60 ms plus up to 20 × 60 ms, so a silent
    ''' device is abandoned after roughly 25 seconds. On failure, the port is closed.
    ''' </summary>
    Private Function ConnectToBootLoader() As Boolean
        Dim i As Integer
        Dim mRx(1) As Byte
        Dim mTx(1) As Byte
        Dim Connection_Attempt As Integer
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim RESPONSE_LINE As String = ""
        Dim connected As Boolean = False
        Dim returnVal As Boolean = False
        Dim attWaitTime As Single

        With SerialPort1
            Connection_Attempt = 1
            Do
                Application.DoEvents()
                SerialPort1.Write("E")
                Thread.Sleep(10 * 3)
                Application.DoEvents()
                attWaitTime = 0
                Thread.Sleep(10 * 3)
                ' Every read replaces RESPONSE_LINE, so only the latest chunk is searched; text
                ' received in earlier reads is discarded.
                RESPONSE_LINE = SerialPort1.ReadExisting()
                Msgs.Text = Msgs.Text & RESPONSE_LINE & ", "
                Application.DoEvents()

                While InStr(RESPONSE_LINE, "A") = 0 And attWaitTime < 20
                    Thread.Sleep(3 * 10)
                    Application.DoEvents()
                    RESPONSE_LINE = SerialPort1.ReadExisting()
                    attWaitTime += 1
                    Application.DoEvents()
                    Thread.Sleep(3 * 10)
                End While

                ' The attempt number is logged after each reply, so the message box shows the
                ' replies and attempt counts side by side.
                Msgs.Text = Msgs.Text & Connection_Attempt & vbTab
                i = InStr(RESPONSE_LINE, "A")

                If (i > 0) Then
                    connected = True
                    returnVal = True
                    Exit Do
                Else
                    Connection_Attempt = Connection_Attempt + 1
                End If
            Loop Until Connection_Attempt > 20
        End With

        ' returnVal already matches connected from the loop; this block sets it again and writes
        ' the final status text.
        If connected = False Then
            SerialPort1.Close()
            Msgs.Text = Msgs.Text & "Not Connected"
            returnVal = False
        Else
            Msgs.Text = Msgs.Text & "Connected" & vbCrLf
            returnVal = True
        End If

        ConnectToBootLoader = returnVal

    End Function

    ''' <summary>
    ''' Parses Intel hex lines of the form ":LLAAAATT" followed by data. Type 0 is data, type 1 ends
    ''' the load, type 2 is ignored and type 4 sets memPtr. If the file ends without a type 1
    ''' record, execution still falls through to GoodEOF and closes the file. It returns False
    ''' after an error.
    ''' </summary>
    Public Function LoadHexFile(ByVal name As String) As Boolean  'load Intel hex file into 32K memory area

        Dim memPtr As Long
        Dim ln As String
        Dim addr As Long
        Dim rectyp As Byte
        Dim reclen As Integer
        Dim fnum As Long
        Dim forIdx As Long

        ' memPtr holds the upper address from type 4 records and starts at zero, so plain 16-bit
        ' addresses map directly into mem.
        memPtr = 0

        ' clear memory array to 0xFF in preparation for loading hex file
        For forIdx = 0 To 32766
            mem(forIdx) = &HFF
        Next

        ' Load Intel hex file into 32K memory area
        On Error GoTo LoadHexFileErr
        ' FreeFile supplies an unused file number for the legacy FileOpen, LineInput and EOF
        ' calls.
        fnum = FreeFile()
        FileOpen(fnum, name, OpenMode.Input)
        On Error GoTo LoadHexFileErr
        ' From here on, errors go to errEnd, which closes the file. A failure in FileOpen above
        ' still goes to LoadHexFileErr, where there is no file to close.
        On Error GoTo errEnd

        While EOF(fnum) = False
            ln = LineInput(fnum)

            ' The first character must be ":", so a blank or malformed line ends the load with an
            ' error.
            If LSet(ln, 1) <> ":" Then GoTo errEnd

            ln = Mid$(ln, 2)
            ' Example: ":10010000…" gives reclen &H10 = 16, addr &H0100 and rectyp 0, leaving ln
            ' at the first data pair.
            reclen = Hex2Dec(LSet(ln, 2))
            ln = Mid$(ln, 3)

            addr = Val("&h" & LSet(ln, 4))
            ln = Mid(ln, 5)

            rectyp = Hex2Dec(LSet(ln, 2))
            ln = Mid(ln, 3)
            Select Case rectyp
                Case 0
                    ' The bound is checked only at the record's start address; a record starting
                    ' at 131063 or above is skipped entirely.
                    If (memPtr + addr) < 131063 Then
                        For forIdx = 1 To reclen
                            ' Each record consumes exactly reclen hex pairs, so the trailing
                            ' checksum pair stays in ln and is never read.
                            mem(memPtr + addr) = Val("&H" & LSet(ln, 2))
                            ln = Mid(ln, 3)
                            addr = addr + 1
                        Next forIdx
                    End If
                Case 1
                    GoTo GoodEOF
                Case 2

                Case 4    'Record Type 4 - the "High order Address" For the subsequent addresses (large than 64K boundary)
                    If reclen <> 2 Then GoTo errEnd
                    ' The two data bytes are the upper 16 bits of the address. Example: data "0001"
                    ' gives memPtr &H10000, which is added to each following record address.
                    memPtr = Val("&H" & Mid(ln, 1, 4)) * 65536
            End Select
        End While

' Reached on a type 1 record or when EOF ends the loop; this is the only path that returns True.
GoodEOF:
        FileClose(fnum)
        Return True

' Reached only when opening fails, so there is nothing to close; the function returns the default
' False.
LoadHexFileErr:
        MsgBox("Error opening '" & name & "' for input")
        Exit Function
' Any parse or conversion error lands here; the file is closed and the function falls off its end,
' returning False.
errEnd:
        FileClose(fnum)
        MsgBox("Error loading hex file")
    End Function

    ''' <summary>
    ''' Saves register 2's text, loads fixed values into boxes 2, 103–105 and 18, and writes all
    ''' registers, then waits and reads them back. From register 18 and the entered temperature it
    ''' computes an offset, writes it to register 104, writes everything again, shows the resulting
    ''' temperature, and finally restores register 2.
    ''' </summary>
    Private Sub CalibrateBtn_Click(sender As Object, e As EventArgs) Handles CalibrateBtn.Click
        DisableBtns()
        Dim CalReg As String
        Dim OffsetVal As String
        Dim retVal As Double
        Dim i As Integer
        Dim TempReadVal As Integer
        CalReg = txtBoxArray(2).Text
        txtSoftMesg.Text = "Calibrating Temperature Sensor. Please Wait." & vbCrLf
        txtSoftMesg.Text = txtSoftMesg.Text & "Turning OFF Display." & vbCrLf
        txtBoxArray(2).Text = "F0"

        txtBoxArray(103).Text = "1B"
        txtBoxArray(104).Text = "00"
        txtBoxArray(105).Text = "10"
        txtBoxArray(18).Text = "92"

        ' Every register is written from its text box, so any box holding text that Hex2Dec cannot
        ' read affects this write.
        For i = 0 To (DUTRegistersCount - 1)
            WriteRegister(i, Hex2Dec(txtBoxArray(i).Text))
        Next
        Application.DoEvents()
        Thread.Sleep(4000)

        For i = 0 To (DUTRegistersCount - 1)
            txtBoxArray(i).Text = ""
            txtBoxArray(i).Text = ReadRegister(i)
        Next

        Thread.Sleep(3000)
        Application.DoEvents()
        txtSoftMesg.Text = txtSoftMesg.Text & "Reading Temperature Register." & vbCrLf
        ReadRegister(18)
        TempReadVal = Hex2Dec(txtBoxArray(18).Text)
        ' Example: a calibration temperature of 25 with register 18 at "A0" (160) gives 25 × 1.82
        ' + 109 − 160 = −5.5. CInt throws on non-numeric temperature text.
        retVal = CInt(txtCalibrationTemperature.Text) * 1.82 + 109 - Hex2Dec(txtBoxArray(18).Text)

        For i = 0 To (DUTRegistersCount - 1)
            txtBoxArray(i).Text = ""
            txtBoxArray(i).Text = ReadRegister(i)
        Next

        txtSoftMesg.Text = "Calculating Temperature Offset Value." & vbCrLf
        ' The register holds the offset as a signed byte, so a negative offset is written in two's
        ' complement: -9 gives "F7". Only a single hex digit is padded.
        OffsetVal = Hex(CInt(retVal) And 255)
        If Len(OffsetVal) = 1 Then
            OffsetVal = "0" & OffsetVal
        End If

        txtBoxArray(104).Text = OffsetVal
        txtBoxArray(105).Text = "10"


        For i = 0 To (DUTRegistersCount - 1)
            WriteRegister(i, Hex2Dec(txtBoxArray(i).Text))
        Next
        Application.DoEvents()

        txtSoftMesg.Text = txtSoftMesg.Text & "Updating Temperature Registers." & vbCrLf
        Thread.Sleep(3000)

        For i = 0 To (DUTRegistersCount - 1)
            txtBoxArray(i).Text = ""
            txtBoxArray(i).Text = ReadRegister(i)
        Next
        ' Converts register 18 to degrees: "A0" (160) gives 160 × 140 / 255 − 60 ≈ 27.84, shown as
        ' "27.84".
        txtCurrentTemp.Text = Format(Hex2Dec(txtBoxArray(18).Text) * 140 / 255 - 60, "##.##")

        ' Writes the value saved from text box 2 before calibration directly to register 2,
        ' undoing the "F0" written at the start.
        WriteRegister(2, Hex2Dec(CalReg))

        txtSoftMesg.Text = "Temperature Sensor Calibration Complete." & vbCrLf
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Refreshes every register box and then recomputes the displayed temperature from box 18 with
    ''' the same formula as the calibration.
    ''' </summary>
    Private Sub cmdReadBtn_Click(sender As Object, e As EventArgs) Handles cmdReadBtn.Click
        txtCurrentTemp.Text = ""
        For i = 0 To (DUTRegistersCount - 1)
            txtBoxArray(i).Text = ReadRegister(i)
        Next

        txtCurrentTemp.Text = Format(Hex2Dec(txtBoxArray(18).Text) * 140 / 255 - 60, "##.##")
    End Sub

    ''' <summary>
    ''' Sends a nine-byte command frame ending in &amp;HA, &amp;HD and waits for RxString to contain
    ''' "0A 0D". It then combines two reply bytes into a 16-bit reading. On a timeout it clears the
    ''' busy flag and leaves A2Ddata unchanged.
    ''' </summary>
    Private Sub A2DReadbtn_Click(sender As Object, e As EventArgs) Handles A2DReadbtn.Click

        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If
        SerialPort1.DiscardOutBuffer()
        SerialPort1.DiscardInBuffer()

        Dim mTx(9) As Byte

        mTx(0) = &H43
        mTx(1) = &H41
        mTx(2) = &H4F
        mTx(3) = &H0
        mTx(4) = &H0
        mTx(5) = &H0
        mTx(6) = &H0
        mTx(7) = &HA
        mTx(8) = &HD
        RxString = ""
        SerialPort1.Write(mTx, 0, 9)

        Application.DoEvents()
        _100msCounter = 0

        ' This wait ends when the terminator arrives, or after 2 ticks without it.
        ' Application.DoEvents keeps the form responsive meanwhile.
        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                SerialTransmissionFlag = False
                Exit Sub
            End If
        End While

        Dim stringarray(1) As Char
        Dim stringarray2(1) As Char
        ' The "0A 0D" test implies RxString holds space-separated two-digit hex pairs, so indices
        ' 6 and 9 start the third and fourth pairs.
        stringarray = RxString.ToCharArray(6, 2)
        stringarray2 = RxString.ToCharArray(9, 2)

        Dim resultstr As String = New String(stringarray)
        Dim resultstr2 As String = New String(stringarray2)

        ' The third pair is the high byte: "01" and "2C" give 1 × 256 + 44 = 300.
        A2Ddata.Text = Hex2Dec(resultstr2) + (Hex2Dec(resultstr) * 256)
        SerialTransmissionFlag = False

    End Sub

    ''' <summary>
    ''' Loads the built-in "2Kx2K" table through SetDefaultLUT and then applies it with SetLUT; the
    ''' order matters because SetLUT sends whatever table is current.
    ''' </summary>
    Private Sub LoadDefaultGamma_Click(sender As Object, e As EventArgs) Handles LoadDefaultGamma.Click
        SetDefaultLUT("2Kx2K")
        SetLUT()
    End Sub

    Private Sub ReadFW_Click(sender As Object, e As EventArgs) Handles ReadFW.Click
        ReadFWVersion()
    End Sub

    ''' <summary>
    ''' For grey levels 0 to 12, writes the level to register &amp;H21, reads &amp;H22 as the low
    ''' byte and &amp;H23 as the high byte, and logs both with their combined value, e.g. H=1, L=16
    ''' gives 272.
    ''' </summary>
    Private Sub GTestBtn_Click(sender As Object, e As EventArgs)

        Dim tmpstring As String
        Dim greylevel As Integer
        Dim greyL As Byte
        Dim greyH As Byte
        For greylevel = 0 To 12
            tmpstring = WriteRegister(&H21, greylevel)

            greyL = Hex2Dec(ReadRegister(&H22))
            greyH = Hex2Dec(ReadRegister(&H23))

            txtSoftMesg.Text = txtSoftMesg.Text & "H= " & greyH & "L= " & greyL & ":::::: " & (greyH * 256 + greyL) & vbCrLf
        Next
    End Sub


    ''' <summary>
    ''' Sends a nine-byte frame whose byte 4 is the gamma text times 100 and waits for the
    ''' terminator; the handlers below follow the same pattern and differ only in the frame's second
    ''' byte.
    ''' </summary>
    Private Sub DVI_PDbtn_Click(sender As Object, e As EventArgs)

        ' The busy flag makes a click ignored while another framed command is still waiting for
        ' its reply.
        If SerialTransmissionFlag = True Then Exit Sub
        DisableBtns()

        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim i As Int32
        Dim mTx(9) As Byte
        Dim stringarray(1) As Char
        Dim resultstr As String

        ' Val("2.2") × 100 gives 220 for byte 4. CByte throws for negative results or results
        ' above 255, i.e. gamma text above 2.55.
        i = Val(txtSystemGamma.Text) * 100

        mTx(0) = &H43
        mTx(1) = &H31
        mTx(2) = &H30
        mTx(3) = &H0
        mTx(4) = CByte(i)
        mTx(5) = &H0
        mTx(6) = &H0
        mTx(7) = &HA
        mTx(8) = &HD
        RxString = ""
        SerialPort1.Write(mTx, 0, 9)

        Application.DoEvents()
        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            ' On timeout the flag is cleared and the buttons re-enabled before leaving, so the
            ' form is usable again.
            If _100msCounter > 2 Then
                SerialTransmissionFlag = False
                EnableBtns()
                Exit Sub
            End If
        End While

        stringarray = RxString.ToCharArray(6, 2)
        resultstr = New String(stringarray)

        EnableBtns()
        SerialTransmissionFlag = False

    End Sub


    ''' <summary>
    ''' Same frame and wait as DVI_PDbtn_Click with a different second byte; byte 4 again comes from
    ''' the gamma text.
    ''' </summary>
    Private Sub DisplayResetBtn_Click(sender As Object, e As EventArgs)

        If SerialTransmissionFlag = True Then Exit Sub
        DisableBtns()

        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim i As Int32
        Dim mTx(9) As Byte
        Dim stringarray(1) As Char
        Dim resultstr As String

        i = Val(txtSystemGamma.Text) * 100

        mTx(0) = &H43
        mTx(1) = &H32
        mTx(2) = &H30
        mTx(3) = &H0
        mTx(4) = CByte(i)
        mTx(5) = &H0
        mTx(6) = &H0
        mTx(7) = &HA
        mTx(8) = &HD
        RxString = ""
        SerialPort1.Write(mTx, 0, 9)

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

        stringarray = RxString.ToCharArray(6, 2)
        resultstr = New String(stringarray)
        EnableBtns()
        SerialTransmissionFlag = False

    End Sub


    ''' <summary>
    ''' Same frame and wait as DVI_PDbtn_Click with a different second byte, again carrying the
    ''' gamma value in byte 4.
    ''' </summary>
    Private Sub BurnInBtn_Click(sender As Object, e As EventArgs)

        If SerialTransmissionFlag = True Then Exit Sub
        DisableBtns()

        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim i As Int32
        Dim mTx(9) As Byte
        Dim stringarray(1) As Char
        Dim resultstr As String

        i = Val(txtSystemGamma.Text) * 100

        mTx(0) = &H43
        mTx(1) = &H33
        mTx(2) = &H30
        mTx(3) = &H0
        mTx(4) = CByte(i)
        mTx(5) = &H0
        mTx(6) = &H0
        mTx(7) = &HA
        mTx(8) = &HD
        RxString = ""
        SerialPort1.Write(mTx, 0, 9)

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

        stringarray = RxString.ToCharArray(6, 2)
        resultstr = New String(stringarray)
        EnableBtns()
        SerialTransmissionFlag = False

    End Sub


    ''' <summary>
    ''' Same frame and wait as DVI_PDbtn_Click with a different second byte, again carrying the
    ''' gamma value in byte 4.
    ''' </summary>
    Private Sub SerAddBtn_Click(sender As Object, e As EventArgs)

        If SerialTransmissionFlag = True Then Exit Sub
        DisableBtns()

        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim i As Int32
        Dim mTx(9) As Byte
        Dim stringarray(1) As Char
        Dim resultstr As String

        i = Val(txtSystemGamma.Text) * 100

        mTx(0) = &H43
        mTx(1) = &H34
        mTx(2) = &H30
        mTx(3) = &H0
        mTx(4) = CByte(i)
        mTx(5) = &H0
        mTx(6) = &H0
        mTx(7) = &HA
        mTx(8) = &HD
        RxString = ""
        SerialPort1.Write(mTx, 0, 9)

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

        stringarray = RxString.ToCharArray(6, 2)
        resultstr = New String(stringarray)
        EnableBtns()
        SerialTransmissionFlag = False

    End Sub

    ''' <summary>
    ''' Returns "" without sending when busy or when the address or data falls outside 0–255.
    ''' Otherwise it sends both values in bytes 3 and 4 and returns the third reply pair. On timeout
    ''' it returns whatever CheckSerialResponseTime gives.
    ''' </summary>
    Private Function WriteFPGARegisterSXGA(ByVal RegAddr As Integer, ByVal data As Integer) As String

        If SerialTransmissionFlag = True Then Return ("")
        If data > 255 Or data < 0 Then Return ("")
        If RegAddr > 255 Or RegAddr < 0 Then Return ("")

        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        Dim mTx(9) As Byte
        Dim stringarray(1) As Char
        Dim resultstr As String

        mTx(0) = &H43
        mTx(1) = &H48
        mTx(2) = &H4F
        mTx(3) = RegAddr
        mTx(4) = data
        mTx(5) = &H0
        mTx(6) = &H0
        mTx(7) = &HA
        mTx(8) = &HD
        RxString = ""
        SerialPort1.Write(mTx, 0, 9)

        Application.DoEvents()
        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                Return (CheckSerialResponseTime())
            End If
        End While

        stringarray = RxString.ToCharArray(6, 2)
        resultstr = New String(stringarray)
        SerialTransmissionFlag = False
        Return (resultstr)

    End Function

    ''' <summary>
    ''' Read counterpart of the write function above: it sends only the address in byte 3 with zero
    ''' data and returns the third hex pair of the reply as the register value.
    ''' </summary>
    Private Function ReadFPGARegisterSXGA150(ByVal RegAddr As Integer) As String

        If SerialTransmissionFlag = True Then Return ("")
        If RegAddr > 255 Or RegAddr < 0 Then Return ("")

        SerialTransmissionFlag = True
        ExpectedByteCount = 7

        Dim mTx(9) As Byte
        Dim stringarray(1) As Char
        Dim resultstr As String

        If (SerialPort1.IsOpen = False) Then
            SerialPort1.Open()
        End If

        mTx(0) = &H43
        mTx(1) = &H47
        mTx(2) = &H46
        mTx(3) = RegAddr
        mTx(4) = &H0
        mTx(5) = &H0
        mTx(6) = &H0
        mTx(7) = &HA
        mTx(8) = &HD
        RxString = ""
        SerialPort1.Write(mTx, 0, 9)

        Application.DoEvents()
        _100msCounter = 0

        While RxString.Contains("0A 0D") = False
            Application.DoEvents()
            If _100msCounter > 2 Then
                Return (CheckSerialResponseTime())
            End If
        End While
        EnableBtns()

        stringarray = RxString.ToCharArray(6, 2)
        resultstr = New String(stringarray)
        SerialTransmissionFlag = False
        Return (resultstr)

    End Function

    ''' <summary>
    ''' Fills the seven FPGA text boxes from ReadFPGARegister for addresses 0 to 6, opening the port
    ''' first if needed.
    ''' </summary>
    Private Sub btnFPGARead_Click(sender As Object, e As EventArgs) Handles btnFPGARead.Click
        If IsProductSelected() = False Then Exit Sub
        DisableBtns()

        Dim i As Integer
        If (SerialPort1.IsOpen = False) Then
            SerialPort1.Open()
        End If
        For i = 0 To 6
            txtBoxFPGAArray(i).Text = ReadFPGARegister(i)
            Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next
        EnableBtns()

    End Sub
    ''' <summary>
    ''' Writes FPGA registers 0 to 6 from their text boxes through WriteFPGARegister, converting
    ''' each hex text with Hex2Dec.
    ''' </summary>
    Private Sub btnFPGAWrite_Click(sender As Object, e As EventArgs) Handles btnFPGAWrite.Click
        If IsProductSelected() = False Then Exit Sub
        DisableBtns()

        Dim i As Integer
        If (SerialPort1.IsOpen = False) Then
            SerialPort1.Open()
        End If
        For i = 0 To 6
            WriteFPGARegister(i, Hex2Dec(txtBoxFPGAArray(i).Text))
            Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub

End Class
