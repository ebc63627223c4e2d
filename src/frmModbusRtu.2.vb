' Holds the serial-link state for a Modbus RTU form: fixed byte buffers for receiving, sending and
' configuration, connection and receive-complete flags, timeout counters and one Rs232 instance,
' plus disposal that frees designer components before the base form.
Imports EtherCanConfig.EtherCanLib

Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A VB array bound of 1000 gives 1001 bytes, indices 0 to 1000; inBuf and sendTmp are the same
    ''' size.
    ''' </summary>
    Private readBuffer(1000) As Byte
    Private RecOK As Boolean = False '定义接收数据完成标记
    Private isConnect As Boolean = False
    Private UpdateColor As Color = Color.Red
    Private moRS232 As New Rs232

    Dim inBuf() As Byte = New Byte(1000) {}
    Dim inBufIndex As Integer = 0
    Private RecWaitTimer As Integer = 0 '接收超时定时器


    Private vOpen() As Byte = New Byte(9) {&HA, &H4, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    Private mdeviceSn As String = ""
    Private sendTmp() As Byte = New Byte(1000) {}

    Dim connectTime As Integer = 0

    '读写
    Private mCFG(500) As Byte
    Private vWrite(500) As Byte
    Private vRead() As Byte = New Byte(6) {&H1, &H3, &H0, &H0, &H0, &H0, &H1B}
    Private vVer() As Byte = New Byte(6) {&H1, &H2, &H0, &H0, &H0, &H0, &H1B}


    Dim Recvbuff(256) As Byte
   
    Dim mFilterGroup_V3 As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Managed components are released only when disposing is True.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Kept in Finally so base disposal still runs if components.Dispose throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
