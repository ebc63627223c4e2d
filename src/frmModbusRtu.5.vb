' Converts CAN mapping tables between comma-separated text lines and packed byte records, and
' drives a serial configuration exchange with the device. getMode and getVer send fixed 13-byte
' frames and poll the shared inBuf and inBufIndex for a matching reply. ConnectDevice uses those
' answers to pick which settings panel to show. Upload sends three CONFIG requests in turn; after
' each one doWithUpload decodes readBuffer into the Comm, Rec and Send list views. The selection
' handlers copy a selected row into the editor controls, and txtSendID_TextChanged writes an
' edited ID back to the row and marks it.
Option Strict Off
Option Explicit On
Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form
#Region "数据结构转换"

    ''' <summary>
    ''' Packs up to 32 text lines of seven comma fields each into mBuf from index start: one count
    ''' byte, then 11 bytes per line. It returns the number of bytes written, or 0 when the text is
    ''' rejected; a 0 can still leave earlier bytes of mBuf changed. MapValueToStr2 writes text in
    ''' the layout this method reads.
    ''' </summary>
    Function GetMapValue2(ByVal strTemp As String, ByRef mBuf() As Byte, ByVal start As Short) As Object
        Dim msg() As String
        Dim i As Integer, ix As Integer
        Dim iCount As UInteger
        Dim arrpath() As String
        Dim sLen As Integer
        ix = start
        ' Line breaks at the end of the text are dropped, so it does not end in an empty line.
        msg = strTemp.TrimEnd(vbCr, vbLf).Split(vbLf)
        sLen = msg.Length
        ' More than 32 lines is refused before anything is written.
        If msg.Length > 32 Then
            Return 0
        End If

        ' byte terdepan buat jumlah data
        mBuf(ix) = CType(msg.Length, Byte)
        Try
            ' A blank line makes Substring throw, and the Catch turns that into a 0 result.
            For i = 0 To msg.Length - 1
                'kill carriage return(at The End Of Each Line)
                If msg(i).Substring(msg(i).Length - 1) = vbCr Then
                    msg(i) = msg(i).Substring(0, msg(i).Length - 1)
                End If
            Next

            ix = ix + 1
            ' lanjutan byte buat menulis n mengubah data ke byte
            For i = 0 To sLen - 1
                ' Each line must be longer than 10 characters and hold exactly seven fields. One
                ' bad line rejects the whole text.
                If msg(i).Length > 10 Then
                    arrpath = msg(i).Split(",")
                    If arrpath.Length = 7 Then
                        ' Field 0 is a hex ID stored little-endian in four bytes. For example,
                        ' "1A2" becomes 0x000001A2 and is written as A2 01 00 00.
                        iCount = Convert.ToUInt32(arrpath(0), 16)
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        iCount = iCount \ 256
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        iCount = iCount \ 256
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        iCount = iCount \ 256
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        ' Fields 1, 2, 4 and 5 are decimal, read with Val, and only their low byte
                        ' is kept; "300" stores 44.
                        iCount = CUInt(Val(arrpath(1)))
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        iCount = CUInt(Val(arrpath(2)))
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1

                        ' Field 3 is hex, and 256 is taken off so that text "123" stores byte 23
                        ' hex.
                        iCount = Convert.ToUInt16(arrpath(3), 16)
                        iCount = iCount - 256
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        iCount = CUInt(Val(arrpath(4)))
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1

                        iCount = CUInt(Val(arrpath(5)))
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        ' Field 6 is decimal and stored as two little-endian bytes; "1000" gives
                        ' E8 03.
                        iCount = CUInt(Val(arrpath(6)))
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                        iCount = iCount \ 256
                        mBuf(ix) = CByte(iCount Mod 256)
                        ix = ix + 1
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If
            Next
        Catch ee As Exception
            GetMapValue2 = 0
            Return GetMapValue2
        End Try
        ' The count is 1 + 11 per line, so two lines return 23.
        GetMapValue2 = ix - start

        Return GetMapValue2
    End Function
    ''' <summary>
    ''' Turns mLen 11-byte records starting at rbuf(start) back into text lines, one per record, in
    ''' the layout GetMapValue2 reads. The caller passes start past any count byte.
    ''' </summary>
    Function MapValueToStr2(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim i As Integer, ix As Integer, idStart As Integer
        Dim sc As String

        MapValueToStr2 = ""
        ix = start
        sc = ""
        For i = 0 To mLen - 1
            ' idStart marks where this record's text begins, so the zero-skipping checks below
            ' only look at this record's ID.
            idStart = MapValueToStr2.Length
            sc = myHex(rbuf(ix + 3))
            ' Leading upper ID bytes whose text is "00" are left out. The byte at ix is always
            ' written.
            If sc <> "00" Or MapValueToStr2.Length > idStart Then
                MapValueToStr2 = MapValueToStr2 & sc
            End If

            sc = myHex(rbuf(ix + 2))
            If sc <> "00" Or MapValueToStr2.Length > idStart Then
                MapValueToStr2 = MapValueToStr2 & sc
            End If

            sc = myHex(rbuf(ix + 1))
            If sc <> "00" Or MapValueToStr2.Length > idStart Then
                MapValueToStr2 = MapValueToStr2 & sc
            End If
            MapValueToStr2 = MapValueToStr2 & myHex(rbuf(ix)) & ","
            ix = ix + 4

            ' Str puts a leading space before these decimal values; Val ignores it when
            ' GetMapValue2 reads the text back.
            MapValueToStr2 = MapValueToStr2 & Str(rbuf(ix)) & ","
            ix = ix + 1

            MapValueToStr2 = MapValueToStr2 & Str(rbuf(ix)) & ","
            ix = ix + 1

            ' Field 3 is hex with 256 added, as GetMapValue2 reads it.
            MapValueToStr2 = MapValueToStr2 & "1" & myHex(rbuf(ix)) & ","
            ix = ix + 1

            MapValueToStr2 = MapValueToStr2 & Str(rbuf(ix)) & ","
            ix = ix + 1

            MapValueToStr2 = MapValueToStr2 & Str(rbuf(ix)) & ","
            ix = ix + 1

            ' Two little-endian bytes are read as one value; E8 03 gives 1000.
            MapValueToStr2 = MapValueToStr2 & Str(CInt(rbuf(ix + 1)) * 256 + CInt(rbuf(ix)))
            ' No line break follows the last record, so the text has the same shape as
            ' GetMapValue2's trimmed input.
            If i < mLen - 1 Then
                MapValueToStr2 = MapValueToStr2 & vbCrLf
            End If
            ix = ix + 2
        Next
    End Function
    ''' <summary>
    ''' Rebuilds the five settings rows, each with a blank value sub-item so SubItems(1) always
    ''' exists. doWithUpload writes values by row index, so this order must stay: 0 baud, 1 parity,
    ''' 2 byte size, 3 stop bits, 4 CAN rate.
    ''' </summary>
    Sub newListViewComm()
        ListViewComm.Items.Clear()

        ListViewComm.Items.Add("RS233/485 Baud", "RS233/485 Baud", 0)
        ListViewComm.Items("RS233/485 Baud").SubItems.Add(" ")

        ListViewComm.Items.Add("Parity", "Parity", 0)
        ListViewComm.Items("Parity").SubItems.Add(" ")

        ListViewComm.Items.Add("ByteSize", "ByteSize", 0)
        ListViewComm.Items("ByteSize").SubItems.Add(" ")

        ListViewComm.Items.Add("StopBits", "StopBits", 0)
        ListViewComm.Items("StopBits").SubItems.Add(" ")

        ListViewComm.Items.Add("CAN Baudrate", "CAN Baudrate", 0)
        ListViewComm.Items("CAN Baudrate").SubItems.Add(" ")

    End Sub
    ''' <summary>
    ''' Sends a 13-byte query with 20 in byte 5 and returns byte 6 of the reply. It returns 0 when
    ''' no matching reply arrives, so callers treat 0 as "no answer".
    ''' </summary>
    Public Function getMode() As Short
        Dim mBuf(12) As Byte
        mBuf(0) = &H10
        mBuf(1) = 0
        mBuf(2) = 0
        mBuf(3) = 8
        mBuf(4) = 0
        mBuf(5) = 20
        mBuf(6) = 0
        mBuf(7) = 0
        mBuf(8) = 0
        mBuf(9) = 0
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(FILTERNUM) = 0

        ' inBufIndex is reset before the write, so the length check below counts only bytes that
        ' arrive after this request.
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(mBuf)
        RecWaitTimer = 0
        ' The wait ends after 500 polls of about 1 ms each or after READ_BUFFER_SIZE polls,
        ' whichever comes first. DoEvents keeps the form responsive during the wait.
        For i As Integer = 1 To READ_BUFFER_SIZE
            System.Threading.Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                Exit For
            End If
            If (inBufIndex >= 13) Then
                ' A reply counts only when at least 13 bytes are in, byte 0 is 10 hex and byte 5
                ' echoes the query code 20.
                If inBuf(0) = &H10 And inBuf(5) = 20 Then
                    Return inBuf(6)
                End If
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Same exchange as getMode, with query code 21 in byte 5 and in the reply check.
    ''' </summary>
    Public Function getVer() As Short
        Dim mBuf(12) As Byte
        mBuf(0) = &H10
        mBuf(1) = 0
        mBuf(2) = 0
        mBuf(3) = 8
        mBuf(4) = 0
        mBuf(5) = 21
        mBuf(6) = 0
        mBuf(7) = 0
        mBuf(8) = 0
        mBuf(9) = 0
        mBuf(10) = 0
        mBuf(11) = 0
        mBuf(FILTERNUM) = 0

        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(mBuf)
        RecWaitTimer = 0
        For i As Integer = 1 To READ_BUFFER_SIZE
            System.Threading.Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                Exit For
            End If
            If (inBufIndex >= 13) Then
                If inBuf(0) = &H10 And inBuf(5) = 21 Then
                    Return inBuf(6)
                End If
            End If
        Next
        Return 0
    End Function
#End Region
#Region "连接设置"
    ''' <summary>
    ''' Opens port mComNum and chooses the UI from the device's answers. Mode 1 shows PanelFirst.
    ''' Mode 2 with version kind 1 reads the version number: 303 or 304 shows the CAN panel, and 301
    ''' shows the CMB232 panel. Any other mode or version number changes nothing.
    ''' </summary>
    Sub ConnectDevice(ByVal mComNum As Integer)
        If Connect(mComNum) Then '连接串口
            ' getMode returns a Short that holds a received byte, so narrowing it to Byte keeps
            ' the value.
            Dim mode As Byte = getMode() '获取模式
            If mode = 1 Then
                PanelFirst.Visible = True
                btnDownApp.Enabled = True

            ElseIf mode = 2 Then
                Dim cver As Byte = getVer() '获取版本
                If cver = 1 Then
                    ' ReadOldVer returning 0 is reported as a failure to read parameters.
                    Dim ver As Integer = ReadOldVer() '读版本
                    Select Case ver
                        Case 0
                            MsgBox("读取参数失败！")
                        Case Else
                            If ver = 303 Or ver = 304 Then
                                PanelCANCom.Visible = True
                                TabControl2.Enabled = True
                                btnDefault_V3.Enabled = True
                                btnRead_V3.Enabled = True
                                btnWrite_V3.Enabled = True
                                btnConnect.Text = "断开连接"
                                If ver = 303 Then
                                Else

                                End If
                                ' Only success is reported here; when the read fails, no message
                                ' is shown.
                                If Not ReadCFG_V3() Then '读主配置文件
                                Else
                                    MsgBox("读取参数成功！")
                                End If
                            ElseIf ver = 301 Then
                                PanelCMB232.Visible = True
                                TabControl1.Enabled = True
                                btnDefault.Enabled = True
                                btnRead.Enabled = True
                                btnWrite.Enabled = True
                                btnConnect.Text = "断开连接"

                                If Not ReadCFG() Then '读主配置文件
                                Else
                                    MsgBox("读取参数成功！")
                                End If
                            End If
                    End Select
                Else
                    ' Mode 2 with any version kind other than 1 is reported as a wrong device
                    ' type.
                    MsgBox("设备类型错误！")
                End If
            End If
        Else '连接失败
            ' Mode and version are only queried after Connect succeeds.
            isConnect = False
        End If
    End Sub
#End Region
#Region "连接、状态刷新按钮事件"

    ''' <summary>
    ''' Reconnects to the port chosen in dlgConnect. Cancel leaves the current connection and panels
    ''' as they are, but the device tree is cleared either way.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        TreeViewDevices.Nodes.Clear()
        dlgConnect.cmbDeviceType.SelectedIndex = 0
        If dlgConnect.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            If moRS232.IsOpen Then
                ' The receive thread is stopped before the port it reads from is closed.
                RecDataThread.Abort()
                moRS232.Close()
            End If
            ' All three panels are hidden first, so ConnectDevice shows only the one that matches
            ' the new device.
            PanelFirst.Visible = False
            PanelCMB232.Visible = False
            PanelCANCom.Visible = False
            ' Combo index 0 gives port number 1.
            gComNum = dlgConnect.cmbCom.SelectedIndex + 1
            ConnectDevice(gComNum)
        End If
    End Sub

    Private Sub TimerState_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerState.Tick

    End Sub
#End Region
#Region "树形列表切换选中事件"
    ''' <summary>
    ''' Shows the list and panel for the chosen node, matched by exact text. Any other node only
    ''' updates labItems.
    ''' </summary>
    Private Sub TreeViewDevices_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewDevices.AfterSelect
        labItems.Text = e.Node.Text
        Dim txtNode As String = e.Node.Text
        If txtNode = "Communication Setting" Then
            ListViewComm.Visible = True
            ListViewComm.Dock = DockStyle.Fill
            ListViewRec.Visible = False
            ListViewSend.Visible = False
            panelComm.Visible = True
            panelRec.Visible = False
            panelSend.Visible = False
            panelComm.Dock = DockStyle.Fill
        ElseIf txtNode = "Recieve CAN" Then
            ListViewComm.Visible = False
            ListViewRec.Visible = True
            ListViewSend.Visible = False
            ListViewRec.Dock = DockStyle.Fill

            panelComm.Visible = False
            panelRec.Visible = True
            panelSend.Visible = False
            panelRec.Dock = DockStyle.Fill
        ElseIf txtNode = "Transmit CAN" Then
            ListViewComm.Visible = False
            ListViewRec.Visible = False
            ListViewSend.Visible = True
            ListViewSend.Dock = DockStyle.Fill

            panelComm.Visible = False
            panelRec.Visible = False
            panelSend.Visible = True
            panelSend.Dock = DockStyle.Fill
        End If


    End Sub

    Private Sub panelComm_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelComm.Paint

    End Sub
#End Region
#Region "列表选中事件"
    ''' <summary>
    ''' Shows one editor for the selected row: a combo of fixed rates for the two rate rows, and the
    ''' text box for the others.
    ''' </summary>
    Private Sub ListViewComm_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewComm.SelectedIndexChanged
        Dim LVI As ListViewItem
        Dim LVIC As ListView.SelectedListViewItemCollection
        LVIC = ListViewComm.SelectedItems

        ' Both editors are hidden first, so with nothing selected neither stays visible.
        txtComEdit.Visible = False
        cmbComm.Visible = False
        For Each LVI In LVIC '遍历所有行

            If LVI.SubItems(0).Text = "RS233/485 Baud" Then
                labComName.Text = LVI.SubItems(0).Text
                cmbComm.Visible = True
                cmbComm.Items.Clear()
                cmbComm.Items.Add("115200")
                cmbComm.Items.Add("57600")
                cmbComm.Items.Add("56000")
                cmbComm.Items.Add("43000")
                cmbComm.Items.Add("38400")
                cmbComm.Items.Add("19200")
                cmbComm.Items.Add("9600")
                cmbComm.Items.Add("4800")
                cmbComm.Items.Add("2400")
                cmbComm.Items.Add("1200")
                cmbComm.Items.Add("600")
                ' The value text is the rate, as Upload and Download keep it. A rate that is not in
                ' the list, or the blank of a new row, selects nothing.
                cmbComm.SelectedIndex = cmbComm.Items.IndexOf(Trim(LVI.SubItems(1).Text))
            ElseIf LVI.SubItems(0).Text = "CAN Baudrate" Then
                cmbComm.Visible = True
                cmbComm.Items.Clear()
                ' The rate list holds plain numbers; the "(K)" suffix goes only on the label.
                labComName.Text = LVI.SubItems(0).Text & "(K)"
                cmbComm.Items.Add("1000")
                cmbComm.Items.Add("500")
                cmbComm.Items.Add("250")
                cmbComm.Items.Add("200")
                cmbComm.Items.Add("125")
                cmbComm.Items.Add("100")
                cmbComm.Items.Add("50")
                cmbComm.Items.Add("10")
                cmbComm.Items.Add("5")

                cmbComm.SelectedIndex = cmbComm.Items.IndexOf(Trim(LVI.SubItems(1).Text))
            Else
                ' Parity, byte size and stop bits are edited as free text showing the row's
                ' current value.
                labComName.Text = LVI.SubItems(0).Text
                txtComEdit.Visible = True

                txtComEdit.Text = LVI.SubItems(1).Text
            End If
        Next 'LVI
    End Sub
#End Region
#Region "上下载操作"
    ''' <summary>
    ''' Sends a 13-byte request with ten fixed header bytes, two zero bytes and com at FILTERNUM,
    ''' then polls doRead until RecOK is set. It returns True once the reply is in. After 4 seconds
    ''' it shows a message and returns False.
    ''' </summary>
    Function SendUploadComm(ByVal com As Byte) As Boolean

        Dim mBuf(100) As Byte
        mBuf(0) = &H43
        mBuf(1) = &H4F
        mBuf(2) = &H4E
        mBuf(3) = &H46
        mBuf(4) = &H49
        mBuf(5) = &H47
        mBuf(6) = &H5F
        mBuf(7) = &H47
        mBuf(8) = &H45
        mBuf(9) = &H54
        mBuf(10) = &H0
        mBuf(11) = &H0
        mBuf(FILTERNUM) = com
        ' Only the first 13 bytes of the 101-byte buffer are sent.
        SendData(mBuf, 0, 13)
        ' RecOK is cleared after the send, and the loop waits for it to become True again.
        RecOK = False
        Dim starttime As Date = Now
        Dim timeout As TimeSpan
        While (True)
            Threading.Thread.Sleep(9)
            System.Windows.Forms.Application.DoEvents()
            ' Elapsed time comes from the wall clock, so the 4000 ms limit does not depend on how
            ' long each poll takes.
            timeout = Now - starttime
            doRead()
            If RecOK Then
                Threading.Thread.Sleep(100)
                Return True
            End If
            If timeout.TotalMilliseconds > 4000 Then
                MsgBox("Upload Device Param Fault!") '超时操作
                Return False
            End If
        End While
        Return False
    End Function
    ''' <summary>
    ''' Requests groups 1, 2 and 3 in that order and decodes each reply before sending the next,
    ''' since every reply lands in the same readBuffer. The first failure stops the sequence;
    ''' SendUploadComm has already shown its message.
    ''' </summary>
    Private Sub btnUpLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpLoad.Click

        If SendUploadComm(&H1) Then
            '读上传的消息
            doWithUpload()
        Else
            Exit Sub
        End If

        If SendUploadComm(&H2) Then
            '读上传的消息
            doWithUpload()
        Else
            Exit Sub
        End If

        If SendUploadComm(&H3) Then
            '读上传的消息
            doWithUpload()
        Else
            Exit Sub
        End If

        ' Success is reported only after all three groups have been read.
        MsgBox("UpLoad Data Success!")
    End Sub

    '*************************
    '通讯序列
    '*************************
    Sub doWithUpload()
        ' The first ten bytes of readBuffer, read as characters, must spell CONFIG_ACK; otherwise
        ' the reply is ignored.
        Dim commText As String = ""
        Dim wi As Int16
        For wi = 0 To 9
            commText &= Chr(readBuffer(wi))
        Next
        Dim rdCount As Int16

        Dim data8 As Integer
        Dim SndID As String
        Dim RecID As String
        Dim Channame As String
        Dim data32 As Long
        Dim SndTimer As Long

        rdCount = 0
        SndID = ""
        RecID = ""
        Channame = ""
        SndTimer = 0
        If commText = "CONFIG_ACK" Then
            ' The group byte minus 1 chooses the decoder: group 1 fills the comm rows, group 2 the
            ' receive table and group 3 the send table, matching the request codes.
            Select Case readBuffer(FILTERNUM) - 1
                Case 0
                    '读入作为在线状态
                    newListViewComm()
                    ' Scanning starts at index 14, because rdCount is incremented before each
                    ' read.
                    rdCount = 13
                    While (True)
                        rdCount = rdCount + 1

                        data8 = readBuffer(rdCount)
                        ' Bytes other than the marker 5 are skipped. After a marker, the next byte
                        ' gives the setting type, from 3 to 6.
                        If data8 = 5 Then
                            rdCount = rdCount + 1
                            ' The loop ends only when a type-6 record has been read.
                            Select Case readBuffer(rdCount) - 3
                                Case 0
                                    rdCount = rdCount + 1

                                    ' Four little-endian bytes make one value; 00 C2 01 00 gives
                                    ' 0x0001C200 = 115200. rdCount is then left on the last data
                                    ' byte.
                                    data32 = readBuffer(rdCount + 3) '4个32字节
                                    data32 = data32 * 256 + readBuffer(rdCount + 2)
                                    data32 = data32 * 256 + readBuffer(rdCount + 1)
                                    data32 = data32 * 256 + readBuffer(rdCount)
                                    rdCount = rdCount + 3

                                    ListViewComm.Items(0).SubItems(1).Text = data32.ToString()

                                    '内容存储 值已经读出
                                Case 1
                                    rdCount = rdCount + 1
                                    data32 = readBuffer(rdCount + 3)
                                    data32 = data32 * 256 + readBuffer(rdCount + 2)
                                    data32 = data32 * 256 + readBuffer(rdCount + 1)
                                    data32 = data32 * 256 + readBuffer(rdCount)
                                    rdCount = rdCount + 3

                                    ListViewComm.Items(2).SubItems(1).Text = (CStr(data32))
                                    ' A type-4 record fills the byte-size row and always sets the
                                    ' parity row to "N".
                                    ListViewComm.Items(1).SubItems(1).Text = "N"

                                    '内容存储 值已经读出
                                Case 2
                                    rdCount = rdCount + 1
                                    data32 = readBuffer(rdCount + 3)
                                    data32 = data32 * 256 + readBuffer(rdCount + 2)
                                    data32 = data32 * 256 + readBuffer(rdCount + 1)
                                    data32 = data32 * 256 + readBuffer(rdCount)
                                    rdCount = rdCount + 3

                                    ListViewComm.Items(3).SubItems(1).Text = data32.ToString()

                                    '内容存储 值已经读出
                                Case 3
                                    rdCount = rdCount + 1
                                    SndTimer = readBuffer(rdCount + 3)
                                    SndTimer = SndTimer * 256 + readBuffer(rdCount + 2)
                                    SndTimer = SndTimer * 256 + readBuffer(rdCount + 1)
                                    SndTimer = SndTimer * 256 + readBuffer(rdCount)
                                    rdCount = rdCount + 3

                                    '内容存储 值已经读出
                                    ListViewComm.Items(4).SubItems(1).Text = SndTimer.ToString()
                                    Exit While
                            End Select
                        End If
                    End While
                Case 1
                    Dim sTemp As Integer
                    ' Byte 14 holds the record count, and the records start at index 15.
                    sTemp = readBuffer(14) '写入长度
                    MapValueToRec(sTemp, readBuffer, 15)
                    '写内容
                Case 2
                    Dim sTemp As Integer
                    sTemp = readBuffer(14) '写入长度
                    MapValueToSend(sTemp, readBuffer, 15)
                    '写内容
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Fills ListViewRec with mLen 8-byte records from rbuf(start): a four-byte ID, then format,
    ''' type, address and length bytes. The function's own return value is only the last cell text.
    ''' </summary>
    Function MapValueToRec(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim i As Integer, ix As Integer
        Dim sc As String

        MapValueToRec = ""
        ix = start
        sc = ""
        ListViewRec.Items.Clear()
        For i = 0 To mLen - 1

            ' The row key is the 1-based record number, so Items(i) is the row just added.
            ListViewRec.Items.Add((i + 1).ToString())
            MapValueToRec = ""
            sc = myHex(rbuf(ix + 3))

            ' Only leading 00 bytes of the ID are left out.
            If sc <> "00" Or MapValueToRec <> "" Then
                MapValueToRec = MapValueToRec & sc
            End If

            sc = myHex(rbuf(ix + 2))
            If sc <> "00" Or MapValueToRec <> "" Then
                MapValueToRec = MapValueToRec & sc
            End If

            sc = myHex(rbuf(ix + 1))
            If sc <> "00" Or MapValueToRec <> "" Then
                MapValueToRec = MapValueToRec & sc
            End If
            MapValueToRec = MapValueToRec & myHex(rbuf(ix))

            ix = ix + 4

            ' Trim removes the leading space that Str adds to positive numbers.
            ListViewRec.Items(i).SubItems.Add(Trim(MapValueToRec))
            MapValueToRec = Str(rbuf(ix))
            ListViewRec.Items(i).SubItems.Add(Trim(MapValueToRec))
            ix = ix + 1

            MapValueToRec = Str(rbuf(ix))
            ListViewRec.Items(i).SubItems.Add(Trim(MapValueToRec))
            ix = ix + 1

            ' The address cell is plain hex, without the "1" prefix the send table uses.
            MapValueToRec = myHex(rbuf(ix))
            ListViewRec.Items(i).SubItems.Add(Trim(MapValueToRec))
            ix = ix + 1


            MapValueToRec = Str(rbuf(ix))
            ListViewRec.Items(i).SubItems.Add(Trim(MapValueToRec))
            ix = ix + 1

        Next
    End Function
    ''' <summary>
    ''' Fills ListViewSend with mLen 11-byte records, in the same layout GetMapValue2 packs. The
    ''' cells hold the ID, format, type, address, length, trace and a 16-bit timer.
    ''' </summary>
    Function MapValueToSend(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim i As Integer, ix As Integer
        Dim sc As String

        MapValueToSend = ""
        ix = start
        sc = ""
        ListViewSend.Items.Clear()
        For i = 0 To mLen - 1
            ListViewSend.Items.Add((i + 1).ToString())
            MapValueToSend = ""
            sc = myHex(rbuf(ix + 3))
            ' Only leading 00 bytes of the ID are left out.
            If sc <> "00" Or MapValueToSend <> "" Then
                MapValueToSend = MapValueToSend & sc
            End If

            sc = myHex(rbuf(ix + 2))
            If sc <> "00" Or MapValueToSend <> "" Then
                MapValueToSend = MapValueToSend & sc
            End If

            sc = myHex(rbuf(ix + 1))
            If sc <> "00" Or MapValueToSend <> "" Then
                MapValueToSend = MapValueToSend & sc
            End If
            MapValueToSend = MapValueToSend & myHex(rbuf(ix))

            ix = ix + 4

            ListViewSend.Items(i).SubItems.Add(Trim(MapValueToSend))
            MapValueToSend = Str(rbuf(ix))
            ListViewSend.Items(i).SubItems.Add(Trim(MapValueToSend))
            ix = ix + 1

            MapValueToSend = Str(rbuf(ix))
            ListViewSend.Items(i).SubItems.Add(Trim(MapValueToSend))
            ix = ix + 1

            ' The "1" prefix makes the cell read like field 3 of GetMapValue2; byte 23 hex shows
            ' as "123".
            MapValueToSend = "1" & myHex(rbuf(ix))
            ListViewSend.Items(i).SubItems.Add(Trim(MapValueToSend))
            ix = ix + 1

            MapValueToSend = Str(rbuf(ix))
            ListViewSend.Items(i).SubItems.Add(Trim(MapValueToSend))
            ix = ix + 1

            MapValueToSend = Str(rbuf(ix))
            ListViewSend.Items(i).SubItems.Add(Trim(MapValueToSend))
            ix = ix + 1

            ' The timer is two little-endian bytes; 10 27 gives 10000.
            MapValueToSend = Str(CInt(rbuf(ix + 1)) * 256 + CInt(rbuf(ix)))
            ListViewSend.Items(i).SubItems.Add(Trim(MapValueToSend))
            ix = ix + 2

        Next
    End Function
    ''' <summary>
    ''' Copies the selected row into the send editors. With several rows selected, the last one
    ''' wins.
    ''' </summary>
    Private Sub ListViewSend_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewSend.SelectedIndexChanged
        Dim LVI As ListViewItem
        Dim LVIC As ListView.SelectedListViewItemCollection
        LVIC = ListViewSend.SelectedItems

        For Each LVI In LVIC '遍历所有行
            labSendGroup.Text = LVI.SubItems(0).Text
            txtSendID.Text = LVI.SubItems(1).Text
            ' A value below 2 selects combo index 1 and anything else selects index 0; "0" or "1"
            ' gives 1, and "2" gives 0.
            cmbSendFormat.SelectedIndex = IIf(Val(LVI.SubItems(2).Text) < 2, 1, 0)
            cmbSendType.SelectedIndex = IIf(Val(LVI.SubItems(3).Text) < 2, 1, 0)
            txtSendAddr.Text = LVI.SubItems(4).Text
            txtSendLen.Text = LVI.SubItems(5).Text
            cmbSendTrace.SelectedIndex = IIf(Val(LVI.SubItems(6).Text) < 2, 1, 0)
            txtSendTimer.Text = LVI.SubItems(7).Text
        Next 'LVI
    End Sub

    ''' <summary>
    ''' Fills the receive editors from the selected row's five value cells, mapping the combos the
    ''' same way as the send table.
    ''' </summary>
    Private Sub ListViewRec_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewRec.SelectedIndexChanged
        Dim LVI As ListViewItem
        Dim LVIC As ListView.SelectedListViewItemCollection
        LVIC = ListViewRec.SelectedItems

        For Each LVI In LVIC '遍历所有行
            labRecGroup.Text = LVI.SubItems(0).Text
            txtRecID.Text = LVI.SubItems(1).Text
            cmbRecFormat.SelectedIndex = IIf(Val(LVI.SubItems(2).Text) < 2, 1, 0)
            cmbRecType.SelectedIndex = IIf(Val(LVI.SubItems(3).Text) < 2, 1, 0)
            txtRecAddr.Text = LVI.SubItems(4).Text
            txtRecLen.Text = LVI.SubItems(5).Text
        Next 'LVI
    End Sub
    ''' <summary>
    ''' Writes the edited ID into every selected send row.
    ''' </summary>
    Private Sub txtSendID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendID.TextChanged
        Dim LVI As ListViewItem
        Dim LVIC As ListView.SelectedListViewItemCollection
        LVIC = ListViewSend.SelectedItems
        Dim tmp As String
        For Each LVI In LVIC '遍历所有行
            tmp = LVI.SubItems(1).Text
            LVI.SubItems(1).Text = txtSendID.Text
            ' A row is marked only when its ID actually changes. Selecting a row sets txtSendID to
            ' that same text, so selecting alone does not mark it.
            If tmp <> LVI.SubItems(1).Text Then
                LVI.BackColor = UpdateColor
            End If
        Next 'LVI
    End Sub
#End Region
End Class
