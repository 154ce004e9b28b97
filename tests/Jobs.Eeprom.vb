' The jobs of the OLED EEPROM, VGN, temperature calibration and A2D.
Imports NEW_2K_RGB_SW

Partial Public Class Jobs

    ''' <summary>
    ''' Stopping and starting the board puts it back to power-up state: every EEPROM byte FF and
    ''' every register 0, so the temperature offset is gone.
    ''' </summary>
    Private Sub PowerCycleBoard()
        S.StopBoard()
        S.StartBoard()
    End Sub

    ''' <summary>Fills the EEPROM fields and VGN boxes, then clicks OLED EEPROM: Write.</summary>
    Private Sub WriteEeprom(ByVal vgn() As String)
        S.Ui(Sub()
                 S.Field(Of TextBox)("txtNumLot").Text = "ABC123"
                 S.Field(Of TextBox)("txtNumWafer").Text = "W042"
                 S.Field(Of TextBox)("txtNumSerial").Text = "S0001"
                 For i As Integer = 0 To 7
                     S.Field(Of TextBox())("txtBoxVGNArray")(i).Text = vgn(i)
                 Next
             End Sub)
        S.Click("btnEEPROMWrite")
    End Sub

    <Fact>
    Public Sub Step09_ReadingABlankEepromGivesTheDeviceIssueMessageAndStops()
        ' The power cycle leaves the EEPROM blank, so the read meets FF at once.
        PowerCycleBoard()
        S.ChoosePort()
        Dim mark As Integer = S.BoardLineCount()
        S.Click("btnReadEEPROM")
        Assert.Equal({DeviceIssue}, S.TakeMessages())
        ' Addresses 16 to 18 fill boxes 0 to 2 with FF, and the read stops there.
        Assert.Equal("e1 12 12 00 00 -> 00 FF", S.BoardLines(mark).Last())
        ' The read must re-enable its button even when it stops early.
        Assert.True(S.Ui(Function() S.Field(Of Button)("btnReadEEPROM").Enabled))
    End Sub

    <Fact>
    Public Sub Step10_WriteEepromThenReadBringsSerialLotWaferAndBoxesBack()
        S.ChoosePort()
        ' Box i gets (i * 11 + 3) Mod 256 in hex. For example, box 0 gets "03" and box 24 gets 267
        ' Mod 256 = 11, "0B", so most neighbouring boxes differ.
        SetBoxes(Enumerable.Range(0, 119).ToDictionary(Function(i) i, Function(i) ((i * 11 + 3) Mod 256).ToString("X2")))
        Dim written() As String = Texts("txtBoxArray")
        WriteEeprom({"100", "200", "300", "400", "500", "600", "700", "1000"})
        ' The board copies its buffered EEPROM into the EEPROM only on q1, so this line shows the
        ' write was committed.
        Assert.Contains("q1 00 00 00 00 -> 00 00", S.BoardLines())
        S.Ui(Sub()
                 S.Field(Of TextBox)("Msgs").Text = ""
                 For Each name As String In {"txtNumLot", "txtNumWafer", "txtNumSerial"}
                     S.Field(Of TextBox)(name).Text = ""
                 Next
             End Sub)
        ' The boxes are zeroed so that only the EEPROM read can bring the written values back.
        SetBoxes(Enumerable.Range(0, 119).ToDictionary(Function(i) i, Function(i) "00"))
        S.Click("btnReadEEPROM")
        Assert.Equal({"S0001", "L1ABC123", "W042"}, {S.Text("txtNumSerial"), S.Text("txtNumLot"), S.Text("txtNumWafer")})
        Assert.Equal(written, Texts("txtBoxArray"))
        Dim log() As String = S.Text("Msgs").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' The last four log lines are bytes 183 to 186: month, day, the century and the year
        ' within it, each as two hex digits.
        Assert.Equal({"183: " & Today.Month.ToString("X2"), "184: " & Today.Day.ToString("X2"), "185: " & (Today.Year \ 100).ToString("X2"), "186: " & (Today.Year Mod 100).ToString("X2")}, log.Skip(log.Length - 4).ToArray())
        ' The log shows the value without its leading zero, so "03" is logged as 3.
        Assert.Contains("Reg: 16, Value:  " & written(0).TrimStart("0"c), log)
        ' Written again as read, with "L1" before the lot, the lot stays the same.
        S.Click("btnEEPROMWrite")
        S.Ui(Sub() S.Field(Of TextBox)("txtNumLot").Text = "")
        S.Click("btnReadEEPROM")
        Assert.Equal("L1ABC123", S.Text("txtNumLot"))
        Assert.Empty(S.TakeMessages())
    End Sub

    <Fact>
    Public Sub Step10_AShortSerialNumberIsRefusedBeforeAnyByteIsWritten()
        S.ChoosePort()
        Dim mark As Integer = S.BoardLineCount()
        S.Ui(Sub() S.Field(Of TextBox)("txtNumSerial").Text = "S01")
        S.Click("btnEEPROMWrite")
        ' "S01" has 3 characters, so the write is refused before any frame reaches the board.
        Assert.Equal({"Serial # needs 5 characters, Lot # 6 and Wafer # 4."}, S.TakeMessages())
        Assert.Empty(S.BoardLines(mark))
    End Sub

    <Fact>
    Public Sub Step10_WithTheBoardNotAnsweringWriteStopsWithTheDeviceIssueMessage()
        WithTheBoardOff(Sub()
                            WriteEeprom(Enumerable.Repeat("1", 8).ToArray())
                            Assert.Equal({DeviceIssue}, S.TakeMessages())
                        End Sub)
    End Sub

    <Fact>
    Public Sub Step17_ReadVgnShowsTheValuesTheEepromWriteStored()
        S.ChoosePort()
        ' The values need both reply bytes. The board answers gain i with EEPROM bytes 135 + 2i
        ' (high) and 136 + 2i (low), so 1023 comes back as 03 and FF, 3 * 256 + 255.
        Dim vgn() As String = {"1023", "900", "811", "700", "600", "513", "256", "5"}
        WriteEeprom(vgn)
        ' The boxes are emptied so that the values shown can only come from the board.
        S.Ui(Sub() Array.ForEach(S.Field(Of TextBox())("txtBoxVGNArray"), Sub(box) box.Text = ""))
        Dim mark As Integer = S.BoardLineCount()
        S.Click("ReadVGNButton")
        Assert.Equal(vgn, Texts("txtBoxVGNArray"))
        ' Each gain is selected through register 10h before it is read.
        Assert.Contains("W0 10 07 00 00 -> 00 07", S.BoardLines(mark))
    End Sub

    <Fact>
    Public Sub Step19_ReadA2DShowsTheCountOfTheBoardsSensor()
        S.ChoosePort()
        S.Click("A2DReadbtn")
        ' 25 C on a 10-bit count of -60 to 80 C.
        Assert.Equal(CInt(Math.Round(1023 * 85 / 140)).ToString(), S.Text("A2Ddata"))
        ' With no answer the read gives up and leaves the next one free to go.
        WithTheBoardOff(Sub() S.Click("A2DReadbtn", 10))
        ' The box is cleared so that the second read has to fill it again.
        S.Ui(Sub() S.Field(Of TextBox)("A2Ddata").Text = "")
        S.Click("A2DReadbtn")
        Assert.Equal(CInt(Math.Round(1023 * 85 / 140)).ToString(), S.Text("A2Ddata"))
    End Sub

    <Fact>
    Public Sub Step20_CalibratingWritesTheOffsetAndShowsTheRoomTemperature()
        S.ChoosePort()
        S.Click("btnProdSXGA150")
        Dim mark As Integer = S.BoardLineCount()
        S.Ui(Sub() S.Field(Of TextBox)("txtCalibrationTemperature").Text = "25")
        S.Click("CalibrateBtn", 180)
        ' At 25 C the uncalibrated sensor gives Round(85 * 255 / 140) - 10 = 145. Calibration
        ' writes +10 (0A) to register 68h, giving 155, and 155 * 140 / 255 - 60 rounds to 25.1.
        Assert.Contains("W0 68 0A 00 00 -> 00 0A", S.BoardLines(mark))
        Assert.Equal("25.1", S.Text("txtCurrentTemp"))
        S.Ui(Sub() S.Field(Of TextBox)("txtCalibrationTemperature").Text = "30")
        S.Click("CalibrateBtn", 180)
        ' One count is 140 / 255, about 0.55 C, so the shown temperature can only land near the
        ' target.
        Assert.InRange(Double.Parse(S.Text("txtCurrentTemp")), 29.9, 30.1)
        Assert.Equal("Temperature Sensor Calibration Complete." & vbCrLf, S.Text("txtSoftMesg"))
        ' Colder than the sensor reads: a negative offset, -9 as a signed byte.
        S.Ui(Sub() S.Field(Of TextBox)("txtCalibrationTemperature").Text = "15")
        S.Click("CalibrateBtn", 180)
        Assert.Contains("W0 68 F7 00 00 -> 00 F7", S.BoardLines(mark))
        Assert.InRange(Double.Parse(S.Text("txtCurrentTemp")), 14.5, 15.5)
    End Sub

    <Fact>
    Public Sub Step21_ReadShowsTheTemperatureOfRegister12h()
        ' The power cycle clears the offset in register 68h, so the sensor reads uncalibrated.
        PowerCycleBoard()
        S.ChoosePort()
        S.Click("cmdReadBtn")
        ' Uncalibrated, the sensor reads 10 counts low: 91h, about 19.6 C.
        Assert.Equal("91", S.Ui(Function() S.Box(&H12).Text))
        ' 91h is 145, and 145 * 140 / 255 - 60 is about 19.6.
        Assert.Equal((&H91 * 140 / 255 - 60).ToString("##.##"), S.Text("txtCurrentTemp"))
    End Sub

End Class
