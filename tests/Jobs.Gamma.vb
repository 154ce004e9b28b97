' The jobs of the Gamma tab (FPGA registers, gamma tables, LUT, system gamma) and the I2C test.
Imports NEW_2K_RGB_SW

Partial Public Class Jobs

    ''' <summary>
    ''' Sets the boxes of a named column on the UI thread, in order from box 0. Boxes past the end
    ''' of values keep their text. More values than boxes makes the indexer throw, and Ui rethrows
    ''' that wrapped in an InvalidOperationException.
    ''' </summary>
    Private Sub SetColumn(ByVal column As String, ByVal values() As String)
        S.Ui(Sub()
                 For i As Integer = 0 To values.Length - 1
                     S.Field(Of TextBox())(column)(i).Text = values(i)
                 Next
             End Sub)
    End Sub

    <Fact>
    Public Sub Step12_FpgaWriteThenReadRoundTripsBoxes0To6()
        ' Each job chooses the port itself because the tests share one running program. A
        ' board-off test may have run before this one.
        S.ChoosePort()
        Dim values() As String = {"12", "34", "56", "78", "9A", "BC", "DE"}
        SetColumn("txtBoxFPGAArray", values)
        S.Click("btnFPGAWrite")
        ' Zeroing the boxes means only the read can bring the written values back.
        SetColumn("txtBoxFPGAArray", Enumerable.Repeat("00", 7).ToArray())
        S.Click("btnFPGARead")
        Assert.Equal(values, Texts("txtBoxFPGAArray"))
    End Sub

    <Fact>
    Public Sub Step12_FpgaWriteAndReadWithTheBoardNotAnsweringGiveUpAndEnableTheButtons()
        ' The board is stopped, so both clicks get a 30 s limit. The read leaves FF in all seven
        ' boxes, and Write must be enabled again afterwards.
        WithTheBoardOff(Sub()
                            S.Click("btnFPGAWrite", 30)
                            S.Click("btnFPGARead", 30)
                            Assert.Equal(Enumerable.Repeat("FF", 7), Texts("txtBoxFPGAArray"))
                            Assert.True(S.Ui(Function() S.Field(Of Button)("btnFPGAWrite").Enabled))
                        End Sub)
    End Sub

    <Fact>
    Public Sub Step13_WriteThenReadBringsEachColourTableBackApartFromTheOthers()
        S.ChoosePort()
        Dim red() As String = {"1000", "15", "256", "300", "511", "600", "700", "1023"}
        Dim green() As String = {"1", "2", "3", "4", "5", "6", "7", "8"}
        Dim blue() As String = {"900", "800", "700", "600", "500", "400", "300", "200"}
        SetColumn("RedGammaArray", red)
        SetColumn("txtBoxGammaArray", green)
        SetColumn("BlueGammaArray", blue)
        ' Only red is written here. The last red entry, 1023 = 3FFh, lands in 3Eh/3Fh, so the 8
        ' entries of 2 bytes each fill 30h through 3Fh.
        S.Click("btnGammaWrite")
        ' Entry 0 of red, 1000 = 3E8h: low byte in 30h, high byte in 31h.
        Assert.Equal({"E8", "03", "FF", "03"}, S.Ui(Function() {S.Box(&H30).Text, S.Box(&H31).Text, S.Box(&H3E).Text, S.Box(&H3F).Text}))
        ' Green and blue are written after red, so the reads below show whether a later write
        ' clobbered an earlier table.
        S.Click("btnWriteGreenGamma")
        S.Click("btnWriteBlueGamma")
        ' All three columns are zeroed so each read has to refill its own column.
        For Each column As String In GammaColumns
            SetColumn(column, Enumerable.Repeat("0", 8).ToArray())
        Next
        S.Click("btnGammaRead")
        S.Click("BtnReadGreenGamma")
        S.Click("btnReadBlueGamma")
        Assert.Equal(red, Texts("RedGammaArray"))
        Assert.Equal(green, Texts("txtBoxGammaArray"))
        Assert.Equal(blue, Texts("BlueGammaArray"))
    End Sub

    <Fact>
    Public Sub Step14_UpdateLutHasTheBoardApplyItsTablesAndEnablesTheButtons()
        S.ChoosePort()
        ' The board log count is taken before the click so that only lines from this click are
        ' searched.
        Dim mark As Integer = S.BoardLineCount()
        S.Click("btnUpdateLUT")
        Assert.Contains(S.BoardLines(mark), Function(l) l.StartsWith("LUT updated"))
        Assert.True(S.Ui(Function() S.Field(Of Button)("btnUpdateLUT").Enabled AndAlso S.Field(Of Button)("btnGammaRead").Enabled))
    End Sub

    <Fact>
    Public Sub Step15_SetSendsTheSystemGammaClampedTo025Through25ThenUpdatesTheLut()
        S.ChoosePort()
        ' Each entry is the typed gamma, the byte the board should get, and the text shown
        ' afterwards. The byte is the clamped value times 100 in hex: 3.0 clamps to 2.5 and 250 =
        ' FAh, 0.1 clamps to 0.25 and 25 = 19h, and 1.8 gives 180 = B4h.
        For Each entry As String() In {New String() {"3.0", "FA", "2.5"}, New String() {"0.1", "19", "0.25"}, New String() {"1.8", "B4", "1.8"}}
            S.Ui(Sub() S.Field(Of TextBox)("txtSystemGamma").Text = entry(0))
            Dim mark As Integer = S.BoardLineCount()
            S.Click("btnSetSystemGamma")
            Dim lines As List(Of String) = S.BoardLines(mark)
            ' The first board line carries the gamma byte. The second shows the LUT update, and
            ' the last is the U0 command.
            Assert.Equal("n0 00 " & entry(1) & " 00 00 -> " & entry(1) & " 00", lines.First())
            Assert.StartsWith("LUT updated", lines(1))
            Assert.Equal("U0 00 00 00 00 -> 00 00", lines.Last())
            ' The box is rewritten with the clamped value, not the typed one.
            Assert.Equal(entry(2), S.Text("txtSystemGamma"))
        Next
    End Sub

    <Fact>
    Public Sub Step16_DefaultsPutsTheLutDefaultsBackInAllThreeColumns()
        S.ChoosePort()
        For Each column As String In GammaColumns
            ' Every box is filled with 7, which is none of the defaults, so a column the button
            ' skipped would fail the check.
            SetColumn(column, Enumerable.Repeat("7", 8).ToArray())
        Next
        S.Click("LoadDefaultGamma")
        AssertGammaDefaults()
    End Sub

    <Fact>
    Public Sub Step18_TestI2CLogsEachRegisterOfTheChipAndNonePast76h()
        PowerCycleBoard()
        S.ChoosePort()
        ' Emptying the message box means the log holds only this run.
        S.Ui(Sub() S.Field(Of TextBox)("txtSoftMesg").Text = "")
        ' This job reads the registers one by one, so it gets 120 s.
        S.Click("testI2Cbtn", 120)
        Dim log() As String = S.Text("txtSoftMesg").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Range(1, &H76) gives 1 through 118, so register 0 is not logged and the last line is
        ' register 76h. For i = 18 the line is "RegAddr : 18, 12 Data: 31 12 91 00 00 0A 0D ".
        ' Only 12h, the measured temperature, reads 91.
        Assert.Equal(Enumerable.Range(1, &H76).Select(Function(i) "RegAddr : " & i & ", " & Hex(i) & " Data: 31 " & i.ToString("X2") & " " & If(i = &H12, "91", "00") & " 00 00 0A 0D ").ToArray(), log)
    End Sub

End Class
