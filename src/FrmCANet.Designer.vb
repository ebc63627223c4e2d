<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCANet
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnDownApp = New System.Windows.Forms.Button()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.btnSaveAs = New System.Windows.Forms.Button()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.btnDownLoad = New System.Windows.Forms.Button()
        Me.btnUpLoad = New System.Windows.Forms.Button()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.btnConnect = New System.Windows.Forms.Button()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.labTest = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.PanelModbus = New System.Windows.Forms.Panel()
        Me.Splitter2 = New System.Windows.Forms.Splitter()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.panelComm = New System.Windows.Forms.Panel()
        Me.txtComEdit = New System.Windows.Forms.TextBox()
        Me.labComName = New System.Windows.Forms.Label()
        Me.panelSend = New System.Windows.Forms.Panel()
        Me.btnSendAdd = New System.Windows.Forms.Button()
        Me.btnSendDelete = New System.Windows.Forms.Button()
        Me.labSendGroup = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtSendTimer = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtSendLen = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbSendTrace = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtSendAddr = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmbSendType = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbSendFormat = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSendID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.panelRec = New System.Windows.Forms.Panel()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.btnRecDelete = New System.Windows.Forms.Button()
        Me.labRecGroup = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtRecLen = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtRecAddr = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbRecType = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cmbRecFormat = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtRecID = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.StatusStrip2 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.PanelModbusTop = New System.Windows.Forms.Panel()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.ListViewCan2 = New System.Windows.Forms.ListView()
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ListViewCan1 = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ListViewSend = New System.Windows.Forms.ListView()
        Me.mIndex2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cobid2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.format2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.type2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.address2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.len2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Trace = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.timer = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ListViewComm = New System.Windows.Forms.ListView()
        Me.Items = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Value = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ListViewRec = New System.Windows.Forms.ListView()
        Me.mIndex = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cobid = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.format = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.type = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.address = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.len = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.labItems = New System.Windows.Forms.Label()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.PanelModbusLeft = New System.Windows.Forms.Panel()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.TreeViewDevices = New System.Windows.Forms.TreeView()
        Me.PanelFirst = New System.Windows.Forms.Panel()
        Me.TimerStatus = New System.Windows.Forms.Timer(Me.components)
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.PanelDownPro = New System.Windows.Forms.Panel()
        Me.btnOpenFile = New System.Windows.Forms.Button()
        Me.labProcess = New System.Windows.Forms.Label()
        Me.labSn = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel1.SuspendLayout()
        Me.PanelModbus.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.panelComm.SuspendLayout()
        Me.panelSend.SuspendLayout()
        Me.panelRec.SuspendLayout()
        Me.StatusStrip2.SuspendLayout()
        Me.PanelModbusTop.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.PanelModbusLeft.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.PanelDownPro.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.PaleTurquoise
        Me.Panel1.Controls.Add(Me.btnDownApp)
        Me.Panel1.Controls.Add(Me.Panel5)
        Me.Panel1.Controls.Add(Me.btnSaveAs)
        Me.Panel1.Controls.Add(Me.btnOpen)
        Me.Panel1.Controls.Add(Me.Panel9)
        Me.Panel1.Controls.Add(Me.btnDownLoad)
        Me.Panel1.Controls.Add(Me.btnUpLoad)
        Me.Panel1.Controls.Add(Me.Panel10)
        Me.Panel1.Controls.Add(Me.btnConnect)
        Me.Panel1.Controls.Add(Me.Panel8)
        Me.Panel1.Controls.Add(Me.Panel3)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(864, 72)
        Me.Panel1.TabIndex = 17
        '
        'btnDownApp
        '
        Me.btnDownApp.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDownApp.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnDownApp.Enabled = False
        Me.btnDownApp.Location = New System.Drawing.Point(412, 10)
        Me.btnDownApp.Name = "btnDownApp"
        Me.btnDownApp.Size = New System.Drawing.Size(89, 54)
        Me.btnDownApp.TabIndex = 42
        Me.btnDownApp.Text = "UpDate App"
        Me.btnDownApp.UseVisualStyleBackColor = False
        '
        'Panel5
        '
        Me.Panel5.BackColor = System.Drawing.Color.Transparent
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel5.Location = New System.Drawing.Point(390, 10)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(22, 54)
        Me.Panel5.TabIndex = 41
        '
        'btnSaveAs
        '
        Me.btnSaveAs.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnSaveAs.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnSaveAs.Enabled = False
        Me.btnSaveAs.Location = New System.Drawing.Point(318, 10)
        Me.btnSaveAs.Name = "btnSaveAs"
        Me.btnSaveAs.Size = New System.Drawing.Size(72, 54)
        Me.btnSaveAs.TabIndex = 33
        Me.btnSaveAs.Text = "SaveAs"
        Me.btnSaveAs.UseVisualStyleBackColor = False
        '
        'btnOpen
        '
        Me.btnOpen.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnOpen.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnOpen.Enabled = False
        Me.btnOpen.Location = New System.Drawing.Point(246, 10)
        Me.btnOpen.Name = "btnOpen"
        Me.btnOpen.Size = New System.Drawing.Size(72, 54)
        Me.btnOpen.TabIndex = 32
        Me.btnOpen.Text = "Open"
        Me.btnOpen.UseVisualStyleBackColor = False
        '
        'Panel9
        '
        Me.Panel9.BackColor = System.Drawing.Color.Transparent
        Me.Panel9.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel9.Location = New System.Drawing.Point(236, 10)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(10, 54)
        Me.Panel9.TabIndex = 31
        '
        'btnDownLoad
        '
        Me.btnDownLoad.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnDownLoad.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnDownLoad.Enabled = False
        Me.btnDownLoad.Location = New System.Drawing.Point(164, 10)
        Me.btnDownLoad.Name = "btnDownLoad"
        Me.btnDownLoad.Size = New System.Drawing.Size(72, 54)
        Me.btnDownLoad.TabIndex = 30
        Me.btnDownLoad.Text = "DownLoad"
        Me.btnDownLoad.UseVisualStyleBackColor = False
        '
        'btnUpLoad
        '
        Me.btnUpLoad.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnUpLoad.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnUpLoad.Enabled = False
        Me.btnUpLoad.Location = New System.Drawing.Point(92, 10)
        Me.btnUpLoad.Name = "btnUpLoad"
        Me.btnUpLoad.Size = New System.Drawing.Size(72, 54)
        Me.btnUpLoad.TabIndex = 29
        Me.btnUpLoad.Text = "UpLoad"
        Me.btnUpLoad.UseVisualStyleBackColor = False
        '
        'Panel10
        '
        Me.Panel10.BackColor = System.Drawing.Color.Transparent
        Me.Panel10.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel10.Location = New System.Drawing.Point(82, 10)
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Size = New System.Drawing.Size(10, 54)
        Me.Panel10.TabIndex = 28
        '
        'btnConnect
        '
        Me.btnConnect.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnConnect.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnConnect.Location = New System.Drawing.Point(10, 10)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(72, 54)
        Me.btnConnect.TabIndex = 27
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = False
        '
        'Panel8
        '
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel8.Location = New System.Drawing.Point(10, 64)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(854, 8)
        Me.Panel8.TabIndex = 2
        '
        'Panel3
        '
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(10, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(854, 10)
        Me.Panel3.TabIndex = 1
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(10, 72)
        Me.Panel2.TabIndex = 0
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(272, 101)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(75, 23)
        Me.Button6.TabIndex = 39
        Me.Button6.Text = "Button6"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(261, 57)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(75, 23)
        Me.Button5.TabIndex = 38
        Me.Button5.Text = "Button5"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(69, 78)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(75, 23)
        Me.Button4.TabIndex = 37
        Me.Button4.Text = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(152, 52)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(75, 23)
        Me.Button3.TabIndex = 36
        Me.Button3.Text = "Button3"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'labTest
        '
        Me.labTest.AutoSize = True
        Me.labTest.Location = New System.Drawing.Point(215, 14)
        Me.labTest.Name = "labTest"
        Me.labTest.Size = New System.Drawing.Size(47, 12)
        Me.labTest.TabIndex = 35
        Me.labTest.Text = "Label15"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(69, 49)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 34
        Me.Button2.Text = "Button2"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'PanelModbus
        '
        Me.PanelModbus.Controls.Add(Me.Splitter2)
        Me.PanelModbus.Controls.Add(Me.Panel7)
        Me.PanelModbus.Controls.Add(Me.PanelModbusTop)
        Me.PanelModbus.Controls.Add(Me.Splitter1)
        Me.PanelModbus.Controls.Add(Me.PanelModbusLeft)
        Me.PanelModbus.Location = New System.Drawing.Point(265, 113)
        Me.PanelModbus.Name = "PanelModbus"
        Me.PanelModbus.Size = New System.Drawing.Size(862, 487)
        Me.PanelModbus.TabIndex = 26
        Me.PanelModbus.Visible = False
        '
        'Splitter2
        '
        Me.Splitter2.BackColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Splitter2.Location = New System.Drawing.Point(174, 197)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(688, 10)
        Me.Splitter2.TabIndex = 25
        Me.Splitter2.TabStop = False
        '
        'Panel7
        '
        Me.Panel7.BackColor = System.Drawing.SystemColors.HighlightText
        Me.Panel7.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel7.Controls.Add(Me.panelComm)
        Me.Panel7.Controls.Add(Me.panelSend)
        Me.Panel7.Controls.Add(Me.panelRec)
        Me.Panel7.Controls.Add(Me.PanelBottom)
        Me.Panel7.Controls.Add(Me.StatusStrip2)
        Me.Panel7.Location = New System.Drawing.Point(215, 216)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(580, 223)
        Me.Panel7.TabIndex = 22
        '
        'panelComm
        '
        Me.panelComm.Controls.Add(Me.txtComEdit)
        Me.panelComm.Controls.Add(Me.labComName)
        Me.panelComm.Location = New System.Drawing.Point(13, 57)
        Me.panelComm.Name = "panelComm"
        Me.panelComm.Size = New System.Drawing.Size(307, 131)
        Me.panelComm.TabIndex = 1
        Me.panelComm.Visible = False
        '
        'txtComEdit
        '
        Me.txtComEdit.Location = New System.Drawing.Point(105, 51)
        Me.txtComEdit.Name = "txtComEdit"
        Me.txtComEdit.Size = New System.Drawing.Size(124, 21)
        Me.txtComEdit.TabIndex = 1
        '
        'labComName
        '
        Me.labComName.AutoSize = True
        Me.labComName.Location = New System.Drawing.Point(24, 54)
        Me.labComName.Name = "labComName"
        Me.labComName.Size = New System.Drawing.Size(23, 12)
        Me.labComName.TabIndex = 0
        Me.labComName.Text = "---"
        '
        'panelSend
        '
        Me.panelSend.Controls.Add(Me.btnSendAdd)
        Me.panelSend.Controls.Add(Me.btnSendDelete)
        Me.panelSend.Controls.Add(Me.labSendGroup)
        Me.panelSend.Controls.Add(Me.Label14)
        Me.panelSend.Controls.Add(Me.txtSendTimer)
        Me.panelSend.Controls.Add(Me.Label11)
        Me.panelSend.Controls.Add(Me.txtSendLen)
        Me.panelSend.Controls.Add(Me.Label7)
        Me.panelSend.Controls.Add(Me.cmbSendTrace)
        Me.panelSend.Controls.Add(Me.Label6)
        Me.panelSend.Controls.Add(Me.txtSendAddr)
        Me.panelSend.Controls.Add(Me.Label5)
        Me.panelSend.Controls.Add(Me.cmbSendType)
        Me.panelSend.Controls.Add(Me.Label4)
        Me.panelSend.Controls.Add(Me.cmbSendFormat)
        Me.panelSend.Controls.Add(Me.Label3)
        Me.panelSend.Controls.Add(Me.txtSendID)
        Me.panelSend.Controls.Add(Me.Label2)
        Me.panelSend.Location = New System.Drawing.Point(48, 23)
        Me.panelSend.Name = "panelSend"
        Me.panelSend.Size = New System.Drawing.Size(522, 183)
        Me.panelSend.TabIndex = 3
        Me.panelSend.Visible = False
        '
        'btnSendAdd
        '
        Me.btnSendAdd.Location = New System.Drawing.Point(402, 49)
        Me.btnSendAdd.Name = "btnSendAdd"
        Me.btnSendAdd.Size = New System.Drawing.Size(75, 23)
        Me.btnSendAdd.TabIndex = 22
        Me.btnSendAdd.Text = "Add"
        Me.btnSendAdd.UseVisualStyleBackColor = True
        '
        'btnSendDelete
        '
        Me.btnSendDelete.Location = New System.Drawing.Point(402, 22)
        Me.btnSendDelete.Name = "btnSendDelete"
        Me.btnSendDelete.Size = New System.Drawing.Size(75, 23)
        Me.btnSendDelete.TabIndex = 21
        Me.btnSendDelete.Text = "Delete"
        Me.btnSendDelete.UseVisualStyleBackColor = True
        '
        'labSendGroup
        '
        Me.labSendGroup.AutoSize = True
        Me.labSendGroup.Location = New System.Drawing.Point(278, 22)
        Me.labSendGroup.Name = "labSendGroup"
        Me.labSendGroup.Size = New System.Drawing.Size(47, 12)
        Me.labSendGroup.TabIndex = 20
        Me.labSendGroup.Text = "Label15"
        Me.labSendGroup.Visible = False
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(227, 86)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(131, 12)
        Me.Label14.TabIndex = 19
        Me.Label14.Text = "(from 0x100 to 0x1FF)"
        '
        'txtSendTimer
        '
        Me.txtSendTimer.Location = New System.Drawing.Point(142, 147)
        Me.txtSendTimer.Name = "txtSendTimer"
        Me.txtSendTimer.Size = New System.Drawing.Size(57, 21)
        Me.txtSendTimer.TabIndex = 13
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(41, 156)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(101, 12)
        Me.Label11.TabIndex = 12
        Me.Label11.Text = "Send Timer (DEC)"
        '
        'txtSendLen
        '
        Me.txtSendLen.Location = New System.Drawing.Point(120, 106)
        Me.txtSendLen.Name = "txtSendLen"
        Me.txtSendLen.Size = New System.Drawing.Size(57, 21)
        Me.txtSendLen.TabIndex = 11
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(41, 110)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(77, 12)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Length(byte)"
        '
        'cmbSendTrace
        '
        Me.cmbSendTrace.FormattingEnabled = True
        Me.cmbSendTrace.Items.AddRange(New Object() {"Trace", "Timer"})
        Me.cmbSendTrace.Location = New System.Drawing.Point(120, 129)
        Me.cmbSendTrace.Name = "cmbSendTrace"
        Me.cmbSendTrace.Size = New System.Drawing.Size(82, 20)
        Me.cmbSendTrace.TabIndex = 9
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(41, 134)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(71, 12)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "Trace/Timer"
        '
        'txtSendAddr
        '
        Me.txtSendAddr.Location = New System.Drawing.Point(166, 83)
        Me.txtSendAddr.Name = "txtSendAddr"
        Me.txtSendAddr.Size = New System.Drawing.Size(50, 21)
        Me.txtSendAddr.TabIndex = 7
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(41, 86)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(125, 12)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Modbus Addr(HEX)  0x"
        '
        'cmbSendType
        '
        Me.cmbSendType.FormattingEnabled = True
        Me.cmbSendType.Items.AddRange(New Object() {"Data", "RTR"})
        Me.cmbSendType.Location = New System.Drawing.Point(124, 62)
        Me.cmbSendType.Name = "cmbSendType"
        Me.cmbSendType.Size = New System.Drawing.Size(82, 20)
        Me.cmbSendType.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(41, 65)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 12)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "Frame Type"
        '
        'cmbSendFormat
        '
        Me.cmbSendFormat.FormattingEnabled = True
        Me.cmbSendFormat.Items.AddRange(New Object() {"Standrand", "Extern"})
        Me.cmbSendFormat.Location = New System.Drawing.Point(124, 40)
        Me.cmbSendFormat.Name = "cmbSendFormat"
        Me.cmbSendFormat.Size = New System.Drawing.Size(82, 20)
        Me.cmbSendFormat.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(41, 45)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 12)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Frame format"
        '
        'txtSendID
        '
        Me.txtSendID.Location = New System.Drawing.Point(135, 13)
        Me.txtSendID.Name = "txtSendID"
        Me.txtSendID.Size = New System.Drawing.Size(89, 21)
        Me.txtSendID.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(41, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(95, 12)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "COB-ID(HEX)  0x"
        '
        'panelRec
        '
        Me.panelRec.Controls.Add(Me.Button1)
        Me.panelRec.Controls.Add(Me.btnRecDelete)
        Me.panelRec.Controls.Add(Me.labRecGroup)
        Me.panelRec.Controls.Add(Me.Label13)
        Me.panelRec.Controls.Add(Me.txtRecLen)
        Me.panelRec.Controls.Add(Me.Label12)
        Me.panelRec.Controls.Add(Me.txtRecAddr)
        Me.panelRec.Controls.Add(Me.Label1)
        Me.panelRec.Controls.Add(Me.cmbRecType)
        Me.panelRec.Controls.Add(Me.Label8)
        Me.panelRec.Controls.Add(Me.cmbRecFormat)
        Me.panelRec.Controls.Add(Me.Label9)
        Me.panelRec.Controls.Add(Me.txtRecID)
        Me.panelRec.Controls.Add(Me.Label10)
        Me.panelRec.Location = New System.Drawing.Point(91, 8)
        Me.panelRec.Name = "panelRec"
        Me.panelRec.Size = New System.Drawing.Size(482, 201)
        Me.panelRec.TabIndex = 2
        Me.panelRec.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(371, 51)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 24
        Me.Button1.Text = "Add"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'btnRecDelete
        '
        Me.btnRecDelete.Location = New System.Drawing.Point(371, 24)
        Me.btnRecDelete.Name = "btnRecDelete"
        Me.btnRecDelete.Size = New System.Drawing.Size(75, 23)
        Me.btnRecDelete.TabIndex = 23
        Me.btnRecDelete.Text = "Delete"
        Me.btnRecDelete.UseVisualStyleBackColor = True
        '
        'labRecGroup
        '
        Me.labRecGroup.AutoSize = True
        Me.labRecGroup.Location = New System.Drawing.Point(269, 21)
        Me.labRecGroup.Name = "labRecGroup"
        Me.labRecGroup.Size = New System.Drawing.Size(47, 12)
        Me.labRecGroup.TabIndex = 19
        Me.labRecGroup.Text = "Label15"
        Me.labRecGroup.Visible = False
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(215, 93)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(119, 12)
        Me.Label13.TabIndex = 18
        Me.Label13.Text = "(from 0x00 to 0xFF)"
        '
        'txtRecLen
        '
        Me.txtRecLen.Location = New System.Drawing.Point(142, 113)
        Me.txtRecLen.Name = "txtRecLen"
        Me.txtRecLen.Size = New System.Drawing.Size(57, 21)
        Me.txtRecLen.TabIndex = 17
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(48, 116)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(77, 12)
        Me.Label12.TabIndex = 16
        Me.Label12.Text = "Length(byte)"
        '
        'txtRecAddr
        '
        Me.txtRecAddr.Location = New System.Drawing.Point(169, 90)
        Me.txtRecAddr.Name = "txtRecAddr"
        Me.txtRecAddr.Size = New System.Drawing.Size(44, 21)
        Me.txtRecAddr.TabIndex = 15
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(48, 93)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(125, 12)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Modbus Addr(HEX)  0x"
        '
        'cmbRecType
        '
        Me.cmbRecType.FormattingEnabled = True
        Me.cmbRecType.Items.AddRange(New Object() {"Data", "RTR"})
        Me.cmbRecType.Location = New System.Drawing.Point(131, 68)
        Me.cmbRecType.Name = "cmbRecType"
        Me.cmbRecType.Size = New System.Drawing.Size(82, 20)
        Me.cmbRecType.TabIndex = 13
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(48, 71)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(65, 12)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "Frame Type"
        '
        'cmbRecFormat
        '
        Me.cmbRecFormat.FormattingEnabled = True
        Me.cmbRecFormat.Items.AddRange(New Object() {"Stand", "Extern"})
        Me.cmbRecFormat.Location = New System.Drawing.Point(131, 46)
        Me.cmbRecFormat.Name = "cmbRecFormat"
        Me.cmbRecFormat.Size = New System.Drawing.Size(82, 20)
        Me.cmbRecFormat.TabIndex = 11
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(48, 51)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(77, 12)
        Me.Label9.TabIndex = 10
        Me.Label9.Text = "Frame format"
        '
        'txtRecID
        '
        Me.txtRecID.Location = New System.Drawing.Point(147, 21)
        Me.txtRecID.Name = "txtRecID"
        Me.txtRecID.Size = New System.Drawing.Size(93, 21)
        Me.txtRecID.TabIndex = 9
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(48, 25)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(101, 12)
        Me.Label10.TabIndex = 8
        Me.Label10.Text = "COB-ID(HEX)   0x"
        '
        'PanelBottom
        '
        Me.PanelBottom.Location = New System.Drawing.Point(28, 36)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Size = New System.Drawing.Size(262, 99)
        Me.PanelBottom.TabIndex = 5
        Me.PanelBottom.Visible = False
        '
        'StatusStrip2
        '
        Me.StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1})
        Me.StatusStrip2.Location = New System.Drawing.Point(0, 197)
        Me.StatusStrip2.Name = "StatusStrip2"
        Me.StatusStrip2.Size = New System.Drawing.Size(576, 22)
        Me.StatusStrip2.TabIndex = 4
        Me.StatusStrip2.Text = "StatusStrip2"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.Control
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(207, 17)
        Me.ToolStripStatusLabel1.Text = "示例科技有限公司   www.vendor.example"
        '
        'PanelModbusTop
        '
        Me.PanelModbusTop.Controls.Add(Me.Panel12)
        Me.PanelModbusTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelModbusTop.Location = New System.Drawing.Point(174, 0)
        Me.PanelModbusTop.Name = "PanelModbusTop"
        Me.PanelModbusTop.Size = New System.Drawing.Size(688, 197)
        Me.PanelModbusTop.TabIndex = 21
        '
        'Panel12
        '
        Me.Panel12.BackColor = System.Drawing.SystemColors.HighlightText
        Me.Panel12.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel12.Controls.Add(Me.ListViewCan2)
        Me.Panel12.Controls.Add(Me.ListViewCan1)
        Me.Panel12.Controls.Add(Me.ListViewSend)
        Me.Panel12.Controls.Add(Me.ListViewComm)
        Me.Panel12.Controls.Add(Me.ListViewRec)
        Me.Panel12.Controls.Add(Me.Panel11)
        Me.Panel12.Location = New System.Drawing.Point(41, 16)
        Me.Panel12.Name = "Panel12"
        Me.Panel12.Size = New System.Drawing.Size(353, 157)
        Me.Panel12.TabIndex = 4
        '
        'ListViewCan2
        '
        Me.ListViewCan2.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.ColumnHeader4})
        Me.ListViewCan2.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.ListViewCan2.FullRowSelect = True
        Me.ListViewCan2.GridLines = True
        Me.ListViewCan2.Location = New System.Drawing.Point(28, 54)
        Me.ListViewCan2.Name = "ListViewCan2"
        Me.ListViewCan2.Size = New System.Drawing.Size(249, 116)
        Me.ListViewCan2.TabIndex = 9
        Me.ListViewCan2.UseCompatibleStateImageBehavior = False
        Me.ListViewCan2.View = System.Windows.Forms.View.Details
        Me.ListViewCan2.Visible = False
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Items"
        Me.ColumnHeader3.Width = 100
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Value"
        Me.ColumnHeader4.Width = 200
        '
        'ListViewCan1
        '
        Me.ListViewCan1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.ListViewCan1.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.ListViewCan1.FullRowSelect = True
        Me.ListViewCan1.GridLines = True
        Me.ListViewCan1.Location = New System.Drawing.Point(13, 73)
        Me.ListViewCan1.Name = "ListViewCan1"
        Me.ListViewCan1.Size = New System.Drawing.Size(249, 116)
        Me.ListViewCan1.TabIndex = 8
        Me.ListViewCan1.UseCompatibleStateImageBehavior = False
        Me.ListViewCan1.View = System.Windows.Forms.View.Details
        Me.ListViewCan1.Visible = False
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Items"
        Me.ColumnHeader1.Width = 100
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Value"
        Me.ColumnHeader2.Width = 200
        '
        'ListViewSend
        '
        Me.ListViewSend.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.mIndex2, Me.cobid2, Me.format2, Me.type2, Me.address2, Me.len2, Me.Trace, Me.timer})
        Me.ListViewSend.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.ListViewSend.FullRowSelect = True
        Me.ListViewSend.GridLines = True
        Me.ListViewSend.Location = New System.Drawing.Point(72, 39)
        Me.ListViewSend.Name = "ListViewSend"
        Me.ListViewSend.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.ListViewSend.Size = New System.Drawing.Size(479, 116)
        Me.ListViewSend.TabIndex = 4
        Me.ListViewSend.UseCompatibleStateImageBehavior = False
        Me.ListViewSend.View = System.Windows.Forms.View.Details
        Me.ListViewSend.Visible = False
        '
        'mIndex2
        '
        Me.mIndex2.Text = "Index"
        Me.mIndex2.Width = 50
        '
        'cobid2
        '
        Me.cobid2.Text = "COB-ID"
        Me.cobid2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.cobid2.Width = 80
        '
        'format2
        '
        Me.format2.Text = "Ext"
        Me.format2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.format2.Width = 40
        '
        'type2
        '
        Me.type2.Text = "RTR"
        Me.type2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.type2.Width = 40
        '
        'address2
        '
        Me.address2.Text = "Address"
        Me.address2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.address2.Width = 80
        '
        'len2
        '
        Me.len2.Text = "Len"
        Me.len2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.len2.Width = 40
        '
        'Trace
        '
        Me.Trace.Text = "Trace/Timer"
        Me.Trace.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.Trace.Width = 100
        '
        'timer
        '
        Me.timer.Text = "SendTimer"
        Me.timer.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.timer.Width = 80
        '
        'ListViewComm
        '
        Me.ListViewComm.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Items, Me.Value})
        Me.ListViewComm.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.ListViewComm.FullRowSelect = True
        Me.ListViewComm.GridLines = True
        Me.ListViewComm.Location = New System.Drawing.Point(54, 54)
        Me.ListViewComm.Name = "ListViewComm"
        Me.ListViewComm.Size = New System.Drawing.Size(249, 116)
        Me.ListViewComm.TabIndex = 5
        Me.ListViewComm.UseCompatibleStateImageBehavior = False
        Me.ListViewComm.View = System.Windows.Forms.View.Details
        Me.ListViewComm.Visible = False
        '
        'Items
        '
        Me.Items.Text = "Items"
        Me.Items.Width = 100
        '
        'Value
        '
        Me.Value.Text = "Value"
        Me.Value.Width = 200
        '
        'ListViewRec
        '
        Me.ListViewRec.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.mIndex, Me.cobid, Me.format, Me.type, Me.address, Me.len})
        Me.ListViewRec.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.ListViewRec.FullRowSelect = True
        Me.ListViewRec.GridLines = True
        Me.ListViewRec.Location = New System.Drawing.Point(98, 31)
        Me.ListViewRec.Name = "ListViewRec"
        Me.ListViewRec.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.ListViewRec.Size = New System.Drawing.Size(362, 116)
        Me.ListViewRec.TabIndex = 6
        Me.ListViewRec.UseCompatibleStateImageBehavior = False
        Me.ListViewRec.View = System.Windows.Forms.View.Details
        Me.ListViewRec.Visible = False
        '
        'mIndex
        '
        Me.mIndex.Text = "Index"
        Me.mIndex.Width = 50
        '
        'cobid
        '
        Me.cobid.Text = "COB-ID"
        Me.cobid.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.cobid.Width = 80
        '
        'format
        '
        Me.format.Text = "Ext"
        Me.format.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.format.Width = 40
        '
        'type
        '
        Me.type.Text = "RTR"
        Me.type.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.type.Width = 40
        '
        'address
        '
        Me.address.Text = "Address"
        Me.address.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.address.Width = 80
        '
        'len
        '
        Me.len.Text = "Len"
        Me.len.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Panel11
        '
        Me.Panel11.BackColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.Panel11.Controls.Add(Me.labItems)
        Me.Panel11.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel11.Location = New System.Drawing.Point(0, 0)
        Me.Panel11.Name = "Panel11"
        Me.Panel11.Size = New System.Drawing.Size(349, 25)
        Me.Panel11.TabIndex = 3
        '
        'labItems
        '
        Me.labItems.AutoSize = True
        Me.labItems.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.labItems.Location = New System.Drawing.Point(17, 8)
        Me.labItems.Name = "labItems"
        Me.labItems.Size = New System.Drawing.Size(21, 14)
        Me.labItems.TabIndex = 0
        Me.labItems.Text = "\\"
        '
        'Splitter1
        '
        Me.Splitter1.BackColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.Splitter1.Location = New System.Drawing.Point(164, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(10, 487)
        Me.Splitter1.TabIndex = 20
        Me.Splitter1.TabStop = False
        '
        'PanelModbusLeft
        '
        Me.PanelModbusLeft.Controls.Add(Me.StatusStrip1)
        Me.PanelModbusLeft.Controls.Add(Me.TreeViewDevices)
        Me.PanelModbusLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.PanelModbusLeft.Location = New System.Drawing.Point(0, 0)
        Me.PanelModbusLeft.Name = "PanelModbusLeft"
        Me.PanelModbusLeft.Size = New System.Drawing.Size(164, 487)
        Me.PanelModbusLeft.TabIndex = 18
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel2})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 465)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(164, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(35, 17)
        Me.ToolStripStatusLabel2.Text = "V2.01"
        '
        'TreeViewDevices
        '
        Me.TreeViewDevices.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeViewDevices.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.TreeViewDevices.Location = New System.Drawing.Point(0, 0)
        Me.TreeViewDevices.Name = "TreeViewDevices"
        Me.TreeViewDevices.Size = New System.Drawing.Size(164, 487)
        Me.TreeViewDevices.TabIndex = 0
        '
        'PanelFirst
        '
        Me.PanelFirst.BackColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.PanelFirst.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PanelFirst.Location = New System.Drawing.Point(53, 234)
        Me.PanelFirst.Name = "PanelFirst"
        Me.PanelFirst.Size = New System.Drawing.Size(193, 197)
        Me.PanelFirst.TabIndex = 27
        '
        'TimerStatus
        '
        Me.TimerStatus.Enabled = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'PanelDownPro
        '
        Me.PanelDownPro.Controls.Add(Me.btnOpenFile)
        Me.PanelDownPro.Controls.Add(Me.labProcess)
        Me.PanelDownPro.Controls.Add(Me.labSn)
        Me.PanelDownPro.Controls.Add(Me.ProgressBar1)
        Me.PanelDownPro.Location = New System.Drawing.Point(221, 182)
        Me.PanelDownPro.Name = "PanelDownPro"
        Me.PanelDownPro.Size = New System.Drawing.Size(469, 257)
        Me.PanelDownPro.TabIndex = 28
        Me.PanelDownPro.Visible = False
        '
        'btnOpenFile
        '
        Me.btnOpenFile.Location = New System.Drawing.Point(46, 92)
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.Size = New System.Drawing.Size(75, 23)
        Me.btnOpenFile.TabIndex = 43
        Me.btnOpenFile.Text = "Open File"
        Me.btnOpenFile.UseVisualStyleBackColor = True
        '
        'labProcess
        '
        Me.labProcess.AutoSize = True
        Me.labProcess.Location = New System.Drawing.Point(348, 129)
        Me.labProcess.Name = "labProcess"
        Me.labProcess.Size = New System.Drawing.Size(17, 12)
        Me.labProcess.TabIndex = 42
        Me.labProcess.Text = "0%"
        '
        'labSn
        '
        Me.labSn.AutoSize = True
        Me.labSn.Location = New System.Drawing.Point(44, 59)
        Me.labSn.Name = "labSn"
        Me.labSn.Size = New System.Drawing.Size(59, 12)
        Me.labSn.TabIndex = 1
        Me.labSn.Text = "DeviceSN:"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(46, 127)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(296, 20)
        Me.ProgressBar1.TabIndex = 0
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.Button2)
        Me.Panel4.Controls.Add(Me.Button4)
        Me.Panel4.Controls.Add(Me.Button3)
        Me.Panel4.Controls.Add(Me.labTest)
        Me.Panel4.Controls.Add(Me.Button6)
        Me.Panel4.Controls.Add(Me.Button5)
        Me.Panel4.Location = New System.Drawing.Point(20, 493)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(522, 200)
        Me.Panel4.TabIndex = 29
        Me.Panel4.Visible = False
        '
        'FrmCANet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(864, 592)
        Me.Controls.Add(Me.PanelDownPro)
        Me.Controls.Add(Me.PanelModbus)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.PanelFirst)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "FrmCANet"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "CANet Config"
        Me.Panel1.ResumeLayout(False)
        Me.PanelModbus.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.panelComm.ResumeLayout(False)
        Me.panelComm.PerformLayout()
        Me.panelSend.ResumeLayout(False)
        Me.panelSend.PerformLayout()
        Me.panelRec.ResumeLayout(False)
        Me.panelRec.PerformLayout()
        Me.StatusStrip2.ResumeLayout(False)
        Me.StatusStrip2.PerformLayout()
        Me.PanelModbusTop.ResumeLayout(False)
        Me.Panel12.ResumeLayout(False)
        Me.Panel11.ResumeLayout(False)
        Me.Panel11.PerformLayout()
        Me.PanelModbusLeft.ResumeLayout(False)
        Me.PanelModbusLeft.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.PanelDownPro.ResumeLayout(False)
        Me.PanelDownPro.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnSaveAs As System.Windows.Forms.Button
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents Panel9 As System.Windows.Forms.Panel
    Friend WithEvents btnDownLoad As System.Windows.Forms.Button
    Friend WithEvents btnUpLoad As System.Windows.Forms.Button
    Friend WithEvents Panel10 As System.Windows.Forms.Panel
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PanelModbus As System.Windows.Forms.Panel
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents Panel7 As System.Windows.Forms.Panel
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents panelRec As System.Windows.Forms.Panel
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnRecDelete As System.Windows.Forms.Button
    Friend WithEvents labRecGroup As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtRecLen As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtRecAddr As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbRecType As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbRecFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtRecID As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents panelSend As System.Windows.Forms.Panel
    Friend WithEvents btnSendAdd As System.Windows.Forms.Button
    Friend WithEvents btnSendDelete As System.Windows.Forms.Button
    Friend WithEvents labSendGroup As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtSendTimer As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtSendLen As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbSendTrace As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtSendAddr As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbSendType As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbSendFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSendID As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents panelComm As System.Windows.Forms.Panel
    Friend WithEvents txtComEdit As System.Windows.Forms.TextBox
    Friend WithEvents labComName As System.Windows.Forms.Label
    Friend WithEvents PanelModbusTop As System.Windows.Forms.Panel
    Friend WithEvents Panel12 As System.Windows.Forms.Panel
    Friend WithEvents ListViewSend As System.Windows.Forms.ListView
    Friend WithEvents mIndex2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cobid2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents format2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents type2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents address2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents len2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Trace As System.Windows.Forms.ColumnHeader
    Friend WithEvents timer As System.Windows.Forms.ColumnHeader
    Friend WithEvents ListViewComm As System.Windows.Forms.ListView
    Friend WithEvents Items As System.Windows.Forms.ColumnHeader
    Friend WithEvents Value As System.Windows.Forms.ColumnHeader
    Friend WithEvents ListViewRec As System.Windows.Forms.ListView
    Friend WithEvents mIndex As System.Windows.Forms.ColumnHeader
    Friend WithEvents cobid As System.Windows.Forms.ColumnHeader
    Friend WithEvents format As System.Windows.Forms.ColumnHeader
    Friend WithEvents type As System.Windows.Forms.ColumnHeader
    Friend WithEvents address As System.Windows.Forms.ColumnHeader
    Friend WithEvents len As System.Windows.Forms.ColumnHeader
    Friend WithEvents Panel11 As System.Windows.Forms.Panel
    Friend WithEvents labItems As System.Windows.Forms.Label
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents PanelModbusLeft As System.Windows.Forms.Panel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents TreeViewDevices As System.Windows.Forms.TreeView
    Friend WithEvents PanelFirst As System.Windows.Forms.Panel
    Friend WithEvents ListViewCan1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents PanelBottom As System.Windows.Forms.Panel
    Friend WithEvents ListViewCan2 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents TimerStatus As System.Windows.Forms.Timer
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents labTest As System.Windows.Forms.Label
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents PanelDownPro As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents labSn As System.Windows.Forms.Label
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents labProcess As System.Windows.Forms.Label
    Friend WithEvents btnOpenFile As System.Windows.Forms.Button
    Friend WithEvents btnDownApp As System.Windows.Forms.Button
    Friend WithEvents Panel5 As System.Windows.Forms.Panel

End Class
