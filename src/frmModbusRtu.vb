' These Imports let TcpClient and Thread be written unqualified in the field declarations below.
Imports System.Net.Sockets
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Typed as IContainer; like the other reference fields here, it holds Nothing until code
    ''' assigns it, so it must be checked before use.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Friend WithEvents lets code in this assembly reach these controls and lets Handles clauses
    ''' bind to their events; assigning a new control to one of these fields moves such handlers to
    ''' the new instance.
    ''' </summary>
    Friend WithEvents bmfiletype As System.Windows.Forms.ComboBox
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents bmCanBaud2 As System.Windows.Forms.ComboBox
    Friend WithEvents softfiletime As System.Windows.Forms.ComboBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label42 As System.Windows.Forms.Label
    Friend WithEvents softfiletype As System.Windows.Forms.ComboBox
    Friend WithEvents Label43 As System.Windows.Forms.Label
    Friend WithEvents softCanBaud1 As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents txtStopID_V3 As System.Windows.Forms.TextBox
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents txtStartID_V3 As System.Windows.Forms.TextBox
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents chkEnableFilter_V3 As System.Windows.Forms.CheckBox
    Friend WithEvents cmbFilterMode_V3 As System.Windows.Forms.ComboBox
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents labVer_V3 As System.Windows.Forms.Label
    Friend WithEvents Label54 As System.Windows.Forms.Label
    Friend WithEvents btnWrite_V3 As System.Windows.Forms.Button
    Friend WithEvents btnRead_V3 As System.Windows.Forms.Button
    Friend WithEvents btnDefault_V3 As System.Windows.Forms.Button
    Friend WithEvents gpbFilter_V3 As System.Windows.Forms.GroupBox
    Friend WithEvents btnDelFilter_V3 As System.Windows.Forms.Button
    Friend WithEvents btnAddFilter_V3 As System.Windows.Forms.Button
    ''' <summary>
    ''' The three ColumnHeader fields that follow are separate objects; declaring them does not add
    ''' them to this ListView's Columns collection.
    ''' </summary>
    Friend WithEvents lvFilter_V3 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label55 As System.Windows.Forms.Label
    Friend WithEvents softfileenable As System.Windows.Forms.GroupBox
    Friend WithEvents softcan2enable As System.Windows.Forms.GroupBox
    Friend WithEvents Label53 As System.Windows.Forms.Label
    Friend WithEvents Label57 As System.Windows.Forms.Label
    Friend WithEvents panelFilter_V3 As System.Windows.Forms.Panel
    Friend WithEvents Label58 As System.Windows.Forms.Label
    Friend WithEvents softcan1enable As System.Windows.Forms.GroupBox
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents softCanBaud2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label52 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents readtime As System.Windows.Forms.Button

    ''' <summary>
    ''' Public, unlike the other non-control fields, so code outside the form can read or replace
    ''' the connection; it is Nothing until assigned.
    ''' </summary>
    Public mTcp As TcpClient
    Private Const READ_BUFFER_SIZE As Integer = 1000
    Private RecDataThread As Thread
    Private HardVer As Integer
    Private Const RS232_CFG_LEN_VER201 As Integer = 26
    ''' <summary>
    ''' CFG_LEN is fixed at compile time to 26 because it copies RS232_CFG_LEN_VER201, so editing
    ''' that constant changes CFG_LEN, while the 128 of RS232_CFG_LEN_VER303 never feeds into it.
    ''' </summary>
    Private Const CFG_LEN As Integer = RS232_CFG_LEN_VER201
    Private Const FILTERNUM As Integer = 12
    Private Const RS232_CFG_LEN_VER303 As Integer = 128
    ''' <summary>
    ''' Arrays start as Nothing, so reading Length or indexing bin, Sendbuff or Binfile before
    ''' allocation throws NullReferenceException.
    ''' </summary>
    Private bin() As Byte
    ''' <summary>
    ''' BINLEN, Slen and BAnk are 64-bit and start at 0; using them as array bounds or indexes needs
    ''' a conversion to Integer when Option Strict is on.
    ''' </summary>
    Private BINLEN As Long
    Private Slen As Long
    Private BAnk As Long
    Private Sendbuff() As Byte
    Private Binfile() As Byte
End Class
