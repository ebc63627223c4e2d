' Edits three list views of device settings (communication values, receive rows, transmit rows),
' saves and loads them as a sectioned .cfg text file, and sends them through SendData. Edit
' handlers copy a control's value into one column of each selected row and colour changed rows
' with UpdateColor. Each download packet starts with the ASCII text CONFIG_SET, two zero bytes and
' a command byte. After each send, Wait polls doRead until the shared RecOK flag is set or four
' seconds pass. A timer sends a CONFIG_GET packet while the TCP client is connected, and a panel
' runs downApp.
Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The combo's SelectedIndex is converted to decimal text, so column 2 stores a number such as
    ''' "2", or "-1" when nothing is selected. strHold keeps the old text so that only rows whose
    ''' value really changes take UpdateColor; writing a row's own value back leaves its colour
    ''' alone. With no rows selected the loop does nothing.
    ''' </summary>
    Private Sub cmbSendFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendFormat.SelectedIndexChanged


        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(2).Text
            objLvi.SubItems(2).Text = cmbSendFormat.SelectedIndex
            If strHold <> objLvi.SubItems(2).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub

    ''' <summary>
    ''' Same pattern as the format handler, writing the type combo's index as text into column 3 of
    ''' each selected transmit row.
    ''' </summary>
    Private Sub cmbSendType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendType.SelectedIndexChanged

        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(3).Text
            objLvi.SubItems(3).Text = cmbSendType.SelectedIndex
            If strHold <> objLvi.SubItems(3).Text Then objLvi.BackColor = UpdateColor
        Next
    End Sub


    ''' <summary>
    ''' The raw address text, empty included, goes into column 4 without parsing; it reaches the
    ''' device only through listSendToStr.
    ''' </summary>
    Private Sub txtSendAddr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendAddr.TextChanged

        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(4).Text
            objLvi.SubItems(4).Text = txtSendAddr.Text
            If strHold <> objLvi.SubItems(4).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub

    ''' <summary>
    ''' Column 5 receives the length text the same way.
    ''' </summary>
    Private Sub txtSendLen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendLen.TextChanged

        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(5).Text
            objLvi.SubItems(5).Text = txtSendLen.Text
            If strHold <> objLvi.SubItems(5).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub

    ''' <summary>
    ''' Column 6 holds the trace combo's index as text.
    ''' </summary>
    Private Sub cmbSendTrace_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendTrace.SelectedIndexChanged

        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(6).Text
            objLvi.SubItems(6).Text = cmbSendTrace.SelectedIndex
            If strHold <> objLvi.SubItems(6).Text Then objLvi.BackColor = UpdateColor
        Next


    End Sub

    ''' <summary>
    ''' Column 7, the last column listSendToStr serialises, receives the timer text.
    ''' </summary>
    Private Sub txtSendTimer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendTimer.TextChanged

        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(7).Text
            objLvi.SubItems(7).Text = txtSendTimer.Text
            If strHold <> objLvi.SubItems(7).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub

    ''' <summary>
    ''' Receive rows use ListViewRec instead; this handler fills column 1, the first field
    ''' listRecToStr writes.
    ''' </summary>
    Private Sub txtRecID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecID.TextChanged


        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(1).Text
            objLvi.SubItems(1).Text = txtRecID.Text
            If strHold <> objLvi.SubItems(1).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub

    ''' <summary>
    ''' The receive format combo's index is stored as text in column 2 of the selected receive rows.
    ''' </summary>
    Private Sub cmbRecFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRecFormat.SelectedIndexChanged


        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(2).Text
            objLvi.SubItems(2).Text = cmbRecFormat.SelectedIndex
            If strHold <> objLvi.SubItems(2).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub

    ''' <summary>
    ''' The receive type combo's index goes into column 3.
    ''' </summary>
    Private Sub cmbRecType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRecType.SelectedIndexChanged


        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(3).Text
            objLvi.SubItems(3).Text = cmbRecType.SelectedIndex
            If strHold <> objLvi.SubItems(3).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub

    ''' <summary>
    ''' The receive address text goes into column 4 unparsed.
    ''' </summary>
    Private Sub txtRecAddr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecAddr.TextChanged


        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(4).Text
            objLvi.SubItems(4).Text = txtRecAddr.Text
            If strHold <> objLvi.SubItems(4).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub


    ''' <summary>
    ''' Column 5 is the last column listRecToStr serialises, and no receive editor here writes
    ''' beyond it.
    ''' </summary>
    Private Sub txtRecLen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecLen.TextChanged


        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(5).Text
            objLvi.SubItems(5).Text = txtRecLen.Text
            If strHold <> objLvi.SubItems(5).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub


    ''' <summary>
    ''' Communication rows keep their value in column 1; DownLoadCom and btnSaveAs read that column
    ''' from items 0, 2, 3 and 4.
    ''' </summary>
    Private Sub txtComEdit_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtComEdit.TextChanged

        Dim objLvi As ListViewItem
        Dim strHold As String
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewComm.SelectedItems
        For Each objLvi In iSel
            strHold = objLvi.SubItems(1).Text
            objLvi.SubItems(1).Text = txtComEdit.Text
            If strHold <> objLvi.SubItems(1).Text Then objLvi.BackColor = UpdateColor
        Next

    End Sub
    ''' <summary>
    ''' Busy-waits on the UI thread: every ~9 ms it sleeps, pumps pending window messages with
    ''' DoEvents, calls doRead, then checks RecOK. It returns True as soon as RecOK is True, or
    ''' shows V in a message box and returns False once more than 4000 ms have passed. Callers must
    ''' clear RecOK before calling, or a flag left from an earlier reply ends the wait at once.
    ''' Because DoEvents runs other event handlers, clicks made during the wait can re-enter this
    ''' form.
    ''' </summary>
    Public Function Wait(ByVal V As String) As Boolean
        Dim date1 As Date
        Dim date2 As TimeSpan
        date1 = Now()
        Do
            Threading.Thread.Sleep(9)
            Application.DoEvents()
            doRead()

            ' Elapsed time comes from wall-clock Now, so the 4000 ms limit covers time spent in
            ' doRead and DoEvents as well as the sleeps.
            date2 = Now() - date1
            If RecOK = True Then Exit Do
            If date2.TotalMilliseconds > 4000 Then
                MsgBox(V)
                Return False
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends up to three packets in a fixed order: receive rows, then transmit rows, then
    ''' communication settings, each followed by a Wait. An empty receive or transmit list skips
    ''' that packet, but the communication packet is always sent. The first timeout shows its own
    ''' numbered message and aborts the rest, so the success message appears only after Wait
    ''' succeeded for every packet sent.
    ''' </summary>
    Private Sub btnDownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownLoad.Click

        If ListViewRec.Items.Count > 0 Then
            ' The one-second pause blocks the UI thread before each list packet.
            Threading.Thread.Sleep(1000)
            DownLoadRec()
            ' Clearing RecOK here, before Wait, keeps an earlier reply from satisfying this wait.
            RecOK = False
            If Wait("Download Data Fault..2") = False Then Exit Sub

        End If
        If ListViewSend.Items.Count > 0 Then
            Threading.Thread.Sleep(1000)
            DownLoadSend()
            RecOK = False
            If Wait("Download Data Fault..3") = False Then Exit Sub
        End If
        DownLoadCom()
        RecOK = False
        If Wait("Download Data Fault..1") = False Then
            Exit Sub
        Else
            MsgBox("Download data Success!")
        End If

    End Sub
    ''' <summary>
    ''' Builds a 38-byte packet: the 10-byte CONFIG_SET header, bytes 10 to 13 as 0, 0, 1, 0, then
    ''' four 6-byte records. Each record is the byte 5, a second byte that is 3, 4, 5 and 6 in turn,
    ''' and a 4-byte little-endian value from column 1 of ListViewComm items 0, 2, 3 and 4. Item 1
    ''' is not sent.
    ''' </summary>
    Public Sub DownLoadCom()
        Dim pData(200) As Byte

        pData(0) = Asc("C")
        pData(1) = Asc("O")
        pData(2) = Asc("N")
        pData(3) = Asc("F")
        pData(4) = Asc("I")
        pData(5) = Asc("G")
        pData(6) = Asc("_")
        pData(7) = Asc("S")
        pData(8) = Asc("E")
        pData(9) = Asc("T")
        pData(10) = 0
        pData(11) = 0
        pData(12) = 1
        pData(13) = 0

        ' len tracks the index of the last byte written; each record adds 6, so it runs 13, 19,
        ' 25, 31, 37 and the final length len + 1 is 38.
        Dim len As Short = 0
        len = 13
        pData(len + 1) = 5
        pData(len + 2) = 3
        ' Val parses leading numeric text and gives 0 for text that does not start with a number;
        ' the Double result is then converted to ULong, which throws for negative values.
        Dim tmp As ULong = Val(Me.ListViewComm.Items(0).SubItems(1).Text)
        For j As Integer = 0 To 3
            ' Little-endian split: Mod binds looser than \, so byte j is (tmp \ 256^j) Mod 256.
            ' For 115200 the four bytes are 0, 194, 1, 0, since 115200 = 1*65536 + 194*256 + 0.
            ' Values of 2^32 or more lose their upper bytes.
            pData(len + 3 + j) = CByte(tmp \ (256 ^ j) Mod 256)
        Next
        len = len + 6
        pData(len + 1) = 5
        pData(len + 2) = 4
        tmp = Val(Me.ListViewComm.Items(2).SubItems(1).Text)
        For j As Integer = 0 To 3
            pData(len + 3 + j) = CByte(tmp \ (256 ^ j) Mod 256)
        Next
        len = len + 6
        pData(len + 1) = 5
        pData(len + 2) = 5
        tmp = Val(Me.ListViewComm.Items(3).SubItems(1).Text)
        For j As Integer = 0 To 3
            pData(len + 3 + j) = CByte(tmp \ (256 ^ j) Mod 256)
        Next
        len = len + 6
        pData(len + 1) = 5
        pData(len + 2) = 6
        tmp = Val(Me.ListViewComm.Items(4).SubItems(1).Text)
        For j As Integer = 0 To 3
            pData(len + 3 + j) = CByte(tmp \ (256 ^ j) Mod 256)
        Next
        len = len + 6

        ' Bytes 0 through len, 38 in all, are sent; the rest of the 201-byte buffer is not.
        SendData(pData, 0, len + 1)

    End Sub

    ''' <summary>
    ''' Joins columns 1 to 5 of every receive row with commas and the rows with CRLF, with no
    ''' trailing CRLF; column 0, the row label, is left out. A row labelled "1" with columns 100, 0,
    ''' 1, 200, 8 becomes "100,0,1,200,8". An empty list gives an empty string. DownLoadRec hands
    ''' this text to GetMapValue.
    ''' </summary>
    Public Function listRecToStr() As String
        Dim vString As String
        vString = ""
        For i As Integer = 0 To ListViewRec.Items.Count - 1
            vString = vString & ListViewRec.Items(i).SubItems(1).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(2).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(3).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(4).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(5).Text
            If i < ListViewRec.Items.Count - 1 Then vString = vString & vbCrLf
        Next
        Return vString
    End Function
    ''' <summary>
    ''' Same row text, but with a leading "NUM=count" line and each row prefixed by its zero-based
    ''' key, as in "NUM=2", "0=...", "1=...". btnOpen reads the count and then each row by key
    ''' through ReadINI. An empty list gives "NUM=0" followed by a CRLF.
    ''' </summary>
    Public Function listRecToStr_S() As String
        Dim vString As String
        vString = "NUM=" & ListViewRec.Items.Count.ToString & vbCrLf
        For i As Integer = 0 To ListViewRec.Items.Count - 1
            vString = vString & i.ToString & "="
            vString = vString & ListViewRec.Items(i).SubItems(1).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(2).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(3).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(4).Text & ","
            vString = vString & ListViewRec.Items(i).SubItems(5).Text
            If i < ListViewRec.Items.Count - 1 Then vString = vString & vbCrLf
        Next
        Return vString
    End Function
    ''' <summary>
    ''' Transmit counterpart of listRecToStr, with seven columns (1 to 7) per row; DownLoadSend
    ''' passes it to GetMapValue2.
    ''' </summary>
    Public Function listSendToStr() As String
        Dim vString As String
        vString = ""
        For i As Integer = 0 To ListViewSend.Items.Count - 1
            vString = vString & ListViewSend.Items(i).SubItems(1).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(2).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(3).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(4).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(5).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(6).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(7).Text
            If i < ListViewSend.Items.Count - 1 Then vString = vString & vbCrLf
        Next
        Return vString
    End Function
    ''' <summary>
    ''' INI-style form of the transmit rows, which btnOpen reads back under the same keys.
    ''' </summary>
    Public Function listSendToStr_S() As String
        Dim vString As String
        vString = "NUM=" & ListViewSend.Items.Count.ToString & vbCrLf
        For i As Integer = 0 To ListViewSend.Items.Count - 1
            vString = vString & i.ToString & "="
            vString = vString & ListViewSend.Items(i).SubItems(1).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(2).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(3).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(4).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(5).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(6).Text & ","
            vString = vString & ListViewSend.Items(i).SubItems(7).Text
            If i < ListViewSend.Items.Count - 1 Then vString = vString & vbCrLf
        Next
        Return vString
    End Function

    ''' <summary>
    ''' Builds the receive-rows packet: the CONFIG_SET header, bytes 10 to 12 as 0, 0, 2, then the
    ''' bytes GetMapValue writes from offset 13 into the 341-byte buffer, produced from
    ''' listRecToStr's text. Its return value is taken as the number of data bytes. A return of 0
    ''' shows an error message and sends nothing; otherwise the 13 header bytes plus dataLen bytes
    ''' go to SendData.
    ''' </summary>
    Public Sub DownLoadRec()

        Dim pData(340) As Byte

        pData(0) = Asc("C")
        pData(1) = Asc("O")
        pData(2) = Asc("N")
        pData(3) = Asc("F")
        pData(4) = Asc("I")
        pData(5) = Asc("G")
        pData(6) = Asc("_")
        pData(7) = Asc("S")
        pData(8) = Asc("E")
        pData(9) = Asc("T")
        pData(10) = 0
        pData(11) = 0
        pData(12) = 2
        Dim dataLen As Integer = 0
        dataLen = GetMapValue(listRecToStr, pData, 13)
        If dataLen = 0 Then
            MsgBox("读取数据错误Rec!")
        Else
            SendData(pData, 0, 13 + dataLen)
        End If

    End Sub

    ''' <summary>
    ''' Same layout as DownLoadRec with command byte 3, using GetMapValue2 on the transmit text.
    ''' </summary>
    Public Sub DownLoadSend()

        Dim pData(340) As Byte

        pData(0) = Asc("C")
        pData(1) = Asc("O")
        pData(2) = Asc("N")
        pData(3) = Asc("F")
        pData(4) = Asc("I")
        pData(5) = Asc("G")
        pData(6) = Asc("_")
        pData(7) = Asc("S")
        pData(8) = Asc("E")
        pData(9) = Asc("T")
        pData(10) = 0
        pData(11) = 0
        pData(12) = 3
        Dim dataLen As Integer = 0
        dataLen = GetMapValue2(listSendToStr, pData, 13)
        If dataLen = 0 Then
            MsgBox("读取数据错误Send!")
        Else
            SendData(pData, 0, 13 + dataLen)
        End If
    End Sub


    ''' <summary>
    ''' Appends a transmit row labelled with the new count (the first row is "1"). All seven columns
    ''' default to "0" except column 4, the one txtSendAddr edits, which starts at "100".
    ''' </summary>
    Private Sub btnSendAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendAdd.Click

        ' vIndex is the count before Add, which is also the new row's index, so the SubItems calls
        ' target the row just added.
        Dim vIndex As Short = ListViewSend.Items.Count
        ListViewSend.Items.Add((vIndex + 1).ToString)
        ListViewSend.Items(vIndex).SubItems.Add("0")
        ListViewSend.Items(vIndex).SubItems.Add("0")
        ListViewSend.Items(vIndex).SubItems.Add("0")
        ListViewSend.Items(vIndex).SubItems.Add("100")
        ListViewSend.Items(vIndex).SubItems.Add("0")
        ListViewSend.Items(vIndex).SubItems.Add("0")
        ListViewSend.Items(vIndex).SubItems.Add("0")
    End Sub

    ''' <summary>
    ''' Appends a receive row with five "0" columns, the five columns listRecToStr serialises.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim vIndex As Short
        vIndex = ListViewRec.Items.Count
        ListViewRec.Items.Add((vIndex + 1).ToString)
        ListViewRec.Items(vIndex).SubItems.Add("0")

        ListViewRec.Items(vIndex).SubItems.Add("0")

        ListViewRec.Items(vIndex).SubItems.Add("0")
        ListViewRec.Items(vIndex).SubItems.Add("0")


        ListViewRec.Items(vIndex).SubItems.Add("0")

    End Sub

    ''' <summary>
    ''' While the TCP client reports a connection, counts ticks in connectTime. From the third tick
    ''' on, every tick sends a 13-byte packet made of the ASCII text CONFIG_GET, two zero bytes and
    ''' command byte 4. When the client is not connected it only clears isConnect; connectTime is
    ''' not reset here.
    ''' </summary>
    Private Sub TimerConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerConnect.Tick


        If mTcp.Client.Connected Then
            connectTime = connectTime + 1
            If connectTime >= 3 Then
                Dim byteSend(20) As Byte
                byteSend(0) = Asc("C")
                byteSend(1) = Asc("O")
                byteSend(2) = Asc("N")
                byteSend(3) = Asc("F")
                byteSend(4) = Asc("I")
                byteSend(5) = Asc("G")
                byteSend(6) = Asc("_")
                byteSend(7) = Asc("G")
                byteSend(8) = Asc("E")
                byteSend(9) = Asc("T")
                byteSend(10) = 0
                byteSend(11) = 0
                byteSend(12) = 4
                SendData(byteSend, 0, 13)
            End If
        Else
            isConnect = False
        End If
    End Sub

    ''' <summary>
    ''' Writes a [Setting] section with four communication values, then [Receive CAN] and [Trasmit
    ''' CAN] sections from the _S serialisers, and saves the text in GB2312 to a file the user
    ''' picks. The section and key names, including the spelling "Trasmit CAN", must match those
    ''' btnOpen reads, or btnOpen will not find them. Nothing is written if the dialog is cancelled.
    ''' </summary>
    Private Sub btnSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAs.Click
        Dim content As String
        content = ""
        content = "[Setting]" & vbCrLf
        content = content & "RS233/485 Baud=" & ListViewComm.Items(0).SubItems(1).Text & vbCrLf
        content = content & "ByteSize=" & ListViewComm.Items(2).SubItems(1).Text & vbCrLf
        content = content & "StopBits=" & ListViewComm.Items(3).SubItems(1).Text & vbCrLf
        content = content & "CAN Baudrate=" & ListViewComm.Items(4).SubItems(1).Text & vbCrLf

        content = content & "[Receive CAN]" & vbCrLf
        content = content & listRecToStr_S & vbCrLf

        content = content & "[Trasmit CAN]" & vbCrLf
        content = content & listSendToStr_S & vbCrLf

        SaveFileDialog1.InitialDirectory = Application.StartupPath
        SaveFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.RestoreDirectory = True  '表示是否保存当前目录
        SaveFileDialog1.FileName = ""
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then  '打开"另存为对话框"
            ' The False argument overwrites an existing file rather than appending to it.
            Dim sw As New IO.StreamWriter(SaveFileDialog1.FileName, False, System.Text.Encoding.GetEncoding("gb2312"))
            sw.Write(content)
            sw.Close()
            MsgBox("Save As Success!")

        End If
    End Sub

    ''' <summary>
    ''' Loads a file in btnSaveAs's layout. Only when the device tree is empty does it add a root
    ''' labelled with the file's SN value and three child nodes. newListViewComm runs before items 0
    ''' and 2 to 4 are filled from [Setting], with item 1 set to "N". Each list is then cleared and
    ''' refilled with NUM rows, each stored line split on commas into its columns.
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click


        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim path As String
            Dim LoadSn As String
            Dim valueTemp() As String
            Dim len As Short
            path = OpenFileDialog1.FileName
            LoadSn = ReadINI(path, "Setting", "SN")

            If TreeViewDevices.Nodes.Count = 0 Then
                TreeViewDevices.Nodes.Add("1", LoadSn, 1, 1)
                TreeViewDevices.Nodes("1").Nodes.Add("Communication Setting")
                TreeViewDevices.Nodes("1").Nodes.Add("Recieve CAN")
                TreeViewDevices.Nodes("1").Nodes.Add("Transmit CAN")
                TreeViewDevices.Nodes("1").ExpandAll()
            End If
            newListViewComm()
            ListViewComm.Items(0).SubItems(1).Text = ReadINI(path, "Setting", "RS233/485 Baud")
            ListViewComm.Items(1).SubItems(1).Text = "N"
            ListViewComm.Items(2).SubItems(1).Text = ReadINI(path, "Setting", "ByteSize")
            ListViewComm.Items(3).SubItems(1).Text = ReadINI(path, "Setting", "StopBits")
            ListViewComm.Items(4).SubItems(1).Text = ReadINI(path, "Setting", "CAN Baudrate")


            ' Val gives 0 for text that does not start with a number, which leaves the list empty;
            ' the result is stored in a Short.
            len = Val(ReadINI(path, "Receive CAN", "NUM"))
            ListViewRec.Items.Clear()
            For i As Integer = 0 To len - 1
                ListViewRec.Items.Add((i + 1).ToString)
                ' Row keys start at 0 while row labels start at 1, matching listRecToStr_S. Every
                ' comma-separated piece becomes a column, so a line with more or fewer than five
                ' fields gives a row with that many columns.
                valueTemp = ReadINI(path, "Receive CAN", i.ToString).Split(",")
                For j As Short = 0 To valueTemp.Length - 1
                    ListViewRec.Items(i).SubItems.Add(valueTemp(j))
                Next
            Next

            len = Val(ReadINI(path, "Trasmit CAN", "NUM"))
            ListViewSend.Items.Clear()
            For i As Integer = 0 To len - 1
                ListViewSend.Items.Add((i + 1).ToString)
                ' Transmit rows are read the same way, under keys in the "Trasmit CAN" section.
                valueTemp = ReadINI(path, "Trasmit CAN", i.ToString).Split(",")
                For j As Short = 0 To valueTemp.Length - 1
                    ListViewSend.Items(i).SubItems.Add(valueTemp(j))
                Next
            Next

        End If
    End Sub

    ''' <summary>
    ''' Removes each selected transmit row; the remaining rows keep their labels.
    ''' </summary>
    Private Sub btnSendDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendDelete.Click
        Dim objLvi As ListViewItem
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        For Each objLvi In iSel
            objLvi.Remove()
        Next

    End Sub

    ''' <summary>
    ''' Removes each selected receive row in the same way.
    ''' </summary>
    Private Sub btnRecDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecDelete.Click
        Dim objLvi As ListViewItem
        Dim iSel As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        For Each objLvi In iSel
            objLvi.Remove()
        Next


    End Sub

    ''' <summary>
    ''' Only prepares the download panel: it resets the progress bar, shows the panel in front and
    ''' labels it with mdeviceSn. The transfer itself starts from btnOpenFile.
    ''' </summary>
    Private Sub btnDownApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownApp.Click
        Me.ProgressBar1.Value = 0
        Me.PanelDownPro.Visible = True
        Me.PanelDownPro.BringToFront()
        Me.labSn.Text = "DeviceSN:" & mdeviceSn
    End Sub

    ''' <summary>
    ''' Runs downApp synchronously and reports its Boolean result in a message box. The panel is
    ''' then hidden whether the download succeeded or failed.
    ''' </summary>
    Private Sub btnOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        If downApp() = False Then
            MsgBox("down app fault")
        Else
            MsgBox("down app success")
        End If
        Me.PanelDownPro.Visible = False
    End Sub

End Class
