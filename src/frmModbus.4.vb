' Runs the configuration exchange with a connected CAN/Modbus module over the mTcp socket. The
' upload button asks the module for three configuration blocks and decodes each reply into one of
' three list views. The user then edits rows through editor controls, and the download button
' sends the lists back. Requests and waits share the form's RecOK flag: a request clears it, then
' a polling loop sleeps and pumps messages until RecOK turns true or four seconds pass. A timeout
' closes the socket and clears isConnect, which the state timer turns into disabled transfer
' buttons; the tree view chooses which list-and-panel pair fills the area.
Imports System.Net.Sockets

Partial Public Class frmModbus
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Each connection attempt starts with an empty device tree and the first device type
    ''' preselected in dlgConnect. ConnectDevice runs only when the dialog closes with OK, and it
    ''' uses the address that the dialog exposes as ipAddress.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        TreeViewDevices.Nodes.Clear()            'Clear Device list
        dlgConnect.cmbDeviceType.SelectedIndex = 0
        If dlgConnect.ShowDialog = Windows.Forms.DialogResult.OK Then    'connect success
            ConnectDevice(dlgConnect.ipAddress)

        End If
    End Sub


    ''' <summary>
    ''' Mirrors isConnect into the buttons on each tick. When SendUploadComm or Wait times out and
    ''' clears isConnect, both transfer buttons are disabled at the next tick and stay disabled
    ''' until isConnect is true again.
    ''' </summary>
    Private Sub TimerState_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerState.Tick
        If isConnect Then
            btnUpLoad.Enabled = True
            btnDownLoad.Enabled = True
        Else
            btnUpLoad.Enabled = False
            btnDownLoad.Enabled = False

        End If
    End Sub

    ''' <summary>
    ''' The node text is matched exactly, including the spelling "Recieve CAN". Each branch shows
    ''' one list view and one panel, hides the other two of each, and docks the shown pair to fill.
    ''' Any other node text only updates labItems and leaves the layout as it was.
    ''' </summary>
    Private Sub TreeViewDevices_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewDevices.AfterSelect

        labItems.Text = e.Node.Text
        Select Case e.Node.Text
            Case "Communication Setting"

                ListViewComm.Visible = True
                ListViewComm.Dock = DockStyle.Fill
                ListViewRec.Visible = False
                ListViewSend.Visible = False

                panelComm.Visible = True
                panelRec.Visible = False
                panelSend.Visible = False
                panelComm.Dock = DockStyle.Fill     'dock all to TreeViewpanel

            Case "Recieve CAN"
                ListViewComm.Visible = False
                ListViewRec.Visible = True
                ListViewSend.Visible = False
                ListViewRec.Dock = DockStyle.Fill

                panelComm.Visible = False
                panelRec.Visible = True
                panelSend.Visible = False
                panelRec.Dock = DockStyle.Fill

            Case "Transmit CAN"
                ListViewComm.Visible = False
                ListViewRec.Visible = False
                ListViewSend.Visible = True
                ListViewSend.Dock = DockStyle.Fill

                panelComm.Visible = False
                panelRec.Visible = False
                panelSend.Visible = True
                panelSend.Dock = DockStyle.Fill
        End Select
    End Sub

    Private Sub panelComm_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelComm.Paint

    End Sub

    Private Sub ListViewComm_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewComm.SelectedIndexChanged

        ' Only a single selected row fills the editor. With several, the editor's change handler
        ' would copy the first row's value into the others.
        If ListViewComm.SelectedItems.Count <> 1 Then Exit Sub
        ' The loop runs once here. Setting txtComEdit.Text raises txtComEdit_TextChanged, which
        ' writes the same text back to this row; because old and new text match, the row is not
        ' painted with UpdateColor.
        For Each item As ListViewItem In ListViewComm.SelectedItems
            labComName.Text = item.SubItems(0).Text
            txtComEdit.Text = item.SubItems(1).Text
        Next
    End Sub

    ''' <summary>
    ''' Sends one configuration read request and then blocks, while pumping UI messages, until the
    ''' reply is flagged or four seconds pass. com is the subcommand byte: btnUpLoad_Click passes 1,
    ''' 2 and 3, and doWithUpload later matches them in byte 12 of the reply. Returns True on a
    ''' reply; on a timeout it closes the socket, clears isConnect and shows a message before
    ''' returning False.
    ''' </summary>
    Public Function SendUploadComm(ByVal com As Byte) As Boolean
        Dim mTimer As System.TimeSpan
        ' New Byte(100) gives 101 zeroed bytes, of which only the first 13 are filled and sent.
        Dim CommandBuffer1 As Byte() = New Byte(100) {}
        Dim nowTime As DateTime

        CommandBuffer1(0) = &H43        'C
        CommandBuffer1(1) = &H4F        'O
        CommandBuffer1(2) = &H4E        'N
        CommandBuffer1(3) = &H46        'F
        CommandBuffer1(4) = &H49        'I
        CommandBuffer1(5) = &H47        'G
        CommandBuffer1(6) = &H5F        '_
        CommandBuffer1(7) = &H47        'G
        CommandBuffer1(8) = &H45        'E
        CommandBuffer1(9) = &H54        'T
        ' Bytes 10 and 11 hold a length, high byte first. The request carries none, so both are
        ' zero and the subcommand byte follows directly at index 12.
        CommandBuffer1(10) = &H0        'Len=0 Hi
        CommandBuffer1(11) = &H0        'Len=0 Lo
        CommandBuffer1(12) = com
        ' Sends offsets 0 through 12: ten header bytes, two length bytes and the subcommand.
        SendData(CommandBuffer1, 0, 13)
        '----------------------------------------
        '开始等待返回命令
        RecOK = False          '未收到返回命令
        ' Elapsed time is measured from here with the wall clock, so the four-second limit also
        ' counts the sleeps and the time spent in handlers run by DoEvents.
        nowTime = Now()
        Do
            System.Threading.Thread.Sleep(9)         '因为本程序为单线程，所以要加这个，不然收不到消息
            Application.DoEvents()                  '强制系统处理消息，否则不会刷新画面

            mTimer = Now() - nowTime
            ' RecOK is tested before the timeout, so a reply flagged during the last DoEvents
            ' still wins even if the limit has just been passed.
            If RecOK Then Exit Do
            If mTimer.TotalMilliseconds > 4000 Then            '超过4S，则认为超时
                ' Closing the socket and clearing isConnect ends the session, and TimerState_Tick
                ' then disables both transfer buttons.
                mTcp.Client.Close()
                isConnect = False
                MsgBox("Upload Device Param Fault!")
                Return False
            End If
        Loop
        Return True

    End Function


    ''' <summary>
    ''' Reads the three configuration blocks in a fixed order, subcommand 1, then 2, then 3. Each
    ''' reply is decoded with doWithUpload as soon as it is flagged, before the next request is
    ''' sent. If any request times out the sequence stops there: lists already filled keep their new
    ''' contents, and no success message is shown.
    ''' </summary>
    Private Sub btnUpLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpLoad.Click


        If Not SendUploadComm(1) Then       'EtherCAN1
            Exit Sub
        End If
        doWithUpload()                      '处理上传过来的结果
        If Not SendUploadComm(2) Then       'EtherCAN2
            Exit Sub
        End If
        doWithUpload()                      '处理上传过来的结果
        If Not SendUploadComm(3) Then       'EtherCAN3
            Exit Sub
        End If
        doWithUpload()                      '处理上传过来的结果

        MsgBox("UpLoad Data Success!")


    End Sub
    '-----------------------------------
    '判断后续要显示的内容
    '00000001 communication,
    '00000010  =2  MODBUS Recieve
    '00000011 =3   MODBUS Send
    Public Sub doWithUpload()

        ' Decodes the reply held in readBuffer. The first ten bytes, read as characters, must form
        ' "CONFIG_ACK", or nothing changes; byte 12 then selects the block. Subcommand 1 fills the
        ' four ListViewComm rows from tagged fields. Subcommand 2 passes the entry count in byte
        ' 14 and the entries from byte 15 to MapValueToRec, and 3 does the same with
        ' MapValueToSend. Other subcommands are ignored.
        Dim readIndex As Integer

        '判断后续要显示的内容
        '       00000001 ModBus通讯,
        '       00000010  =2  MODBUS 配置
        '       00000011 =3   MODBUS 发送数据
        Dim J, K As Integer
        Dim mIP As String
        Dim mID1 As String
        Dim mID2 As String
        Dim A As Long
        Dim mChar As String
        Dim mReadIndex As Short             '读缓冲指针

        mChar = ""                          '读缓冲区中的命令头
        ' Chr turns each of bytes 0 to 9 into one character; bytes 10 and 11 are not examined.
        For mReadIndex = 0 To 9
            mChar = mChar & Chr(readBuffer(mReadIndex))
        Next
        readIndex = 0

        mIP = ""

        mID1 = ""
        mID2 = ""
        A = 0               '通用变量

        If mChar = "CONFIG_ACK" Then     '是CAN模块返回上传的内容

            Select Case readBuffer(12)    'Subcommand

                '---------------------------------------------
                Case &H1                'COMMON

                    Call newListViewComm()          'add 4 rows
                    ' readIndex starts one byte before the first field, because the loop
                    ' increments before reading; the first tag is therefore read from byte 14.
                    ' Each branch leaves readIndex on the last byte it used.
                    readIndex = 13                  'start from 13

                    ' Scans field by field. A byte 5 introduces a field whose next byte picks the
                    ' row, while any other byte is stepped over alone, and so is an unknown subtag
                    ' after a 5. The loop ends only after subtag 6 is read, so fields 3, 4 and 5
                    ' may come in any order before it, and bytes after it are not read.
                    Do Until False

                        readIndex = readIndex + 1
                        Select Case readBuffer(readIndex)
                            Case 5
                                readIndex = readIndex + 1
                                Select Case readBuffer(readIndex)
                                    Case 3
                                        readIndex = readIndex + 1
                                        ' Str puts a leading space before each non-negative
                                        ' number, so bytes 192, 168, 1, 10 show as " 192. 168. 1.
                                        ' 10". Adding 3 then leaves readIndex on the fourth byte.
                                        mIP = Str(readBuffer(readIndex)) & "." & Str(readBuffer(readIndex + 1)) & "." & Str(readBuffer(readIndex + 2)) & "." & Str(readBuffer(readIndex + 3))
                                        readIndex = readIndex + 3
                                        ListViewComm.Items(0).SubItems(1).Text = mIP
                                    Case 4
                                        readIndex = readIndex + 1
                                        mID1 = Str(readBuffer(readIndex)) & "." & Str(readBuffer(readIndex + 1)) & "." & Str(readBuffer(readIndex + 2)) & "." & Str(readBuffer(readIndex + 3))
                                        readIndex = readIndex + 3
                                        ListViewComm.Items(1).SubItems(1).Text = mID1
                                    Case 5
                                        readIndex = readIndex + 1
                                        mID2 = Str(readBuffer(readIndex)) & "." & Str(readBuffer(readIndex + 1)) & "." & Str(readBuffer(readIndex + 2)) & "." & Str(readBuffer(readIndex + 3))
                                        readIndex = readIndex + 3
                                        ListViewComm.Items(2).SubItems(1).Text = mID2
                                    Case 6
                                        readIndex = readIndex + 1                  '指向高地址
                                        ' The four bytes are little-endian, so the highest-order
                                        ' byte at readIndex+3 is taken first. For hex bytes 80 25
                                        ' 00 00, A = &H2580 = 9600. A is Long, so even four FF
                                        ' bytes give 4294967295 without overflow.
                                        A = readBuffer(readIndex + 3)
                                        A = A * 256 + readBuffer(readIndex + 2)
                                        A = A * 256 + readBuffer(readIndex + 1)
                                        A = A * 256 + readBuffer(readIndex)
                                        readIndex = readIndex + 3
                                        ListViewComm.Items(3).SubItems(1).Text = A.ToString
                                        Exit Do
                                End Select
                        End Select
                    Loop


                Case &H2
                    '管理
                    K = readBuffer(14)
                    ' K entries start at byte 15, and MapValueToRec reads 8 bytes per entry, so
                    ' they span bytes 15 to 14+8K.
                    MapValueToRec(K, readBuffer, 15)        '把Buffer中的数据映射到画面上

                Case &H3
                    J = readBuffer(14)
                    ' Same layout, but with 11-byte entries for ListViewSend, so J entries span
                    ' bytes 15 to 14+11J.
                    MapValueToSend(J, readBuffer, 15)   '把Buffer中的数据映射到画面上

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds ListViewRec from mLen entries of 8 bytes starting at rbuf(start): a 4-byte CAN ID,
    ''' then Format, Type, Addr and Len. Each row gets its number i1+1 as text plus five subitems in
    ''' that order, which ListViewRec_SelectedIndexChanged reads back as columns 1 to 5. The return
    ''' value is the untrimmed Str text of the last entry's Len, or "" when mLen is 0.
    ''' </summary>
    Function MapValueToRec(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Int16) As String
        Dim mChar As String

        Dim i As Integer
        Dim t1 As String

        '--------------------------
        mChar = ""
        i = start       '指向帧头
        t1 = ""
        Call ListViewRec.Items.Clear()
        '------------------------------
        For i1 = 0 To mLen - 1 Step 1
            ListViewRec.Items.Add((i1 + 1).ToString)

            mChar = ""
            'Can ID
            t1 = myHex(rbuf(i + 3)) '高地址 &H10
            If Not (t1 = "00" And mChar = "") Then mChar = mChar + t1
            t1 = myHex(rbuf(i + 2)) '高地址 &H10
            If Not (t1 = "00" And mChar = "") Then mChar = mChar + t1
            t1 = myHex(rbuf(i + 1))      '中间Bit1~Bit8
            If Not (t1 = "00" And mChar = "") Then mChar = mChar + t1
            mChar = mChar + myHex(rbuf(i))      '最低Bit0~Bit3
            ' After the ID, i advances one byte per field, so each entry ends with i on the next
            ' entry's first byte.
            i = i + 4                                   '指向Format   Note: 1: Extended ID(29bit) 0: Standard ID(11bit)
            ListViewRec.Items(i1).SubItems.Add(Trim(mChar))

            'Format
            mChar = Str(rbuf(i))
            ListViewRec.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向Type   FF:ALL 00: Single Note: 1: Extended ID(29bit) 0: Standard ID(11bit)

            'Type
            mChar = Str(rbuf(i))
            ListViewRec.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向ModBus Addr
            'Addr
            mChar = myHex(rbuf(i))
            ListViewRec.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向 Len
            'Len
            mChar = Str(rbuf(i))
            ListViewRec.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向 转换的SendID

        Next

        Return mChar

    End Function

    ''' <summary>
    ''' Each transmit entry is 11 bytes: a 4-byte CAN ID, then Format, Type, MCUAdder, Len and
    ''' Trace, and a 2-byte time. It returns the time text of the last entry, or "" when mLen is 0.
    ''' </summary>
    Function MapValueToSend(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Int16) As String
        Dim mChar As String
        Dim i As Integer

        Dim t1 As String
        '--------------------------
        mChar = ""
        i = start       '指向帧头
        t1 = ""
        Call ListViewSend.Items.Clear()

        For i1 = 0 To mLen - 1 Step 1
            ListViewSend.Items.Add((i1 + 1).ToString)

            mChar = ""
            'Can ID
            t1 = myHex(rbuf(i + 3)) '高地址 &H10
            If Not (t1 = "00" And mChar = "") Then mChar = mChar + t1
            t1 = myHex(rbuf(i + 2)) '高地址 &H10
            If Not (t1 = "00" And mChar = "") Then mChar = mChar + t1
            t1 = myHex(rbuf(i + 1))      '中间Bit1~Bit8
            If Not (t1 = "00" And mChar = "") Then mChar = mChar + t1
            mChar = mChar + myHex(rbuf(i))      '最低Bit0~Bit3
            i = i + 4                                   '指向Format   Note: 1: Extended ID(29bit) 0: Standard ID(11bit)
            ListViewSend.Items(i1).SubItems.Add(Trim(mChar))

            'Format
            mChar = Str(rbuf(i))
            ListViewSend.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向Type   FF:ALL 00: Single Note: 1: Extended ID(29bit) 0: Standard ID(11bit)

            'Type
            mChar = Str(rbuf(i))
            ListViewSend.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向 MCUAdder
            'MCUAdder
            mChar = "1" + myHex(rbuf(i))
            ListViewSend.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向 Len
            'len
            mChar = Str(rbuf(i))
            ListViewSend.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向 Trace
            'Trace
            mChar = Str(rbuf(i))
            ListViewSend.Items(i1).SubItems.Add(Trim(mChar))
            i = i + 1                                   '指向 time
            'time
            mChar = Str(rbuf(i + 1) * &H100 + rbuf(i))
            ListViewSend.Items(i1).SubItems.Add(Trim(mChar))
            ' Two time bytes bring the entry to 11 bytes and leave i on the next entry's CAN ID.
            i = i + 2                                   '指向 下一个MccuAddr

        Next
        Return mChar

    End Function


    Private Sub ListViewSend_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewSend.SelectedIndexChanged
        ' Filling the editors raises their change events, which write the same values back to every
        ' selected row. Because those handlers compare old and new text, just selecting a row does
        ' not mark it, and only a single selected row fills the editors, so that the first row's
        ' values are not copied into the others.
        If ListViewSend.SelectedItems.Count <> 1 Then Exit Sub
        For Each item As ListViewItem In ListViewSend.SelectedItems
            labSendGroup.Text = item.SubItems(0).Text
            txtSendID.Text = item.SubItems(1).Text
            ' SelectedIndex takes the column text through implicit conversion. The decimal text
            ' written by MapValueToSend or by cmbSendFormat_SelectedIndexChanged converts back to
            ' the same index, while text that is not a whole number cannot be converted.
            cmbSendFormat.SelectedIndex = item.SubItems(2).Text
            cmbSendType.SelectedIndex = item.SubItems(3).Text
            ' Address text goes to the box unchanged, so for transmit rows it still carries the
            ' "1" prefix added in MapValueToSend.
            txtSendAddr.Text = item.SubItems(4).Text
            txtSendLen.Text = item.SubItems(5).Text
            cmbSendTrace.SelectedIndex = item.SubItems(6).Text
            txtSendTimer.Text = item.SubItems(7).Text

        Next

    End Sub

    ''' <summary>
    ''' Works like the Send handler: only a single selected row fills the editors. The refilled
    ''' values equal the row's own, so the Rec change handlers leave the row unmarked and copy
    ''' nothing into other rows.
    ''' </summary>
    Private Sub ListViewRec_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewRec.SelectedIndexChanged
        If ListViewRec.SelectedItems.Count <> 1 Then Exit Sub
        For Each item As ListViewItem In ListViewRec.SelectedItems
            labRecGroup.Text = item.SubItems(0).Text
            txtRecID.Text = item.SubItems(1).Text
            cmbRecFormat.SelectedIndex = item.SubItems(2).Text
            cmbRecType.SelectedIndex = item.SubItems(3).Text
            txtRecAddr.Text = item.SubItems(4).Text
            txtRecLen.Text = item.SubItems(5).Text

        Next

    End Sub
    ''' <summary>
    ''' Each editor handler writes its value into its own column of every selected row, so with
    ''' several rows selected one edit sets them all. A row is painted with UpdateColor only when
    ''' its text actually changes.
    ''' </summary>
    Private Sub txtSendID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendID.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewSend.SelectedItems
            str = Item.SubItems(1).Text
            Item.SubItems(1).Text = txtSendID.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(1).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    ''' <summary>
    ''' SelectedIndex is stored as its decimal text, the form that ListViewSend_SelectedIndexChanged
    ''' converts back. A combo with no selection stores "-1".
    ''' </summary>
    Private Sub cmbSendFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendFormat.SelectedIndexChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewSend.SelectedItems
            str = Item.SubItems(2).Text
            Item.SubItems(2).Text = cmbSendFormat.SelectedIndex

            'any modifications,Change BackColor
            If str <> Item.SubItems(2).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub cmbSendType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendType.SelectedIndexChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewSend.SelectedItems
            str = Item.SubItems(3).Text
            Item.SubItems(3).Text = cmbSendType.SelectedIndex

            'any modifications,Change BackColor
            If str <> Item.SubItems(3).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub txtSendAddr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendAddr.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewSend.SelectedItems
            str = Item.SubItems(4).Text
            Item.SubItems(4).Text = txtSendAddr.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(4).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub txtSendLen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendLen.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewSend.SelectedItems
            str = Item.SubItems(5).Text
            Item.SubItems(5).Text = txtSendLen.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(5).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub cmbSendTrace_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendTrace.SelectedIndexChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewSend.SelectedItems
            str = Item.SubItems(6).Text
            Item.SubItems(6).Text = cmbSendTrace.SelectedIndex

            'any modifications,Change BackColor
            If str <> Item.SubItems(6).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub txtSendTimer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendTimer.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewSend.SelectedItems
            str = Item.SubItems(7).Text
            Item.SubItems(7).Text = txtSendTimer.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(7).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    ''' <summary>
    ''' The Rec editors follow the same pattern on the selected rows of ListViewRec, using columns 1
    ''' to 5.
    ''' </summary>
    Private Sub txtRecID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecID.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewRec.SelectedItems
            str = Item.SubItems(1).Text
            Item.SubItems(1).Text = txtRecID.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(1).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    ''' <summary>
    ''' As with the Send combos, the index is stored as decimal text, and "-1" is stored when
    ''' nothing is selected.
    ''' </summary>
    Private Sub cmbRecFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRecFormat.SelectedIndexChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewRec.SelectedItems
            str = Item.SubItems(2).Text
            Item.SubItems(2).Text = cmbRecFormat.SelectedIndex

            'any modifications,Change BackColor
            If str <> Item.SubItems(2).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub cmbRecType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRecType.SelectedIndexChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewRec.SelectedItems
            str = Item.SubItems(3).Text
            Item.SubItems(3).Text = cmbRecType.SelectedIndex

            'any modifications,Change BackColor
            If str <> Item.SubItems(3).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub txtRecAddr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecAddr.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewRec.SelectedItems
            str = Item.SubItems(4).Text
            Item.SubItems(4).Text = txtRecAddr.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(4).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub
    Private Sub txtRecLen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecLen.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewRec.SelectedItems
            str = Item.SubItems(5).Text
            Item.SubItems(5).Text = txtRecLen.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(5).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub

    ''' <summary>
    ''' Writes into column 1 of the selected ListViewComm rows, the value column that doWithUpload
    ''' fills for subcommand 1.
    ''' </summary>
    Private Sub txtComEdit_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtComEdit.TextChanged
        Dim str As String
        For Each Item As ListViewItem In ListViewComm.SelectedItems
            str = Item.SubItems(1).Text
            Item.SubItems(1).Text = txtComEdit.Text

            'any modifications,Change BackColor
            If str <> Item.SubItems(1).Text Then
                Item.BackColor = UpdateColor
            End If

        Next
    End Sub

    ''' <summary>
    ''' Same poll as in SendUploadComm, with the timeout message passed in as V. The caller must
    ''' clear RecOK first, since a value left true from an earlier exchange would end the wait at
    ''' once.
    ''' </summary>
    Function Wait(ByVal V As String) As Boolean
        Dim mTimer As System.TimeSpan
        Dim nowTime As DateTime
        nowTime = Now()
        Do
            System.Threading.Thread.Sleep(9)         '因为本程序为单线程，所以要加这个，不然收不到消息
            Application.DoEvents()                  '强制系统处理消息，否则不会刷新画面
            mTimer = Now() - nowTime

            If RecOK = True Then
                Exit Do
            End If
            If mTimer.TotalMilliseconds > 4000 Then            '超过4S，则认为超时
                mTcp.Client.Close()
                isConnect = False
                MsgBox(V)
                Return False
            End If

        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends the edited tables in a fixed order: receive table, then transmit table, then
    ''' communication settings, each followed by a wait for the module's reply. An empty list view
    ''' skips its table, while the settings are always sent last. A timeout in any wait stops the
    ''' sequence with its own numbered message; tables already sent are not undone, and no success
    ''' message appears.
    ''' </summary>
    Private Sub btnDownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownLoad.Click
        If ListViewRec.Items.Count > 0 Then      ' ListViewRec

            ' This freezes the UI for one second before each table is sent.
            System.Threading.Thread.Sleep(1000)           '延时,等待上一次的通讯完毕s
            DownLoadRec()       '下载Can Rec 2013-1-16
            ' RecOK is cleared after the send call and before Wait, which returns True as soon as
            ' it sees the flag set.
            RecOK = False       '未收到返回命令
            If Wait("Download Data Fault..2") = False Then Exit Sub

        End If
        If ListViewSend.Items.Count > 0 Then      ' ListViewSend

            System.Threading.Thread.Sleep(1000)           '延时,等待上一次的通讯完毕s
            DownLoadSend()      '下载Can Send 2013-1-16
            '----------------------------------------
            '开始等待返回命令
            RecOK = False       '未收到返回命令
            If Wait("Download Data Fault..3") = False Then Exit Sub
        End If

        DownLoadCom()       '下载Com 2013-1-16
        '开始等待返回命令
        RecOK = False       '未收到返回命令
        If Wait("Download Data Fault..1") = False Then Exit Sub

        MsgBox("Download data Success!")
    End Sub

End Class
