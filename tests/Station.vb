' The program as a user runs it, for the tests: the board stand-in (stubs/Board) on a
' pseudo-terminal pair whose program end is linked as /dev/ttyUSB7, and the program started
' through its own entry point by the host (stubs/Host), which raises DataReceived. Message
' boxes and the Open dialog are answered as a user would answer them.
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports NEW_2K_RGB_SW

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Station
    Implements IDisposable

    Public Const Port As String = "/dev/ttyUSB7"
    Public Const BoardTty As String = "/tmp/board-tty-tests"
    Private Const Members As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Public Shared ReadOnly Folder As String = Path.GetDirectoryName(New Uri(GetType(Station).Assembly.CodeBase).LocalPath)

    Public ReadOnly Form As frmMain
    ''' <summary>The button the next message boxes get: OK, Yes or No.</summary>
    Public Answer As String = "OK"
    ''' <summary>The message boxes the program showed while it started.</summary>
    Public ReadOnly StartMessages As List(Of String)
    ''' <summary>The file the next Open dialog is answered with.</summary>
    Public FileToOpen As String
    Private ReadOnly Messages As New List(Of String)
    Private ReadOnly BoardLog As New List(Of String)
    Private ReadOnly Socat As Process
    Private Board As Process
    Private Watching As Boolean = True

    Public Sub New()
        RemoveLinks()
        Socat = Process.Start(New ProcessStartInfo("socat", "pty,link=" & Port & ",rawer pty,link=" & BoardTty & ",rawer") With {.UseShellExecute = False})
        WaitFor(Function() File.Exists(Port) AndAlso File.Exists(BoardTty), 10)
        StartBoard()
        Dim program As New Thread(Sub() Host.Host.Main(New String() {GetType(frmMain).Assembly.Location}))
        program.IsBackground = True
        program.Start()
        Dim watcher As New Thread(AddressOf Watch)
        watcher.IsBackground = True
        watcher.Start()
        WaitFor(Function() Application.OpenForms.OfType(Of frmMain)().Any(), 60)
        Form = Application.OpenForms.OfType(Of frmMain)().First()
        ' Load ends with the LUT defaults in the gamma boxes, after its message box.
        WaitFor(Function() Ui(Function() Field(Of TextBox())("BlueGammaArray")?(7)?.Text = "1023"), 60)
        StartMessages = TakeMessages()
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        While Not condition()
            If clock.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("waited " & seconds & " s")
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>Runs work on the program's UI thread, as an event of the form runs.</summary>
    Public Function Ui(Of T)(ByVal work As Func(Of T), Optional ByVal seconds As Integer = 60) As T
        Dim result As T, failure As Exception = Nothing
        Dim done As New ManualResetEvent(False)
        Dim run As MethodInvoker = Nothing
        run = Sub()
                  ' Mono fires no timer tick while a tick runs, so work that ran inside the DoEvents
                  ' of the program's 100 ms tick would find the program's timeouts stopped: it is
                  ' posted again a little later, until it runs from the main loop.
                  If New StackTrace().GetFrames().Any(Function(f) f.GetMethod().Name = "tmr100ms_Tick") Then
                      Tasks.Task.Delay(10).ContinueWith(Sub(delay) Form.BeginInvoke(run))
                      Return
                  End If
                  Try
                      result = work()
                  Catch ex As Exception
                      failure = ex
                  Finally
                      done.Set()
                  End Try
              End Sub
        Form.BeginInvoke(run)
        If Not done.WaitOne(seconds * 1000) Then Throw New TimeoutException("the program did not finish within " & seconds & " s")
        If failure IsNot Nothing Then Throw New InvalidOperationException("the program threw", failure)
        Return result
    End Function

    Public Sub Ui(ByVal work As Action, Optional ByVal seconds As Integer = 60)
        Ui(Function()
               work()
               Return True
           End Function, seconds)
    End Sub

    ''' <summary>A field or control of the form, by its name in the program.</summary>
    Public Function Field(Of T)(ByVal name As String) As T
        Dim member As FieldInfo = GetType(frmMain).GetField(name, Members)
        If member IsNot Nothing Then Return CType(member.GetValue(Form), T)
        Return CType(GetType(frmMain).GetProperty(name, Members).GetValue(Form), T)
    End Function

    ''' <summary>
    ''' Clicks a button of the form as a user does, on its tab; a disabled button does nothing.
    ''' </summary>
    Public Sub Click(ByVal button As String, Optional ByVal seconds As Integer = 60)
        Ui(Sub()
               ' The tab is chosen and painted before the click, as a user sees it first.
               Dim page As TabPage = TryCast(Field(Of Button)(button).Parent, TabPage)
               If page IsNot Nothing AndAlso CType(page.Parent, TabControl).SelectedTab IsNot page Then
                   CType(page.Parent, TabControl).SelectedTab = page
                   Application.DoEvents()
               End If
           End Sub)
        Ui(Sub() Field(Of Button)(button).PerformClick(), seconds)
    End Sub

    ''' <summary>The text boxes of register i (0 to 118).</summary>
    Public Function Box(ByVal i As Integer) As TextBox
        Return Field(Of TextBox())("txtBoxArray")(i)
    End Function

    Public Function Text(ByVal control As String) As String
        Return Ui(Function() Field(Of Control)(control).Text)
    End Function

    ''' <summary>Chooses the board's port in Avail Comm Ports, unless it is the one chosen.</summary>
    Public Sub ChoosePort()
        Ui(Sub()
               Dim ports As ComboBox = Field(Of ComboBox)("cmbPort")
               If ports.Text <> Port Then ports.SelectedItem = Port
           End Sub)
    End Sub

    ''' <summary>Powers the board on: a new board, blank as it leaves the factory.</summary>
    Public Sub StartBoard()
        Dim mark As Integer = BoardLineCount()
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "Board.exe") & """ " & BoardTty & " 25")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        Board = Process.Start(start)
        AddHandler Board.OutputDataReceived, Sub(sender, e)
                                                 If e.Data IsNot Nothing Then SyncLock BoardLog : BoardLog.Add(e.Data) : End SyncLock
                                             End Sub
        Board.BeginOutputReadLine()
        WaitFor(Function() BoardLines(mark).Any(Function(l) l.StartsWith("Board on")), 30)
    End Sub

    Public Sub StopBoard()
        If Board.HasExited Then Return
        Board.Kill()
        Board.WaitForExit()
    End Sub

    ''' <summary>The lines the board printed, from line number first on.</summary>
    Public Function BoardLines(Optional ByVal first As Integer = 0) As List(Of String)
        SyncLock BoardLog
            Return BoardLog.Skip(first).ToList()
        End SyncLock
    End Function

    Public Function BoardLineCount() As Integer
        SyncLock BoardLog
            Return BoardLog.Count
        End SyncLock
    End Function

    ''' <summary>The texts of the message boxes answered since the last call.</summary>
    Public Function TakeMessages() As List(Of String)
        SyncLock Messages
            Dim taken As New List(Of String)(Messages)
            Messages.Clear()
            Return taken
        End SyncLock
    End Function

    Private Sub Watch()
        Dim answered As New HashSet(Of Form)
        Dim firstSeen As New Dictionary(Of Form, Stopwatch)
        While Watching
            Thread.Sleep(50)
            Dim shown() As Form
            Try
                shown = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch ex As InvalidOperationException
                Continue While
            End Try
            ' A dialog that closed may be shown again, as the Open dialog is.
            answered.RemoveWhere(Function(window) Not window.Visible)
            For Each window As Form In shown
                If window Is Form OrElse answered.Contains(window) OrElse Not window.Visible OrElse Not window.IsHandleCreated Then Continue For
                If window.GetType().Name = "MessageBoxForm" Then
                    Dim choice As String = Answer
                    ' Answered once its buttons are there; until then it is looked at again.
                    If Not CBool(window.Invoke(New Func(Of Boolean)(Function()
                                                                         Dim buttons As List(Of Button) = window.Controls.OfType(Of Button)().Where(Function(b) b.Visible).ToList()
                                                                         If buttons.Count = 0 Then Return False
                                                                         Dim pick As Button = If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = choice), buttons.First())
                                                                         ' Noted before the click, which lets the program, and so the test, go on.
                                                                         SyncLock Messages
                                                                             Messages.Add(CStr(window.GetType().GetField("msgbox_text", Members).GetValue(window)))
                                                                         End SyncLock
                                                                         pick.PerformClick()
                                                                         Return True
                                                                     End Function))) Then Continue For
                    answered.Add(window)
                ElseIf FileToOpen IsNot Nothing Then
                    ' The Open dialog: the file name typed, then Open, once the dialog has filled its
                    ' file list (a second after it shows, as a user reads it first).
                    If Not firstSeen.ContainsKey(window) Then firstSeen(window) = Stopwatch.StartNew()
                    If firstSeen(window).ElapsedMilliseconds < 1000 Then Continue For
                    firstSeen.Remove(window)
                    Dim dialog As OpenFileDialog = Field(Of OpenFileDialog)("OpenFileDialog1")
                    Dim name As String = FileToOpen
                    If CBool(window.Invoke(New Func(Of Boolean)(Function()
                                                                     Dim open As Button = CType(GetType(FileDialog).GetField("openSaveButton", Members).GetValue(dialog), Button)
                                                                     If Not open.CanSelect Then Return False
                                                                     CType(GetType(FileDialog).GetField("fileNameComboBox", Members).GetValue(dialog), ComboBox).Text = name
                                                                     open.PerformClick()
                                                                     Return True
                                                                 End Function))) Then answered.Add(window)
                End If
            Next
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Watching = False
        StopBoard()
        If Not Socat.HasExited Then Socat.Kill()
        RemoveLinks()
    End Sub

    ''' <summary>The pseudo-terminal links, which a killed socat leaves behind.</summary>
    Private Shared Sub RemoveLinks()
        File.Delete(Port)
        File.Delete(BoardTty)
    End Sub

End Class

<CollectionDefinition("Station")>
Public Class StationCollection
    Implements ICollectionFixture(Of Station)
End Class

''' <summary>Runs the tests of a class in the order of their names, as a user goes through the jobs.</summary>
Public Class ByName
    Implements ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name, StringComparer.Ordinal)
    End Function

End Class
