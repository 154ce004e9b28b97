' Stand-in for a framework member Mono lacks, not part of the program: Mono's SerialPort never
' raises DataReceived, which every device job of the program waits on. This host runs the
' program's own entry point in-process, and a background thread raises DataReceived on each
' open SerialPort of each open form when bytes have come in, as the .NET Framework does.
' Usage: mono Host.exe <path of NEW2KRGBSW.exe> (MONO_PATH set to the program's output folder)
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Public Module Host

    Sub Main(ByVal args() As String)
        DataReceivedPump.Start()
        Dim entry As MethodInfo = Assembly.LoadFrom(args(0)).EntryPoint
        entry.Invoke(Nothing, If(entry.GetParameters().Length = 0, Nothing, New Object() {New String() {}}))
    End Sub

End Module

Public Class DataReceivedPump

    Private Shared ReadOnly RaiseDataReceived As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {GetType(SerialDataReceivedEventArgs)}, Nothing)
    Private Shared ReadOnly CharsReceived As Object = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {SerialData.Chars}, Nothing)

    ''' <summary>Starts the background thread that watches the forms' serial ports.</summary>
    Public Shared Sub Start()
        Dim watcher As New Thread(AddressOf Watch)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    Private Shared Sub Watch()
        Dim seen As New Dictionary(Of SerialPort, Integer)
        Do
            Thread.Sleep(3)
            For Each port As SerialPort In OpenPorts()
                Try
                    Dim waiting As Integer = port.BytesToRead
                    If Not seen.ContainsKey(port) OrElse waiting > seen(port) Then
                        If waiting > 0 Then RaiseDataReceived.Invoke(port, New Object() {CharsReceived})
                        waiting = port.BytesToRead
                    End If
                    seen(port) = waiting
                Catch ex As Exception
                    ' The program closed the port meanwhile: look again next time.
                End Try
            Next
        Loop
    End Sub

    ''' <summary>Every open SerialPort held in a field of an open form.</summary>
    Private Shared Function OpenPorts() As List(Of SerialPort)
        Dim ports As New List(Of SerialPort)
        Try
            For Each form As Form In Application.OpenForms
                Dim type As Type = form.GetType()
                While type IsNot Nothing
                    For Each field As FieldInfo In type.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                        Dim port As SerialPort = TryCast(field.GetValue(form), SerialPort)
                        If port IsNot Nothing AndAlso port.IsOpen Then ports.Add(port)
                    Next
                    type = type.BaseType
                End While
            Next
        Catch ex As InvalidOperationException
            ' The list of forms changed while it was read.
        End Try
        Return ports
    End Function

End Class
