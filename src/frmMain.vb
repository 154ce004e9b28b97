' Windows Forms window that declares the controls and state fields for the rest of frmMain,
' imports the Win32 GetUserName call, builds its controls in the constructor and releases the
' designer container on disposal.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The ANSI GetUserNameA writes into the caller's string, so lpBuffer must already hold nsize
    ''' characters. On return, nsize holds the count written, including the terminating null, and a
    ''' nonzero result means success.
    ''' </summary>
    Public Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nsize As Integer) As Integer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ReadFW As System.Windows.Forms.Button
    Friend WithEvents PanelVGN As System.Windows.Forms.Panel
    Friend WithEvents ReadVGNButton As System.Windows.Forms.Button
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents btnWriteBlueGamma As System.Windows.Forms.Button
    Friend WithEvents btnReadBlueGamma As System.Windows.Forms.Button
    Friend WithEvents btnWriteGreenGamma As System.Windows.Forms.Button
    Friend WithEvents BtnReadGreenGamma As System.Windows.Forms.Button
    Friend WithEvents SysGammaCombo As System.Windows.Forms.ComboBox
    Friend WithEvents testI2Cbtn As System.Windows.Forms.Button
    Friend WithEvents Read1RegBox As System.Windows.Forms.TextBox
    Friend WithEvents Read1RegBtn As System.Windows.Forms.Button
    Friend WithEvents Write1RegBox As System.Windows.Forms.TextBox
    Friend WithEvents Write1RegBtn As System.Windows.Forms.Button
    Friend WithEvents DevAddBox As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label

    Private myPort As Array, lblArray() As Label, lblFPGAArray() As Label, lblGammaArray() As Label, lblVGNArray() As Label
    Private txtBoxVGNArray() As TextBox, txtBoxArray() As TextBox, txtBoxFPGAArray() As TextBox, txtBoxGammaArray() As TextBox
    Private RedGammaArray() As TextBox
    Private BlueGammaArray() As TextBox
    ''' <summary>
    ''' In VB, RxArray(6) has seven bytes, indices 0 to 6.
    ''' </summary>
    Private RxArray(6) As Byte, RxString As String, ExpectedByteCount As Integer, DUT As String, DUTRegistersCount As Integer, RegistersCount As Integer
    Private OKtoChangeMon As Boolean, SerialTransmissionFlag As Boolean, ScanDirection As Integer, FlagFailCodeEntered As Boolean
    Private LotCheckFlag As Boolean = False, lastcolor As Boolean
    Private DeviceSerialMode As String = "I", defaultFailcode As String = ""

    ''' <summary>
    ''' The upper bound is inclusive, so there are 131073 elements, one more than 128k.
    ''' </summary>
    Public mem(131072) As Byte   ' 128k bytes
    Private MEM_START As Long
    Private MEM_END As Long

    Dim _100msCounter As Integer

    Dim AccessingSerialPort As Boolean

    ''' <summary>
    ''' The WithEvents control fields stay Nothing until InitializeComponent has run, so code that
    ''' touches them must come after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The components container is disposed only on an explicit Dispose, not when called
            ' from finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so the base form is disposed even if components.Dispose throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
