' One test a job of the main window, in the order a user goes through them, against the board
' stand-in; the error paths the jobs rest on sit beside their job.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports NEW_2K_RGB_SW

<Collection("Station"), TestCaseOrderer("NEW2KRGBSW.Tests.ByName", "NEW2KRGBSW.Tests")>
Partial Public Class Jobs

    ''' <summary>
    ''' The message box text expected when the board does not answer a read.
    ''' </summary>
    Private Const DeviceIssue As String = "Serial communication or device Issue, Confirm a good device is plugged in, then Check cables"
    ''' <summary>
    ''' The gamma defaults expected in each of the three columns at start and after
    ''' LoadDefaultGamma.
    ''' </summary>
    Private Shared ReadOnly LUT() As String = {"460", "500", "560", "640", "740", "820", "930", "1023"}
    Private Shared ReadOnly GammaColumns() As String = {"RedGammaArray", "txtBoxGammaArray", "BlueGammaArray"}
    ''' <summary>
    ''' One Station is shared by every test in the collection, so one program and board carry state
    ''' from test to test. ByName runs the tests in ordinal name order, which interleaves the
    ''' Step12–18 tests of the partial file with these.
    ''' </summary>
    Private ReadOnly S As Station

    ''' <summary>
    ''' xUnit passes in the collection fixture.
    ''' </summary>
    Public Sub New(ByVal station As Station)
        S = station
    End Sub

    ''' <summary>
    ''' Reads the text of every control in the named array field on the UI thread, in array order.
    ''' </summary>
    Private Function Texts(ByVal boxes As String) As String()
        Return S.Ui(Function() S.Field(Of Control())(boxes).Select(Function(c) c.Text).ToArray())
    End Function

    Private Sub AssertGammaDefaults()
        For Each column As String In GammaColumns
            Assert.Equal(LUT, Texts(column))
        Next
    End Sub

    ''' <summary>
    ''' Keys are register indexes from 0 to 118, and only the listed boxes change.
    ''' </summary>
    Private Sub SetBoxes(ByVal values As Dictionary(Of Integer, String))
        S.Ui(Sub()
                 For Each pair As KeyValuePair(Of Integer, String) In values
                     S.Box(pair.Key).Text = pair.Value
                 Next
             End Sub)
    End Sub

    <Fact>
    Public Sub Step01_StartShowsTheThreeTabsWithThe2Kx2KDefaults()
        ' These are the messages answered while the Station constructor waited for Load to finish.
        Assert.Equal({"Please select a Comm Port."}, S.StartMessages)
        Assert.Equal({"OLED Registers", "Gamma", "Boot Loader"}, S.Ui(Function() S.Field(Of TabControl)("tabRegisters").TabPages.Cast(Of TabPage)().Select(Function(p) p.Text.Trim()).ToArray()))
        Dim boxes() As String = Texts("txtBoxArray")
        Dim names() As String = Texts("lblArray")
        ' 119 boxes cover registers 00h through 76h.
        Assert.Equal(119, boxes.Length)
        Assert.Equal({"00", "03", "90", "64", "52", "44"}, {boxes(0), boxes(1), boxes(&HE), boxes(&HF), boxes(&H12), boxes(&H61)})
        Assert.Equal({"00h: STATUS", "0Eh: IDRF", "0Fh: DIMCTL", "12h: TEMPOUT", "76h: NSAMP3"}, {names(0), names(&HE), names(&HF), names(&H12), names(&H76)})
        AssertGammaDefaults()
    End Sub

    <Fact>
    Public Sub Step02_ChoosingThePortOpensItAt9600AndEnablesTheButtons()
        S.ChoosePort()
        Assert.Equal(Station.Port, S.Text("txtCurrentComPort"))
        Assert.Equal("9600", S.Text("txtCurrentBaudRate"))
        Assert.True(S.Ui(Function() S.Field(Of Button)("btnReadRegisters").Enabled))
        ' No message box was shown after the port was opened.
        Assert.Empty(S.TakeMessages())
    End Sub

    <Fact>
    Public Sub Step03_ProductPutsThe2Kx2KDefaultsBackOverEditedBoxes()
        S.ChoosePort()
        SetBoxes(New Dictionary(Of Integer, String) From {{1, "7F"}, {&HE, "11"}})
        S.Click("btnProdSXGA150")
        Dim boxes() As String = Texts("txtBoxArray")
        Assert.Equal({"03", "90"}, {boxes(1), boxes(&HE)})
        Assert.Equal("0Eh: IDRF", Texts("lblArray")(&HE))
        Assert.Empty(S.TakeMessages())
    End Sub

    <Fact>
    Public Sub Step04_WriteThenReadRoundTripsEditedBoxesThroughTheBoard()
        S.ChoosePort()
        Dim written As New Dictionary(Of Integer, String)
        ' 37 is odd, so i*37+5 mod 256 gives a different byte for every i from 0 to 118. For
        ' example, 0 gives 05 and 1 gives 2A.
        For i As Integer = 0 To 118
            written(i) = ((i * 37 + 5) Mod 256).ToString("X2")
        Next
        written(&H68) = "00"
        SetBoxes(written)
        Dim mark As Integer = S.BoardLineCount()
        S.Click("btnWriteRegisters")
        ' Each of the 119 registers produces one W0 line in the board log.
        Assert.Equal(119, S.BoardLines(mark).Where(Function(l) l.StartsWith("W0 ")).Count())
        Assert.Contains("W0 0E " & written(&HE) & " 00 00 -> 00 " & written(&HE), S.BoardLines(mark))
        ' All boxes are zeroed so the read must fill every one of them.
        SetBoxes(Enumerable.Range(0, 119).ToDictionary(Function(i) i, Function(i) "00"))
        S.Click("btnReadRegisters")
        Dim boxes() As String = Texts("txtBoxArray")
        For i As Integer = 0 To 118
            ' 12h is the temperature the board measures: 25 C reads 91h until calibrated.
            Assert.Equal(If(i = &H12, "91", written(i)), boxes(i))
        Next
        Assert.Empty(S.TakeMessages())
    End Sub

    <Fact>
    Public Sub Step04_ReadWithTheBoardNotAnsweringGivesFFAndTheDeviceIssueMessage()
        WithTheBoardOff(Sub()
                            S.Click("btnReadRegisters")
                            ' Only the first three boxes are checked for FF.
                            Assert.Equal({"FF", "FF", "FF"}, Texts("txtBoxArray").Take(3).ToArray())
                            Assert.Equal({DeviceIssue}, S.TakeMessages())
                            Assert.True(S.Ui(Function() S.Field(Of Button)("btnReadRegisters").Enabled))
                        End Sub)
    End Sub

    ''' <summary>Runs work with the board switched off, then switches a new board on.</summary>
    Private Sub WithTheBoardOff(ByVal work As Action)
        ' The port is opened while the board still runs. The Finally clause starts a fresh, blank
        ' board even when work throws, so later tests have a board, but anything written before is
        ' gone.
        S.ChoosePort()
        S.StopBoard()
        Try
            work()
        Finally
            S.StartBoard()
        End Try
    End Sub

    ''' <summary>
    ''' The defaults file sits beside the running program's start-up path.
    ''' </summary>
    Private Shared ReadOnly DefaultsFile As String = Path.Combine(Application.StartupPath, "2Kx2K.txt")

    <Fact>
    Public Sub Step05_LoadDefaultsWithNoFileShowsAMessageAndPutsTheBuiltInDefaultsBack()
        S.ChoosePort()
        ' Deleting the file forces the no-file path.
        File.Delete(DefaultsFile)
        SetBoxes(New Dictionary(Of Integer, String) From {{1, "AB"}, {&H20, "CD"}})
        S.Click("btnOpenFile")
        Assert.Equal({"Defaults file does not exist. Save to file for a custom set of default values."}, S.TakeMessages())
        Dim boxes() As String = Texts("txtBoxArray")
        ' 03 and 0C are the built-in values for registers 1 and 20h, replacing the edited AB and
        ' CD.
        Assert.Equal({"03", "0C"}, {boxes(1), boxes(&H20)})
    End Sub

    <Fact>
    Public Sub Step06_StoreDefaultsWritesTheBoxesOnlyAfterYesAndLoadDefaultsReadsThemBack()
        S.ChoosePort()
        File.Delete(DefaultsFile)
        SetBoxes(New Dictionary(Of Integer, String) From {{5, "5A"}, {&H70, "3C"}})
        ' What Mesg holds after other jobs stays out of the file.
        S.Ui(Sub() S.Field(Of TextBox)("txtSoftMesg").Text = "Temperature Sensor Calibration Complete." & vbCrLf)
        ' Answering No must leave no file behind.
        S.Answer = "No"
        S.Click("btnWriteFile")
        Assert.False(File.Exists(DefaultsFile))
        ' The answer goes back to OK in the Finally clause so later message boxes are not answered
        ' Yes even if the click fails.
        S.Answer = "Yes"
        Try
            S.Click("btnWriteFile")
        Finally
            S.Answer = "OK"
        End Try
        Assert.Equal(2, S.TakeMessages().Count)
        ' The file holds one line per box, in box order.
        Assert.Equal(Texts("txtBoxArray"), File.ReadAllLines(DefaultsFile))
        SetBoxes(New Dictionary(Of Integer, String) From {{5, "00"}, {&H70, "00"}})
        S.Click("btnOpenFile")
        Dim boxes() As String = Texts("txtBoxArray")
        Assert.Equal({"5A", "3C"}, {boxes(5), boxes(&H70)})
        Assert.Empty(S.TakeMessages())
    End Sub

    <Fact>
    Public Sub Step07_ReadBRTMovesTheBarsToRegisters0Eh0Fh()
        S.ChoosePort()
        SetBoxes(New Dictionary(Of Integer, String) From {{&HE, "5A"}, {&HF, "21"}})
        ' 5Ah and 21h reach the board, and then the boxes are zeroed so Read BRT must fetch them.
        S.Click("btnWriteRegisters")
        SetBoxes(New Dictionary(Of Integer, String) From {{&HE, "00"}, {&HF, "00"}})
        S.Click("btnReadBRT")
        ' The bars take the decimal values of the bytes: 5Ah = 90 and 21h = 33.
        Assert.Equal(90, S.Ui(Function() S.Field(Of HScrollBar)("scrlBRT1").Value))
        Assert.Equal(33, S.Ui(Function() S.Field(Of HScrollBar)("scrlBRT2").Value))
        ' The brightness boxes show decimal, while the register boxes get the hex read back.
        Assert.Equal({"90", "33", "5A", "21"}, {S.Text("txtBRT1"), S.Text("txtBRT2"), S.Box(&HE).Text, S.Box(&HF).Text})
    End Sub

    <Fact>
    Public Sub Step08_ABrightnessBarStepWritesItsRegisterAndShowsTheReadBack()
        S.ChoosePort()
        Dim mark As Integer = S.BoardLineCount()
        ' Stepping the bar on the UI thread runs its Scroll handling in the program; bar is the
        ' value it ends at.
        Dim bar As Integer = S.Ui(Function()
                                      Dim scroll As HScrollBar = S.Field(Of HScrollBar)("scrlBRT2")
                                      ' What a click on the bar's right arrow does.
                                      GetType(ScrollBar).GetMethod("SmallIncrement", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(scroll, Nothing)
                                      Return scroll.Value
                                  End Function)
        ' The bar value is formatted as two hex digits in the expected board line.
        Assert.Contains(String.Format("W0 0F {0:X2} 00 00 -> 00 {0:X2}", bar), S.BoardLines(mark))
        Assert.Equal(bar.ToString("X2"), S.Ui(Function() S.Box(&HF).Text))
        Assert.Equal(bar.ToString(), S.Text("txtBRT2"))
    End Sub

    <Fact>
    Public Sub Step11_FirmwareVersionShowsTheBoardsVersionInTenths()
        S.ChoosePort()
        S.Click("ReadFW")
        Assert.Equal("2.1", S.Text("txtFWversion"))
    End Sub

    <Fact>
    Public Sub Step23_ClosingTheWindowEndsTheProgram()
        ' Windows that already exist are noted so that only the new program's windows are counted.
        Dim before As List(Of String) = Windows(".*")
        ' This starts a separate copy of the program under mono through Host.exe. MONO_PATH points
        ' at the test folder so its assemblies are found.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Station.Folder, "Host.exe") & """ """ & Path.Combine(Station.Folder, "NEW2KRGBSW.exe") & """")
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_PATH") = Station.Folder
        Using program As Process = Process.Start(start)
            Try
                ' Its start-up message box (an OK button beside the two OK brightness boxes) has the
                ' focus: Enter answers it.
                Station.WaitFor(Function() Windows("^OK$").Except(before).Count() = 3, 60)
                ' After Enter, the count drops from three OK windows to two once the message box
                ' has closed.
                XDoTool("key Return")
                Station.WaitFor(Function() Windows("^OK$").Except(before).Count() = 2, 30)
                ' Single throws unless exactly one new main window is open.
                Dim window As String = Windows("fenreNex 2K Software").Except(before).Single()
                XDoTool("windowactivate --sync " & window & " key alt+F4")
                Assert.True(program.WaitForExit(30000), "the program went on after its window was closed")
            Finally
                ' A copy still running is killed so no process outlives the test.
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    Private Shared Function Windows(ByVal name As String) As List(Of String)
        ' xdotool search prints matching window ids, one per line, and the name is used as a
        ' pattern.
        Return XDoTool("search --name """ & name & """").Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    Private Shared Function XDoTool(ByVal arguments As String) As String
        Using tool As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Standard output is read to the end before WaitForExit, so a full pipe cannot block
            ' the tool.
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output
        End Using
    End Function

End Class
