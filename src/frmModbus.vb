' Holds the state of a form that talks to a device over a TCP connection: the client socket,
' address and port, a fixed receive buffer, status flags, a connect counter and device serial
' strings, plus the controls laid out on the form. The constructor builds the controls first, and
' Dispose releases the component container before handing off to the base form.
Imports System.Net.Sockets
Imports System.IO.File
Imports Microsoft.VisualBasic


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmModbus
    Inherits System.Windows.Forms.Form

    Public mTcp As TcpClient
    Dim mIPAddress As String
    ''' <summary>
    ''' The port is an Int16, so any value above 32767 cannot be stored here; 22080 fits.
    ''' </summary>
    Dim mPort As Int16 = 22080
    Private Const READ_BUFFER_SIZE As Int32 = 1000 '1K BYTE Buffer
    ''' <summary>
    ''' A VB array bound is the upper index, so this buffer holds READ_BUFFER_SIZE + 1 bytes, i.e.
    ''' 1001 bytes, indices 0 to 1000.
    ''' </summary>
    Private readBuffer(READ_BUFFER_SIZE) As Byte '
    ''' <summary>
    ''' Status flags all start False, so nothing counts as received or connected until set
    ''' elsewhere.
    ''' </summary>
    Private RecOK As Boolean = False
    Private appRecOK As Boolean = False
    Private isConnect As Boolean = False
    Dim UpdateColor As System.Drawing.Color = Color.Red
    ''' <summary>
    ''' Counter starting at zero for connection attempts or ticks.
    ''' </summary>
    Dim connectTime As Integer = 0
    Private mdeviceSn As String = ""
    Private deviceSn As String = ""

    ''' <summary>
    ''' InitializeComponent must run before any control field is touched, since it creates those
    ''' controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form's Dispose run even if releasing the components
        ' throws.
        Try
            ' Components are released only on an explicit Dispose (disposing True) and only if the
            ' container was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring controls WithEvents lets handler methods attach to their events through Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents txtSendAddr As System.Windows.Forms.TextBox
    Friend WithEvents txtSendLen As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbSendTrace As System.Windows.Forms.ComboBox
    Friend WithEvents txtRecAddr As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbRecType As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbRecFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtRecID As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtRecLen As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtSendTimer As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents labSendGroup As System.Windows.Forms.Label
    Friend WithEvents labRecGroup As System.Windows.Forms.Label
    Friend WithEvents btnSendAdd As System.Windows.Forms.Button
    Friend WithEvents btnSendDelete As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnRecDelete As System.Windows.Forms.Button
    Friend WithEvents TimerConnect As System.Windows.Forms.Timer
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents PanelModbus As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents PanelModbusTop As System.Windows.Forms.Panel
    Friend WithEvents PanelFirst As System.Windows.Forms.Panel
    Friend WithEvents PanelDownPro As System.Windows.Forms.Panel
    Friend WithEvents btnOpenFile As System.Windows.Forms.Button
    Friend WithEvents labProcess As System.Windows.Forms.Label
    Friend WithEvents labSn As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnDownApp As System.Windows.Forms.Button
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
End Class
