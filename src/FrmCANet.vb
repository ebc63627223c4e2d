' Connects over TCP to a device and lets the user read and write its network settings and two CAN
' channels' settings, save and load them as .cfg text, and send a binary application image. Every
' request builds a fixed-layout frame, sends it through SendData, then polls a flag (RecOK,
' appRecOK or RecCanopen) while pumping UI messages, for at most 4 seconds. DoRead runs on the
' asynchronous read callback, sets those flags from the first bytes of each received chunk, and
' leaves the chunk in readBuffer. Callers then take reply fields straight from readBuffer at fixed
' offsets, so only one request can be outstanding at a time. Connect must succeed first.
' ConnectDevice then asks for the device mode, which decides whether the configuration buttons or
' the application download button are enabled.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Public Class FrmCANet
    ''' <summary>
    ''' Replaced by each Connect call. FrmCANet_Load first sets it to an unconnected client, so the
    ''' Connected checks in SendData have an object before any connection exists.
    ''' </summary>
    Public mTcp As TcpClient
    Private mIPAddress As String
    Private mPort As Short = 22080
    Private Const READ_BUFFER_SIZE As Integer = 1000
    ''' <summary>
    ''' Declared with upper bound READ_BUFFER_SIZE, so it holds 1001 bytes, while each BeginRead
    ''' asks for at most 1000. Every read writes from index 0, so the request methods always see the
    ''' latest chunk.
    ''' </summary>
    Private readBuffer(READ_BUFFER_SIZE) As Byte
    ''' <summary>
    ''' Set by DoRead only for a chunk of at least 13 bytes that starts with &amp;H10 and has
    ''' &amp;H8 at index 3. Each 13-byte request clears it just before sending.
    ''' </summary>
    Private RecOK As Boolean = False
    ''' <summary>
    ''' Set by DoRead when the first byte is &amp;HA or &amp;H8A. downApp and getSN clear it before
    ''' sending their 10-byte frames, which start with 10 (&amp;HA).
    ''' </summary>
    Private appRecOK As Boolean = False
    ''' <summary>
    ''' Becomes True only when ConnectDevice sees mode 2. Every request timeout sets it back to
    ''' False, and btnUpLoad_Click refuses to run while it is False.
    ''' </summary>
    Private isConnect As Boolean = False
    Private UpdateColor As Color = Color.Red
    ''' <summary>
    ''' TreeViewDevices_AfterSelect compares the selected node's text with these three strings to
    ''' choose which list view to show.
    ''' </summary>
    Dim mTVDevice1 As String = "IP Address Info"
    Dim mTVDevice2 As String = "CAN1 Info"
    Dim mTVDevice3 As String = "CAN2 Info"
    ''' <summary>
    ''' Set after the filter-count reply of an upload or after a file is opened. Until then,
    ''' selecting a tree node only updates labItems.
    ''' </summary>
    Dim isHaveData As Boolean = False

    Structure Filter
        Dim StartID As UInt32
        Dim EndID As UInt32
    End Structure

    ''' <summary>
    ''' doWithUpload fills TcpPort, CanBaud, CanMode and CanFilterNum from replies. DownLoadPara
    ''' reads its values back from the list views, not from this array.
    ''' </summary>
    Private Structure CanSet
        Dim TcpPort As UInt32
        Dim CanBaud As UInt32
        Dim CanMode As Byte
        Dim CanFilterNum As Byte
        Dim CanFilter() As Filter
    End Structure

    ''' <summary>
    ''' Three elements. doWithUpload indexes it with the channel byte minus 1, so channel 1 writes
    ''' element 0 and channel 2 writes element 1.
    ''' </summary>
    Dim gCANSet(2) As CanSet
    Dim ConnetIntervalTimer As Int16 = 0
    ''' <summary>
    ''' DoRead sets this and appends every byte of a chunk that starts with &amp;HAA to recCOStr.
    ''' The Button handlers clear both before each send and show the string in labTest.
    ''' </summary>
    Dim RecCanopen As Boolean
    Dim recCOStr As String

    ''' <summary>
    ''' Returns True only if the client is connected within about one second. In that case it also
    ''' starts the read chain that feeds every later reply, so it must precede any request method.
    ''' </summary>
    Public Function Connect(ByVal mip As String) As Boolean
        mIPAddress = mip
        Try
            ' A malformed address string makes Parse throw, and the Catch returns False.
            Dim tmpIP As IPAddress = System.Net.IPAddress.Parse(mIPAddress)
            ' The host-and-port constructor connects before it returns and throws on failure, so
            ' the wait loop below usually ends on its first pass.
            mTcp = New TcpClient(mIPAddress, mPort)
            Dim tmpTime As Date = Now
            Dim diff As TimeSpan
            Do
                diff = Now - tmpTime
                ' Leaves the loop on whichever comes first: connected, or more than 1000 ms since
                ' tmpTime.
                If diff.TotalMilliseconds > 1000 Or mTcp.Client.Connected Then Exit Do 'if time oyt break
                Thread.Sleep(1)
                Application.DoEvents()
            Loop
            If mTcp.Client.Connected Then
                ' Starts the read chain. DoRead issues the next BeginRead itself, so at most one
                ' read is pending at any time.
                mTcp.GetStream.BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True after a successful write. A write exception shows a message, closes the socket
    ''' and returns False. When the socket is not connected it shows "tcp close" and returns the
    ''' Boolean default, False. The shown callers ignore the result and rely on their own 4-second
    ''' wait instead.
    ''' </summary>
    Private Function SendData(ByVal sendBytes() As Byte, ByVal mStart As Integer, ByVal mLen As Integer) As Boolean
        If mTcp.Client.Connected Then 'is test is connected
            Try
                ' Locks on the client's stream, the same object DoRead locks around EndRead.
                SyncLock mTcp.GetStream
                    mTcp.GetStream().Write(sendBytes, mStart, mLen)
                End SyncLock
                Return True
            Catch ex As Exception
                MsgBox(ex.ToString)
                mTcp.Client.Close()
                Return False
            End Try
        Else
            MsgBox("tcp close")
        End If
    End Function

    ''' <summary>
    ''' Runs on a thread-pool callback thread and only sets fields; the polling loops on the UI
    ''' thread pick the changes up. A read of zero bytes issues no new read, so the chain stops and
    ''' each later request ends by timeout. Only the start of each chunk is inspected, so frame
    ''' boundaries are assumed to line up with chunk boundaries.
    ''' </summary>
    Private Sub DoRead(ByVal ar As IAsyncResult)
        Dim mbytes As Integer
        Dim i As Integer
        Dim recS As String = ""
        Try
            SyncLock mTcp.GetStream
                mbytes = mTcp.GetStream.EndRead(ar)
            End SyncLock
            If mbytes > 0 Then
                ConnetIntervalTimer = 0
                ' Requiring 13 bytes makes sure a full reply is present before any caller reads
                ' its fields, such as the mode at index 6 or the data at 9 to 12.
                If (readBuffer(0) = &H10 And (readBuffer(3) = &H8) And mbytes >= 13) Then RecOK = True
                'rec canopen ok
                If readBuffer(0) = &HAA Then
                    RecCanopen = True
                    For i = 0 To mbytes - 1
                        ' Hex writes no leading zero, so bytes 5 and &HAA become "5 " and "AA ".
                        recCOStr = recCOStr & Hex(readBuffer(i)) & " "
                    Next

                End If
                ' &H8A also sets the flag, but downApp then checks for 10 in byte 0 and returns
                ' False for anything else.
                If (readBuffer(0) = &HA) Or (readBuffer(0) = &H8A) Then appRecOK = True  'rec get application mode
                ' Re-arms the read into the same buffer. A later chunk that arrives before a
                ' waiting caller reads its fields will overwrite them.
                mTcp.GetStream.BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)
            End If
        Catch ex As Exception
            ' Any exception, including one from EndRead, closes the socket and ends the read
            ' chain. After that, SendData finds the socket disconnected.
            mTcp.Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form with the first panel, then connects straight away to gDeviceIP through the
    ''' same path the Connect button uses.
    ''' </summary>
    Private Sub FrmCANet_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PanelFirst.Dock = DockStyle.Fill   'fill the form
        mTcp = New TcpClient
        Panel12.Dock = DockStyle.Fill   'fill the form
        Panel7.Dock = DockStyle.Fill   'fill the form
        ConnectDevice(gDeviceIP)
    End Sub

    ''' <summary>
    ''' Sends a 13-byte frame with command &amp;H14 and returns byte 6 of the reply. On timeout it
    ''' closes the socket and returns 0, which ConnectDevice treats like any mode other than 1 or 2,
    ''' so no button is enabled.
    ''' </summary>
    Public Function getMode() As Byte
        Dim msendData(100) As Byte
        'Command
        msendData(0) = &H10
        msendData(1) = &H0
        msendData(2) = &H0
        msendData(3) = &H8
        msendData(4) = &H0
        msendData(5) = &H14
        msendData(6) = &H0
        msendData(7) = &H0
        msendData(8) = &H0
        msendData(9) = &H0
        msendData(10) = &H0
        msendData(11) = &H0
        msendData(12) = &H0
        RecOK = False
        SendData(msendData, 0, 13)
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date = Now
        Do
            ' Sleeping 9 ms and then calling DoEvents keeps the form responsive. Other event
            ' handlers can therefore run during the wait.
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecOK = True Then
                Return readBuffer(6)
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("get device fault!")
                Return 0
            End If
        Loop
    End Function

    ''' <summary>
    ''' Mode 1 enables only the application download. Mode 2 enables the configuration buttons,
    ''' switches to the Modbus panel, builds the device tree and reads the serial number. Any other
    ''' mode leaves the connection open but enables nothing and leaves isConnect unchanged.
    ''' </summary>
    Public Sub ConnectDevice(ByVal mIp As String)
        If Connect(mIp) = True Then
            Dim mode As Byte = getMode()
            If mode = 1 Then
                btnDownApp.Enabled = True
            End If
            If mode = 2 Then
                btnUpLoad.Enabled = True
                btnDownLoad.Enabled = True
                btnOpen.Enabled = True
                btnSaveAs.Enabled = True

                PanelFirst.Visible = False
                PanelModbus.Visible = True

                PanelModbus.Dock = DockStyle.Fill  'fill the form

                isConnect = True
                ' Key "1" is what the following Nodes.Item("1") lookups and btnOpen_Click use to
                ' reach this root node.
                TreeViewDevices.Nodes.Add("1", mIp, 1, 1)
                TreeViewDevices.Nodes.Item("1").Nodes.Add(mTVDevice1)
                TreeViewDevices.Nodes.Item("1").Nodes.Add(mTVDevice2)
                TreeViewDevices.Nodes.Item("1").Nodes.Add(mTVDevice3)
                TreeViewDevices.Nodes.Item("1").ExpandAll()
                ' getSnMode1 fills deviceSn. If it times out, deviceSn stays empty and the label
                ' shows only the prefix.
                getSnMode1()
                labItems.Text = "DeviceSN:" & deviceSn
            End If
        Else
            isConnect = False
            MsgBox("Device Connect Fault")
        End If
    End Sub

    ''' <summary>
    ''' Disables every action button and clears the tree first, so a cancelled or failed connect
    ''' leaves nothing enabled. ConnectDevice re-enables buttons according to the mode.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        btnUpLoad.Enabled = False
        btnDownLoad.Enabled = False
        btnOpen.Enabled = False
        btnSaveAs.Enabled = False
        btnDownApp.Enabled = False
        TreeViewDevices.Nodes.Clear()
        dlgConnect.cmbDeviceType.SelectedIndex = 0
        If dlgConnect.ShowDialog = Windows.Forms.DialogResult.OK Then
            ConnectDevice(dlgConnect.ipAddress)
        End If
    End Sub

    '-------------------------------Modus function----------------------------------strat---------------------------------------
    Private Sub btnUpLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpLoad.Click
        ' Queries the three network rows with command &HD, then four rows for each CAN channel
        ' with command &HA and channel byte 1 or 2. Each reply is decoded by doWithUpload straight
        ' after SendUploadPara returns. The first timeout stops the sequence and keeps the rows
        ' filled so far.
        If isConnect = False Then Return
        ' Each list view is rebuilt before its queries, because doWithUpload writes into rows by
        ' index.
        newListViewComm()    'com
        If SendUploadPara(&HD, 1, 0) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        If SendUploadPara(&HD, 2, 0) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        If SendUploadPara(&HD, 3, 0) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If

        newListViewCan1()    'can1
        If SendUploadPara(&HA, 1, 1) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        If SendUploadPara(&HA, 2, 1) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        If SendUploadPara(&HA, 3, 1) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        ' The reply to parameter 4 reaches Case 3 in doWithUpload, which sets isHaveData.
        If SendUploadPara(&HA, 4, 1) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If

        newListViewCan2()    'can2
        If SendUploadPara(&HA, 1, 2) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        If SendUploadPara(&HA, 2, 2) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        If SendUploadPara(&HA, 3, 2) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        If SendUploadPara(&HA, 4, 2) Then  'if can send 
            doWithUpload()
        Else
            Exit Sub
        End If
        MsgBox("UpLoad Data Success!")
    End Sub

    ''' <summary>
    ''' Builds a frame with &amp;H10 at index 0, &amp;H8 at 3, com at 5, para at 6 and p2 at 7, all
    ''' other bytes zero. For example, SendUploadPara(&amp;HA, 2, 1) sends 10 00 00 08 00 0A 02 01
    ''' 00 00 00 00 00. Returns True on RecOK. After 4 seconds it closes the socket and returns
    ''' False.
    ''' </summary>
    Public Function SendUploadPara(ByVal com As Byte, ByVal para As Byte, ByVal p2 As Byte) As Boolean
        Dim msendData(100) As Byte
        'Command
        msendData(0) = &H10
        msendData(1) = &H0
        msendData(2) = &H0
        msendData(3) = &H8
        msendData(4) = &H0
        msendData(5) = com
        msendData(6) = para
        msendData(7) = p2
        msendData(8) = &H0
        msendData(9) = &H0
        msendData(10) = &H0
        msendData(11) = &H0
        msendData(12) = &H0
        RecOK = False
        SendData(msendData, 0, 13)
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecOK = True Then
                Return True
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("Upload Device Param Fault!")
                Return False
            End If
        Loop
    End Function

    ''' <summary>
    ''' Row order matters: doWithUpload, DownLoadPara and btnSaveAs_Click address rows 0 to 2 by
    ''' index. The row names also serve as keys in saved files.
    ''' </summary>
    Public Sub newListViewComm()
        ListViewComm.Items.Clear()
        ListViewComm.Items.Add("IP Address", "IP Address", 0)
        ListViewComm.Items("IP Address").SubItems.Add(" ")
        ListViewComm.Items.Add("Subnet Mask", "Subnet Mask", 0)
        ListViewComm.Items("Subnet Mask").SubItems.Add(" ")
        ListViewComm.Items.Add("GateWay", "GateWay", 0)
        ListViewComm.Items("GateWay").SubItems.Add(" ")
    End Sub

    ''' <summary>
    ''' Rows 0 to 3 are port, baud, mode and filter count. doWithUpload and DownLoadPara map device
    ''' parameters onto these indexes.
    ''' </summary>
    Public Sub newListViewCan1()
        ListViewCan1.Items.Clear()
        ListViewCan1.Items.Add("Tcp Port", "Tcp Port", 0)
        ListViewCan1.Items("Tcp Port").SubItems.Add(" ")
        ListViewCan1.Items.Add("Can Baud", "Can Baud", 0)
        ListViewCan1.Items("Can Baud").SubItems.Add(" ")
        ListViewCan1.Items.Add("Can Mode", "Can Mode", 0)
        ListViewCan1.Items("Can Mode").SubItems.Add(" ")
        ListViewCan1.Items.Add("Can Filter", "Can Filter", 0)
        ListViewCan1.Items("Can Filter").SubItems.Add(" ")
    End Sub

    Public Sub newListViewCan2()
        ListViewCan2.Items.Clear()
        ListViewCan2.Items.Add("Tcp Port", "Tcp Port", 0)
        ListViewCan2.Items("Tcp Port").SubItems.Add(" ")
        ListViewCan2.Items.Add("Can Baud", "Can Baud", 0)
        ListViewCan2.Items("Can Baud").SubItems.Add(" ")
        ListViewCan2.Items.Add("Can Mode", "Can Mode", 0)
        ListViewCan2.Items("Can Mode").SubItems.Add(" ")
        ListViewCan2.Items.Add("Can Filter", "Can Filter", 0)
        ListViewCan2.Items("Can Filter").SubItems.Add(" ")
    End Sub

    ''' <summary>
    ''' Decodes the reply left in readBuffer. Byte 5 minus 2 selects the group: a reply with &amp;HD
    ''' at index 5 gives &amp;HB (network rows), and one with &amp;HA gives &amp;H8 (CAN rows). Byte
    ''' 6 minus 1 selects the row, and the data starts at index 9. A reply that matches no case
    ''' changes nothing.
    ''' </summary>
    Public Sub doWithUpload()
        Dim i As Integer = 0
        Dim IPstr As String = ""
        Dim maskstr As String = ""
        Dim getwaystr As String = ""
        Dim mValue As UInt32 = 0
        If (readBuffer(0) = &H10) And (readBuffer(3) = &H8) Then   'judege data head   4-11bytes
            Dim pos As Integer = readBuffer(5) - 2
            Select Case pos
                Case &HB   'nettest
                    i = 9      'pointer to data index
                    Select Case readBuffer(6) - 1
                        Case 0
                            ' Str puts a leading space before non-negative numbers, so 192, 168,
                            ' 1, 10 display as " 192. 168. 1. 10". Val in DownLoadPara skips those
                            ' spaces when reading the value back.
                            IPstr = Str(readBuffer(i)) & "." & Str(readBuffer(i + 1)) & "." & Str(readBuffer(i + 2)) & "." & Str(readBuffer(i + 3))
                            ListViewComm.Items(0).SubItems(1).Text = IPstr
                        Case 1
                            maskstr = Str(readBuffer(i)) & "." & Str(readBuffer(i + 1)) & "." & Str(readBuffer(i + 2)) & "." & Str(readBuffer(i + 3))
                            ListViewComm.Items(1).SubItems(1).Text = maskstr
                        Case 2
                            getwaystr = Str(readBuffer(i)) & "." & Str(readBuffer(i + 1)) & "." & Str(readBuffer(i + 2)) & "." & Str(readBuffer(i + 3))
                            ListViewComm.Items(2).SubItems(1).Text = getwaystr
                        Case Else
                    End Select

                Case &H8  'Comm  
                    i = 9      'pointer to data index
                    mValue = 0
                    ' Only channel bytes 1 and 2 are decoded. Any other channel leaves the rows
                    ' and gCANSet untouched.
                    If (readBuffer(7) = 1 Or readBuffer(7) = 2) Then
                        ' Assembles bytes 9 to 12 little-endian, with byte 12 most significant.
                        ' For example, 80 56 00 00 gives &H5680 = 22144.
                        mValue = readBuffer(i + 3)
                        mValue = (mValue * 256) + readBuffer(i + 2)
                        mValue = (mValue * 256) + readBuffer(i + 1)
                        mValue = mValue * 256 + readBuffer(i)
                        ' Parameter 1 is baud (row 1), 2 is port (row 0), 3 is mode (row 2) and 4
                        ' is filter count (row 3). These numbers match those used by
                        ' btnUpLoad_Click and DownLoadPara.
                        Select Case (readBuffer(6) - 1)
                            Case 1
                                ' Keeps only the low 16 bits, so 70000 would be stored as 4464.
                                gCANSet(readBuffer(7) - 1).TcpPort = mValue Mod 65536
                                If (readBuffer(7) = 1) Then
                                    ListViewCan1.Items(0).SubItems(1).Text = gCANSet(readBuffer(7) - 1).TcpPort.ToString
                                Else
                                    ListViewCan2.Items(0).SubItems(1).Text = gCANSet(readBuffer(7) - 1).TcpPort.ToString
                                End If
                            Case 0
                                gCANSet(readBuffer(7) - 1).CanBaud = mValue
                                If (readBuffer(7) = 1) Then
                                    ' Baud is shown in decimal like the other CAN values, so
                                    ' DownLoadPara's Val reads it back unchanged.
                                    ListViewCan1.Items(1).SubItems(1).Text = gCANSet(readBuffer(7) - 1).CanBaud.ToString
                                Else
                                    ListViewCan2.Items(1).SubItems(1).Text = gCANSet(readBuffer(7) - 1).CanBaud.ToString
                                End If
                            Case 2
                                ' Mod 256 keeps the low byte so the value fits the Byte field. The
                                ' filter count below is reduced the same way.
                                gCANSet(readBuffer(7) - 1).CanMode = mValue Mod 256
                                If (readBuffer(7) = 1) Then
                                    ListViewCan1.Items(2).SubItems(1).Text = gCANSet(readBuffer(7) - 1).CanMode.ToString
                                Else
                                    ListViewCan2.Items(2).SubItems(1).Text = gCANSet(readBuffer(7) - 1).CanMode.ToString
                                End If
                            Case 3
                                gCANSet(readBuffer(7) - 1).CanFilterNum = mValue Mod 256
                                If (readBuffer(7) = 1) Then
                                    ListViewCan1.Items(3).SubItems(1).Text = gCANSet(readBuffer(7) - 1).CanFilterNum.ToString
                                Else
                                    ListViewCan2.Items(3).SubItems(1).Text = gCANSet(readBuffer(7) - 1).CanFilterNum.ToString
                                End If
                                isHaveData = True
                        End Select
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Shows the list view that matches the selected child node. Selecting the root node, whose
    ''' text is the IP address, matches no case and only updates labItems.
    ''' </summary>
    Private Sub TreeViewDevices_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewDevices.AfterSelect
        labItems.Text = e.Node.Text
        If isHaveData = True Then
            Select Case e.Node.Text
                Case mTVDevice1
                    ListViewComm.Visible = True
                    ListViewComm.Dock = DockStyle.Fill
                    ListViewCan1.Visible = False
                    ListViewCan2.Visible = False
                    panelComm.Visible = True
                    panelRec.Visible = False
                    panelSend.Visible = False
                    panelComm.Dock = DockStyle.Fill
                Case mTVDevice2
                    ListViewComm.Visible = False
                    ListViewCan1.Visible = True
                    ListViewCan2.Visible = False
                    ListViewCan1.Dock = DockStyle.Fill
                    panelComm.Visible = True
                    panelRec.Visible = False
                    panelSend.Visible = False
                Case mTVDevice3
                    ListViewComm.Visible = False
                    ListViewCan1.Visible = False
                    ListViewCan2.Visible = True
                    ListViewCan2.Dock = DockStyle.Fill
                    panelComm.Visible = True
                    panelRec.Visible = False
                    panelSend.Visible = False
            End Select
            ' Runs after every case and hides panelComm again, so the edit panel appears only when
            ' a list view gets focus.
            panelComm.Visible = False
            PanelBottom.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Swaps the bottom panel for the edit panel while this list has focus. The other two list
    ''' views do the same.
    ''' </summary>
    Private Sub ListViewCan1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewCan1.GotFocus
        panelComm.Visible = True
        PanelBottom.Visible = False
    End Sub

    ''' <summary>
    ''' Copies the selected row's name and value into the edit controls. Setting txtComEdit.Text
    ''' here raises txtComEdit_TextChanged.
    ''' </summary>
    Private Sub ListViewCan1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewCan1.SelectedIndexChanged
        Dim lsvSelectedItems As ListView.SelectedListViewItemCollection = ListViewCan1.SelectedItems
        Dim lsiListViewItem As ListViewItem
        If lsvSelectedItems.Count <> 1 Then Exit Sub
        For Each lsiListViewItem In lsvSelectedItems
            labComName.Text = lsiListViewItem.SubItems(0).Text
            txtComEdit.Text = lsiListViewItem.SubItems(1).Text
        Next
    End Sub

    Private Sub ListViewComm_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewComm.GotFocus
        panelComm.Visible = True
        PanelBottom.Visible = False
    End Sub

    Private Sub ListViewComm_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewComm.SelectedIndexChanged
        Dim lsvSelectedItems As ListView.SelectedListViewItemCollection = ListViewComm.SelectedItems
        Dim lsiListViewItem As ListViewItem
        If lsvSelectedItems.Count <> 1 Then Exit Sub
        For Each lsiListViewItem In lsvSelectedItems
            labComName.Text = lsiListViewItem.SubItems(0).Text
            txtComEdit.Text = lsiListViewItem.SubItems(1).Text
        Next
    End Sub

    ''' <summary>
    ''' Also fires when a selection copies a value in. The text then matches and the row keeps its
    ''' color, so only edited rows turn UpdateColor. Only a single selected row copies its value
    ''' in, so that it is not written into other selected rows.
    ''' </summary>
    Private Sub txtComEdit_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtComEdit.TextChanged
        Dim lsvSelectedItems As ListView.SelectedListViewItemCollection = ListViewComm.SelectedItems
        Dim lsiListViewItem As ListViewItem
        Dim tmpstr As String
        ' AfterSelect leaves only one list view visible, so an edit normally goes into the rows of
        ' that one list.
        If ListViewComm.Visible = True Then
            lsvSelectedItems = ListViewComm.SelectedItems
            For Each lsiListViewItem In lsvSelectedItems
                tmpstr = lsiListViewItem.SubItems(1).Text   'save previous str
                lsiListViewItem.SubItems(1).Text = txtComEdit.Text
                If tmpstr <> lsiListViewItem.SubItems(1).Text Then lsiListViewItem.BackColor = UpdateColor
            Next
        End If
        If ListViewCan1.Visible = True Then
            lsvSelectedItems = ListViewCan1.SelectedItems
            For Each lsiListViewItem In lsvSelectedItems
                tmpstr = lsiListViewItem.SubItems(1).Text   'save previous str
                lsiListViewItem.SubItems(1).Text = txtComEdit.Text
                If tmpstr <> lsiListViewItem.SubItems(1).Text Then lsiListViewItem.BackColor = UpdateColor
            Next
        End If
        If ListViewCan2.Visible = True Then
            lsvSelectedItems = ListViewCan2.SelectedItems
            For Each lsiListViewItem In lsvSelectedItems
                tmpstr = lsiListViewItem.SubItems(1).Text   'save previous str
                lsiListViewItem.SubItems(1).Text = txtComEdit.Text
                If tmpstr <> lsiListViewItem.SubItems(1).Text Then lsiListViewItem.BackColor = UpdateColor
            Next
        End If
    End Sub

    Private Sub ListViewCan2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewCan2.GotFocus
        panelComm.Visible = True
        PanelBottom.Visible = False
    End Sub

    Private Sub ListViewCan2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewCan2.SelectedIndexChanged
        Dim lsvSelectedItems As ListView.SelectedListViewItemCollection = ListViewCan2.SelectedItems
        Dim lsiListViewItem As ListViewItem
        If lsvSelectedItems.Count <> 1 Then Exit Sub
        For Each lsiListViewItem In lsvSelectedItems
            labComName.Text = lsiListViewItem.SubItems(0).Text
            txtComEdit.Text = lsiListViewItem.SubItems(1).Text
        Next
    End Sub

    '------download
    Private Sub btnDownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownLoad.Click
        ' The success message needs every frame acknowledged. A timeout inside SendDownPara has
        ' already shown its own message by the time False comes back.
        Try
            If DownLoadPara() Then
                MsgBox("Download data Success!")
            End If
        Catch ex As Exception
            ' A row that does not parse, such as an address with fewer than four parts or a part
            ' above 255, stops the download before the final save command.
            MsgBox("Download data Fault! " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends each row as four data bytes through SendDownPara: network rows with command 12, CAN
    ''' rows with command 2 and channel byte 1 or 2, and finally a frame with command &amp;HE and
    ''' zero data. It stops and returns False at the first frame without an acknowledgement.
    ''' </summary>
    Public Function DownLoadPara() As Boolean
        Dim param(200) As Byte
        Dim data(100) As String

        ' Each address row must hold at least four dot-separated parts, each 0 to 255, or the
        ' index or the conversion to Byte throws to btnDownLoad_Click. Val turns a blank or
        ' non-numeric part into 0.
        data = ListViewComm.Items(0).SubItems(1).Text.Split(".")   'spilt char '.'
        Dim mValue As UInt32
        Dim i As Integer
        i = 0
        While i < 4
            ' Val returns a Double. Assigning it to a Byte rounds it, so " 192" becomes 192.
            param(i) = Val(data(i))
            i = i + 1
        End While
        If (SendDownPara(12, 1, 0, param) = False) Then Return False
        data = ListViewComm.Items(1).SubItems(1).Text.Split(".")   'spilt char '.'
        i = 0
        While i < 4
            param(i) = Val(data(i))
            i = i + 1
        End While
        If (SendDownPara(12, 2, 0, param) = False) Then Return False
        data = ListViewComm.Items(2).SubItems(1).Text.Split(".")   'spilt char '.'
        i = 0
        While i < 4
            param(i) = Val(data(i))
            i = i + 1
        End While
        If (SendDownPara(12, 3, 0, param) = False) Then Return False

        'can1
        mValue = Val(ListViewCan1.Items(0).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = (mValue \ (256)) Mod 256
        param(2) = 0
        param(3) = 0
        If (SendDownPara(2, 2, 1, param) = False) Then Return False
        ' Baud is sent as all four bytes, little-endian. For example, 500000 = &H7A120 becomes 20
        ' A1 07 00.
        mValue = Val(ListViewCan1.Items(1).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = (mValue \ (256)) Mod 256
        param(2) = (mValue \ (65536)) Mod 256
        param(3) = (mValue \ (16777216)) Mod 256
        If (SendDownPara(2, 1, 1, param) = False) Then Return False


        ' Mode and filter count send only the low byte, which matches the Mod 256 applied by
        ' doWithUpload on upload.
        mValue = Val(ListViewCan1.Items(2).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = 0
        param(2) = 0
        param(3) = 0
        If (SendDownPara(2, 3, 1, param) = False) Then Return False
        mValue = Val(ListViewCan1.Items(3).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = 0
        param(2) = 0
        param(3) = 0
        If (SendDownPara(2, 4, 1, param) = False) Then Return False


        'can2
        mValue = Val(ListViewCan2.Items(0).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = (mValue \ (256)) Mod 256
        param(2) = 0
        param(3) = 0
        If (SendDownPara(2, 2, 2, param) = False) Then Return False
        mValue = Val(ListViewCan2.Items(1).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = (mValue \ (256)) Mod 256
        param(2) = (mValue \ (65536)) Mod 256
        param(3) = (mValue \ (16777216)) Mod 256
        If (SendDownPara(2, 1, 2, param) = False) Then Return False


        mValue = Val(ListViewCan2.Items(2).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = 0
        param(2) = 0
        param(3) = 0
        If (SendDownPara(2, 3, 2, param) = False) Then Return False
        mValue = Val(ListViewCan2.Items(3).SubItems(1).Text)
        param(0) = mValue Mod 256
        param(1) = 0
        param(2) = 0
        param(3) = 0
        If (SendDownPara(2, 4, 2, param) = False) Then Return False
        param(0) = 0
        param(1) = 0
        param(2) = 0
        param(3) = 0
        ' The last frame carries command &HE with all four data bytes zero.
        If (SendDownPara(&HE, 1, 0, param) = False) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Uses the same layout as SendUploadPara, with p3(0) to p3(3) placed at indexes 9 to 12. p3
    ''' must therefore have at least four elements.
    ''' </summary>
    Public Function SendDownPara(ByVal com As Byte, ByVal para As Byte, ByVal p2 As Byte, ByVal p3() As Byte) As Boolean
        Dim msendData(100) As Byte
        'Command
        msendData(0) = &H10
        msendData(1) = &H0
        msendData(2) = &H0
        msendData(3) = &H8
        msendData(4) = &H0
        msendData(5) = com
        msendData(6) = para
        msendData(7) = p2
        msendData(8) = &H0
        msendData(9) = p3(0)
        msendData(10) = p3(1)
        msendData(11) = p3(2)
        msendData(12) = p3(3)
        RecOK = False
        SendData(msendData, 0, 13)
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecOK = True Then
                Return True
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("down Device Param Fault!")
                Return False
            End If
        Loop
    End Function
    '-------------------------------Modus function----------------------------------end---------------------------------------

    Private Sub TimerStatus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStatus.Tick
        Exit Sub
    End Sub

    ''' <summary>
    ''' Writes an INI-style text with sections [Setting], [CAN1] and [CAN2] and one "name=value"
    ''' line per row. The row names are the same keys btnOpen_Click later passes to ReadINI. All 3 +
    ''' 4 + 4 rows must exist, or the item indexing throws.
    ''' </summary>
    Private Sub btnSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAs.Click
        Dim mString As String = ""
        Dim index As Integer
        mString = "[Setting]" & vbCrLf
        For index = 0 To 2
            mString = mString & ListViewComm.Items(index).SubItems(0).Text & "=" & ListViewComm.Items(index).SubItems(1).Text & vbCrLf
        Next
        mString = mString & "[CAN1]" & vbCrLf
        For index = 0 To 3
            mString = mString & ListViewCan1.Items(index).SubItems(0).Text & "=" & ListViewCan1.Items(index).SubItems(1).Text & vbCrLf
        Next
        mString = mString & "[CAN2]" & vbCrLf
        For index = 0 To 3
            mString = mString & ListViewCan2.Items(index).SubItems(0).Text & "=" & ListViewCan2.Items(index).SubItems(1).Text & vbCrLf
        Next

        Dim mySaveFileStream As System.IO.StreamWriter
        SaveFileDialog1.InitialDirectory = Application.StartupPath
        SaveFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.RestoreDirectory = True
        SaveFileDialog1.FileName = ""
        If (SaveFileDialog1.ShowDialog <> Windows.Forms.DialogResult.OK) Then
            Exit Sub
        Else
            ' False overwrites any existing file. The text is encoded with the gb2312 code page.
            mySaveFileStream = New System.IO.StreamWriter(SaveFileDialog1.FileName, False, System.Text.Encoding.GetEncoding("gb2312"))
            mySaveFileStream.Write(mString)
            mySaveFileStream.Close()
            MsgBox("Save As Success!")
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the tree with the file's IP Address value as root text, recreates the rows, and
    ''' fills each value from ReadINI using the section name and the row's own name. Nothing is sent
    ''' to the device; btnDownLoad_Click does that.
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        Dim index As Integer
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If (OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK) Then
            Dim szFileName As String

            Dim ip As String

            szFileName = OpenFileDialog1.FileName
            ip = ReadINI(szFileName, "Setting", "IP Address")
            TreeViewDevices.Nodes.Clear()
            TreeViewDevices.Nodes.Add("1", ip, 1, 1)
            TreeViewDevices.Nodes.Item("1").Nodes.Add(mTVDevice1)
            TreeViewDevices.Nodes.Item("1").Nodes.Add(mTVDevice2)
            TreeViewDevices.Nodes.Item("1").Nodes.Add(mTVDevice3)
            TreeViewDevices.Nodes.Item("1").ExpandAll()
            newListViewComm()
            For index = 0 To 2
                ListViewComm.Items(index).SubItems(1).Text = ReadINI(szFileName, "Setting", ListViewComm.Items(index).SubItems(0).Text)
            Next

            newListViewCan1()
            For index = 0 To 3
                ListViewCan1.Items(index).SubItems(1).Text = ReadINI(szFileName, "CAN1", ListViewCan1.Items(index).SubItems(0).Text)
            Next

            newListViewCan2()
            For index = 0 To 3
                ListViewCan2.Items(index).SubItems(1).Text = ReadINI(szFileName, "CAN2", ListViewCan2.Items(index).SubItems(0).Text)
            Next
            isHaveData = True
        End If

    End Sub

    ''' <summary>
    ''' Sends four frames that start with &amp;HAA &amp;H1E. Each frame is built from 6-byte entries
    ''' at offset 2 + 6 * i, whose first byte is the group (1 to 4) and second byte the entry number
    ''' (i + 1). The first 32 bytes of the array are sent each time. A fifth frame, &amp;HAA
    ''' &amp;H24, follows. The handler waits only after that fifth frame.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim Data(&H154) As Byte
        Data(0) = &HAA
        Data(1) = &H1E
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date
        For i As Int16 = 0 To 5
            Data(2 + 6 * i) = 01
            Data(3 + 6 * i) = i + 1
            Data(4 + 6 * i) = &H40
            Data(5 + 6 * i) = &H0
            Data(6 + 6 * i) = &H0
            Data(7 + 6 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        ' The frame before each send is not awaited. The loop at the end ends on the first
        ' &HAA-led chunk that arrives after the last reset.
        SendData(Data, 0, 32)
        Data(0) = &HAA
        Data(1) = &H1E
        For i As Int16 = 0 To 5
            Data(2 + 6 * i) = &H2
            Data(3 + 6 * i) = i + 1
            Data(4 + 6 * i) = &H0
            Data(5 + 6 * i) = &H0
            Data(6 + 6 * i) = &H0
            Data(7 + 6 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, 32)
        Data(0) = &HAA
        Data(1) = &H1E
        For i As Int16 = 0 To 5
            Data(2 + 6 * i) = &H3
            Data(3 + 6 * i) = i + 1
            Data(4 + 6 * i) = &H0
            Data(5 + 6 * i) = &H0
            Data(6 + 6 * i) = &H0
            Data(7 + 6 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, 32)
        Data(0) = &HAA
        Data(1) = &H1E
        For i As Int16 = 0 To 5
            Data(2 + 6 * i) = &H4
            Data(3 + 6 * i) = i + 1
            Data(4 + 6 * i) = &H0
            Data(5 + 6 * i) = &H0
            Data(6 + 6 * i) = &H0
            Data(7 + 6 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, 32)

        ' Three 12-byte entries at offset 2 + 12 * i fill indexes 2 to 37. The length 12 * 3 + 2 =
        ' 38 sends all of them.
        Data(0) = &HAA
        Data(1) = &H24
        For i As Int16 = 0 To 2
            Data(2 + 12 * i) = &H5
            Data(3 + 12 * i) = i + 1
            Data(4 + 12 * i) = &H40
            Data(5 + 12 * i) = &H60
            Data(6 + 12 * i) = i
            Data(7 + 12 * i) = &H2
            Data(8 + 12 * i) = &H0
            Data(9 + 12 * i) = &H0
            Data(10 + 12 * i) = &H0
            Data(11 + 12 * i) = i
            Data(12 + 12 * i) = &H1
            Data(13 + 12 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, (12 * 3) + 2)
        iRecStartTime = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecCanopen = True Then
                labTest.Text = recCOStr
                Exit Do
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                ' Unlike the configuration requests, a timeout here only shows a message and keeps
                ' the socket open.
                MsgBox("tcp send no recevie!")
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Sends a single group-2 frame, laid out like the second frame of Button2_Click. It then shows
    ''' the hex of the first &amp;HAA-led reply within 4 seconds.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim Data(&H154) As Byte
        Data(0) = &HAA
        Data(1) = &H1E
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date
        For i As Int16 = 0 To 5
            Data(2 + 6 * i) = &H2
            Data(3 + 6 * i) = i + 1
            Data(4 + 6 * i) = &H0
            Data(5 + 6 * i) = &H0
            Data(6 + 6 * i) = &H0
            Data(7 + 6 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, 32)
        iRecStartTime = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecCanopen = True Then
                labTest.Text = recCOStr
                Exit Do
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                MsgBox("tcp send no recevie!")
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Same as Button3_Click, but with group byte 3.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim Data(&H154) As Byte
        Data(0) = &HAA
        Data(1) = &H1E
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date

        For i As Int16 = 0 To 5
            Data(2 + 6 * i) = &H3
            Data(3 + 6 * i) = i + 1
            Data(4 + 6 * i) = &H0
            Data(5 + 6 * i) = &H0
            Data(6 + 6 * i) = &H0
            Data(7 + 6 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, 32)
        iRecStartTime = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecCanopen = True Then
                labTest.Text = recCOStr
                Exit Do
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                MsgBox("tcp send no recevie!")
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Same as Button3_Click, but with group byte 4.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim Data(&H154) As Byte
        Data(0) = &HAA
        Data(1) = &H1E
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date

        For i As Int16 = 0 To 5
            Data(2 + 6 * i) = &H4
            Data(3 + 6 * i) = i + 1
            Data(4 + 6 * i) = &H0
            Data(5 + 6 * i) = &H0
            Data(6 + 6 * i) = &H0
            Data(7 + 6 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, 32)
        iRecStartTime = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecCanopen = True Then
                labTest.Text = recCOStr
                Exit Do
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                MsgBox("tcp send no recevie!")
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Sends only the 38-byte &amp;HAA &amp;H24 frame that ends Button2_Click, then waits for a
    ''' reply the same way.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Dim Data(&H154) As Byte
        Data(0) = &HAA
        Data(1) = &H24
        Dim iTimeDiff As TimeSpan
        Dim iRecStartTime As Date
        For i As Int16 = 0 To 2
            Data(2 + 12 * i) = &H5
            Data(3 + 12 * i) = i + 1
            Data(4 + 12 * i) = &H40
            Data(5 + 12 * i) = &H60
            Data(6 + 12 * i) = i
            Data(7 + 12 * i) = &H2
            Data(8 + 12 * i) = &H0
            Data(9 + 12 * i) = &H0
            Data(10 + 12 * i) = &H0
            Data(11 + 12 * i) = i
            Data(12 + 12 * i) = &H1
            Data(13 + 12 * i) = &H0
        Next
        RecCanopen = False
        recCOStr = ""
        SendData(Data, 0, (12 * 3) + 2)
        iRecStartTime = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecCanopen = True Then
                labTest.Text = recCOStr
                Exit Do
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                MsgBox("tcp send no recevie!")
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Reads a chosen .bin file and sends it in three stages: a start frame (10, 1), chunk frames
    ''' (10, 2), and an end frame (10, 3) that carries the total length. Both the start and end
    ''' frames need a reply with matching first two bytes. Chunk frames get no reply check. The file
    ''' must fit in the 40961-byte buffer, otherwise Read throws out of this method.
    ''' </summary>
    Public Function downApp() As Boolean
        Dim data(40960) As Byte
        Dim dat() As Byte
        Dim iTimeDiff As TimeSpan
        Dim j, i As Integer
        Dim tmpStr As String
        Dim iRecStartTime As Date
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.bin)|*.bin"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If (OpenFileDialog1.ShowDialog <> Windows.Forms.DialogResult.OK) Then
            Return False
        Else
            tmpStr = OpenFileDialog1.FileName
            Using mFileOperator As System.IO.FileStream = System.IO.File.OpenRead(tmpStr)
                j = mFileOperator.Length
                i = mFileOperator.Read(data, 0, j)
            End Using
        End If
        Dim k As Integer

        ReDim dat(300)
        dat(0) = 10
        dat(1) = 1
        dat(2) = 0
        dat(3) = 0
        dat(4) = 0
        dat(5) = 0
        dat(6) = 0
        dat(7) = 0
        dat(8) = 0
        dat(9) = 0
        appRecOK = False
        ' The reply must start with 10 and 1. Any other reply that sets appRecOK makes the method
        ' return False without closing the socket.
        SendData(dat, 0, 10)
        iRecStartTime = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If appRecOK = True Then
                If (readBuffer(0) = 10 And (readBuffer(1) = 1)) Then
                    Exit Do
                Else
                    Return False
                End If
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("down Device app Fault!")
                Return False
            End If
        Loop
        ' msub is the running byte offset sent with each chunk. As a UInt16 it can count up to
        ' 65535, which covers the whole 40961-byte buffer.
        Dim msub As UInt16 = 0
        Dim flag As Byte = 0
        Dim len As Byte = 128  'data buffer size

        ' For 300 bytes the chunk lengths are 128, 128 and 44, and flag ends the loop after the
        ' third. For exactly 256 bytes the second chunk is the last, so the upper bound j \ len is
        ' never reached.
        For k = 0 To j \ len    'times of 128 to send
            dat(0) = 10
            dat(1) = 2
            dat(2) = msub Mod 256
            ' The offset goes into index 2 (low byte) and index 3 (high byte). For example, offset
            ' 256 is sent as 0 and 1.
            dat(3) = msub \ 256
            If j - len > (k * len) Then
                dat(4) = len
            Else
                dat(4) = (j - (k * len))
                flag = 1
            End If
            msub = msub + dat(4)

            For m As Int16 = 0 To dat(4) - 1
                dat(5 + m) = data(m + (k * len))
            Next
            appRecOK = False
            ' Every chunk frame is 133 bytes long. For a short final chunk, dat(4) holds the valid
            ' length, and the remaining bytes still hold data from earlier chunks.
            SendData(dat, 0, len + 5)
            ' Chunks are paced by a fixed 100 ms pause instead of a reply, and appRecOK is not
            ' checked until the end frame.
            Thread.Sleep(100)
            Application.DoEvents()
            iRecStartTime = Now
            If flag = 1 Then  'out of send
                Exit For
            End If
            ' The flag exit comes before this line, so the line runs only when j is above 128 and
            ' the divisor j \ len is at least 1. The Double quotient is rounded into the Integer
            ' Value.
            ProgressBar1.Value = (k * 100) / (j \ len)
            labProcess.Text = ProgressBar1.Value.ToString + "%"
        Next
        ' One second pause before the end frame.
        Thread.Sleep(1000)
        Application.DoEvents()      'to recvice data
        dat(0) = 10
        dat(1) = 3
        ' The end frame carries the total byte count little-endian. For example, 300 = &H12C is
        ' sent as 44 and 1.
        dat(2) = msub Mod 256
        dat(3) = msub \ 256
        dat(4) = 0
        dat(5) = 0
        dat(6) = 0
        dat(7) = 0
        dat(8) = 0
        dat(9) = 0
        appRecOK = False
        SendData(dat, 0, 10)
        iRecStartTime = Now
        Do
            Thread.Sleep(1)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If appRecOK = True Then
                If ((readBuffer(0) = 10) And (readBuffer(1) = 3)) Then
                    Exit Do
                Else
                    Return False
                End If

            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("down app Fault!")
                Return False
            End If
        Loop
        ProgressBar1.Value = 100
        labProcess.Text = "100%"
        Return True
    End Function

    Dim mdeviceSn As String = ""
    ''' <summary>
    ''' Sends a 10-byte frame (10, 4). On a reply that starts with 10 and 4, it takes 11 characters
    ''' from indexes 5 to 15 into mdeviceSn and labSn. Any other reply shows a message. A timeout
    ''' closes the socket without a message.
    ''' </summary>
    Public Sub getSN()
        Dim dat(300) As Byte

        Dim i As Byte
        Dim iTimeDiff As TimeSpan
        dat(0) = 10
        dat(1) = 4
        dat(2) = 0
        dat(3) = 0
        dat(4) = 0
        dat(5) = 0
        dat(6) = 0
        dat(7) = 0
        dat(8) = 0
        dat(9) = 0
        appRecOK = False
        mdeviceSn = ""
        SendData(dat, 0, 10)
        Dim iRecStartTime As Date = Now
        Do
            Thread.Sleep(1)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime

            If appRecOK = True Then
                If ((readBuffer(0) = 10) And (readBuffer(1) = 4)) Then
                    For i = 0 To 10
                        mdeviceSn = mdeviceSn & Chr(readBuffer(5 + i))
                    Next
                    labSn.Text = "DeviceSN:" & mdeviceSn
                    Exit Do
                Else
                    MsgBox("Get sn Fault!")
                    Exit Do
                End If
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                Exit Do
            End If
        Loop
    End Sub

    Dim deviceSn As String = ""
    ''' <summary>
    ''' Sends a 13-byte frame with command &amp;H15. On a reply with &amp;H15 at index 5, it builds
    ''' deviceSn from 11 bytes at indexes 7 to 17. Any other reply that sets RecOK leaves deviceSn
    ''' empty. ConnectDevice shows the result.
    ''' </summary>
    Public Sub getSnMode1()
        Dim msendData(100) As Byte
        Dim i As Byte
        Dim iTimeDiff As TimeSpan
        'Command
        msendData(0) = &H10
        msendData(1) = &H0
        msendData(2) = &H0
        msendData(3) = &H8
        msendData(4) = &H0
        msendData(5) = &H15
        msendData(6) = &H0
        msendData(7) = &H0
        msendData(8) = &H0
        msendData(9) = &H0
        msendData(10) = &H0
        msendData(11) = &H0
        msendData(12) = &H0
        RecOK = False
        deviceSn = ""
        SendData(msendData, 0, 13)
        Dim iRecStartTime As Date = Now
        Do
            Thread.Sleep(9)
            Application.DoEvents()
            iTimeDiff = Now - iRecStartTime
            If RecOK = True Then
                If (readBuffer(0) = &H10) And (readBuffer(5) = &H15) Then    'backdata ok
                    For i = 0 To 10  'obtain device sn 
                        ' Each byte becomes one character through Chr, with no trimming, so zero
                        ' bytes end up in the string as they are.
                        deviceSn = deviceSn & Chr(readBuffer(7 + i))
                    Next
                End If
                Exit Do
            ElseIf iTimeDiff.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("tcp connect getsn Fault!")
                'disconnect tcp
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Runs the application download and then hides the progress panel, whether downApp returned
    ''' True or False.
    ''' </summary>
    Private Sub btnOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        If downApp() = False Then
            MsgBox("down app fault")
        Else
            MsgBox("down app success")
        End If
        PanelDownPro.Visible = False
    End Sub

    ''' <summary>
    ''' Only prepares the download: it resets the progress bar, shows the panel and reads the serial
    ''' number through getSN. The transfer itself starts from btnOpenFile_Click.
    ''' </summary>
    Private Sub btnDownApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownApp.Click
        ProgressBar1.Value = 0
        PanelDownPro.Visible = True
        getSN()
    End Sub

    Private Sub Panel5_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Panel5.Paint

    End Sub
End Class
