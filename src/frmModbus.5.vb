' Builds the device configuration and firmware-download commands for this form, and moves its
' three list views between the screen, INI-style .cfg files and the socket. Each configuration
' command begins with the same 13-byte prefix, and the last byte of that prefix selects the block:
' 1 for the network rows of ListViewComm, 2 for the receive table, 3 for the transmit table and 4
' for the connection timer's request. The list views are flattened into comma-separated rows,
' either plain for packing by GetMapValue/GetMapValue2 or keyed by zero-based index for saving,
' and btnOpen_Click reads the keyed form back. btnDownApp_Click shows the progress panel and reads
' the serial number, and btnOpenFile_Click runs downApp. downApp sends a start command, then
' 128-byte code blocks, then a length check, polling appRecOK and readBuffer while
' Application.DoEvents keeps the form responsive.
Imports System
Imports System.Net.sockets
Imports System.Threading
Partial Public Class frmModbus
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Pairs an IP address and a subnet mask as byte arrays of no fixed length.
  ''' </summary>
  Public Structure CONF
    Dim IP() As Byte
    Dim Mask() As Byte
  End Structure

#Region "0218命令"
  '串口参数设置
  Public Sub DownLoadCom()
    ' The buffer has 201 bytes, but this command fills and sends only the first 38: a 14-byte
    ' prefix plus four 6-byte records.
    Dim cmd(200) As Byte
    ' Bytes 0-9 are the same fixed sequence used by DownLoadRec and DownLoadSend, and the timer's
    ' request differs from it only in byte 7.
    cmd(0) = &H43
    cmd(1) = &H4F
    cmd(2) = &H4E
    cmd(3) = &H46
    cmd(4) = &H49
    cmd(5) = &H47
    cmd(6) = &H5F
    cmd(7) = &H53
    cmd(8) = &H45
    cmd(9) = &H54
    cmd(10) = &H0
    cmd(11) = &H0
    ' Byte 12 selects the block (1 here). Byte 13 is an extra zero that only this command carries,
    ' because DownLoadRec and DownLoadSend start their payload at index 13.
    cmd(12) = &H1
    cmd(13) = &H0
    Dim mIndex As Int16 = 0
    Dim l() As String
    ' mIndex points at the last byte written. Each field is a 6-byte record at mIndex+1 made of 5,
    ' a field id (3 to 6 in row order), and four value bytes, after which mIndex moves on by 6.
    mIndex = 13

    '//设备IP
    cmd(mIndex + 1) = &H5
    cmd(mIndex + 2) = &H3
    ' Rows 0 to 2 of ListViewComm hold dotted addresses in column 1, and each needs at least four
    ' dot-separated parts for l(0) to l(3).
    Dim mStr As String = ListViewComm.Items(0).SubItems(1).Text
    l = mStr.Split(".")

    For i As Integer = 0 To 3
      cmd(mIndex + 3 + i) = Val(l(i))
    Next
    mIndex += 6


    '//设备子网掩码
    cmd(mIndex + 1) = &H5
    cmd(mIndex + 2) = &H4
    mStr = ListViewComm.Items(1).SubItems(1).Text
    l = mStr.Split(".")
    For i As Integer = 0 To 3
      cmd(mIndex + 3 + i) = Val(l(i))
    Next
    mIndex += 6

    '//设备默认网关
    cmd(mIndex + 1) = &H5
    cmd(mIndex + 2) = &H5
    mStr = ListViewComm.Items(2).SubItems(1).Text
    l = mStr.Split(".")
    For i As Integer = 0 To 3
      cmd(mIndex + 3 + i) = Val(l(i))
    Next
    mIndex += 6

    '//联网端口
    cmd(mIndex + 1) = &H5
    cmd(mIndex + 2) = &H6
    ' Row 3 holds a number rather than an address and goes out low byte first. For example, 9600 =
    ' 0x2580 gives 0x80, 0x25, 0, 0, because \ binds tighter than Mod.
    Dim mnum As ULong = Val(ListViewComm.Items(3).SubItems(1).Text)
    For i As Integer = 0 To 3
      cmd(mIndex + 3 + i) = CInt(mnum \ (256 ^ i) Mod 256)
    Next
    mIndex += 6
    ' After four records mIndex is 37, so the length 38 covers indexes 0 to 37.
    SendData(cmd, 0, mIndex + 1)

  End Sub

  ''' <summary>
  ''' Joins columns 1-5 of each ListViewRec row with commas and the rows with CRLF, with no line
  ''' break after the last row. Column 0, the row number, is left out, and an empty list gives "".
  ''' </summary>
  Function listRecToStr() As String
    Dim ret As String
    ret = ""

    For mk As Integer = 0 To ListViewRec.Items.Count - 1
      ret = ret & ListViewRec.Items(mk).SubItems(1).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(2).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(3).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(4).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(5).Text
      If mk < ListViewRec.Items.Count - 1 Then
        ret = ret & vbCrLf

      End If

    Next

    Return ret
  End Function


  ''' <summary>
  ''' Produces the same rows as listRecToStr, but each row is prefixed with its key and the row
  ''' count comes first, so the text can be stored as an INI section.
  ''' </summary>
  Function listRecToStr_S() As String
    Dim ret As String
    ' Keys are "NUM" and zero-based row indexes, which are the keys btnOpen_Click reads back.
    ' The row text shown in column 0 is one-based.
    ret = "NUM=" & ListViewRec.Items.Count.ToString & vbCrLf

    For mk As Integer = 0 To ListViewRec.Items.Count - 1
      ret = ret & mk.ToString & "="
      ret = ret & ListViewRec.Items(mk).SubItems(1).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(2).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(3).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(4).Text & ","
      ret = ret & ListViewRec.Items(mk).SubItems(5).Text
      If mk < ListViewRec.Items.Count - 1 Then
        ret = ret & vbCrLf

      End If

    Next

    Return ret
  End Function


  ''' <summary>
  ''' Works like listRecToStr, but for ListViewSend, which carries seven value columns (1-7) per
  ''' row.
  ''' </summary>
  Function listSendToStr() As String
    Dim ret As String

    ret = ""

    For mk As Integer = 0 To ListViewSend.Items.Count - 1
      ret = ret & ListViewSend.Items(mk).SubItems(1).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(2).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(3).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(4).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(5).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(6).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(7).Text
      If mk < ListViewSend.Items.Count - 1 Then
        ret = ret & vbCrLf

      End If

    Next

    Return ret
  End Function


  ''' <summary>
  ''' Keyed form of listSendToStr: a NUM line with the row count, then one "index=columns" line per
  ''' row with a zero-based index. btnOpen_Click reads the transmit section back in this layout.
  ''' </summary>
  Function listSendToStr_S() As String
    Dim ret As String

    ret = "NUM=" & ListViewSend.Items.Count.ToString & vbCrLf
    For mk As Integer = 0 To ListViewSend.Items.Count - 1
      ret = ret & mk.ToString & "="
      ret = ret & ListViewSend.Items(mk).SubItems(1).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(2).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(3).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(4).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(5).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(6).Text & ","
      ret = ret & ListViewSend.Items(mk).SubItems(7).Text
      If mk < ListViewSend.Items.Count - 1 Then
        ret = ret & vbCrLf

      End If

    Next

    Return ret
  End Function

  Public Sub DownLoadRec()
    ' GetMapValue writes from index 13 of this 341-byte buffer, and its return value is taken as
    ' the payload length.
    Dim cmd(340) As Byte
    cmd(0) = &H43
    cmd(1) = &H4F
    cmd(2) = &H4E
    cmd(3) = &H46
    cmd(4) = &H49
    cmd(5) = &H47
    cmd(6) = &H5F
    cmd(7) = &H53
    cmd(8) = &H45
    cmd(9) = &H54
    cmd(10) = &H0
    cmd(11) = &H0
    ' Unlike DownLoadCom, there is no reserved byte 13 here, so the payload begins right after the
    ' block type.
    cmd(12) = &H2
    Dim mIndex As Integer = 0

    ' A zero result is treated as a failure: nothing is sent and a message box is shown.
    mIndex = GetMapValue(listRecToStr(), cmd, (13))
    If mIndex = 0 Then
      MsgBox("读取数据错误Rec!")
      Exit Sub
    End If

    SendData(cmd, 0, 13 + mIndex)
  End Sub


  Public Sub DownLoadSend()
    Dim cmd(340) As Byte
    cmd(0) = &H43
    cmd(1) = &H4F
    cmd(2) = &H4E
    cmd(3) = &H46
    cmd(4) = &H49
    cmd(5) = &H47
    cmd(6) = &H5F
    cmd(7) = &H53
    cmd(8) = &H45
    cmd(9) = &H54
    cmd(10) = &H0
    cmd(11) = &H0
    cmd(12) = &H3
    Dim mIndex As Integer = 0

    ' The transmit table is packed by GetMapValue2 from its seven-column text, with the same
    ' zero-means-failure rule.
    mIndex = GetMapValue2(listSendToStr(), cmd, (13))
    If mIndex = 0 Then
      MsgBox("读取数据错误Send!")
      Exit Sub
    End If

    SendData(cmd, 0, 13 + mIndex)
  End Sub


#End Region

#Region "FormEvents"
  Private Sub btnSendAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendAdd.Click
    ' A new row takes the next one-based number as its text, then seven default columns, with
    ' column 4 set to 100. Deleting rows does not renumber the others, and btnOpen_Click renumbers
    ' from 1.
    Dim ik As Int16 = ListViewSend.Items.Count
    ListViewSend.Items.Add((ik + 1).ToString)
    ListViewSend.Items(ik).SubItems.Add("0")
    ListViewSend.Items(ik).SubItems.Add("0")
    ListViewSend.Items(ik).SubItems.Add("0")
    ListViewSend.Items(ik).SubItems.Add("100")
    ListViewSend.Items(ik).SubItems.Add("0")
    ListViewSend.Items(ik).SubItems.Add("0")
    ListViewSend.Items(ik).SubItems.Add("0")

  End Sub

  Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
    ' A receive row gets five zero columns, matching the five columns that listRecToStr reads.
    Dim ik As Int16 = ListViewRec.Items.Count
    ListViewRec.Items.Add((ik + 1).ToString)
    ListViewRec.Items(ik).SubItems.Add("0")
    ListViewRec.Items(ik).SubItems.Add("0")
    ListViewRec.Items(ik).SubItems.Add("0")
    ListViewRec.Items(ik).SubItems.Add("0")
    ListViewRec.Items(ik).SubItems.Add("0")

  End Sub
  ''' <summary>
  ''' Each tick while the socket reports connected increments connectTime, and from the third such
  ''' tick on, every tick sends the 13-byte block-4 request. When the socket is not connected, only
  ''' isConnect is cleared.
  ''' </summary>
  Private Sub TimerConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerConnect.Tick
    If (mTcp.Client.Connected) Then
      connectTime = connectTime + 1
      If connectTime >= 3 Then
        Dim cmd(20) As Byte

        cmd(0) = &H43
        cmd(1) = &H4F
        cmd(2) = &H4E
        cmd(3) = &H46
        cmd(4) = &H49
        cmd(5) = &H47
        cmd(6) = &H5F

        ' Byte 7 is the only byte that differs from the prefix of the other configuration
        ' commands.
        cmd(7) = &H47
        cmd(8) = &H45
        cmd(9) = &H54
        cmd(10) = &H0
        cmd(11) = &H0
        cmd(12) = &H4

        SendData(cmd, 0, 13)
      End If
    Else
      isConnect = False
    End If


  End Sub

  Private Sub btnSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAs.Click
    Dim mString As String
    mString = ""
    ' Section and key names, including "Trasmit CAN", must match those read in btnOpen_Click, or
    ' a saved file loads empty.
    mString = "[Setting]" & vbCrLf
    ' Only rows 0-3 of ListViewComm are saved. The CAN Baudrate key holds the same row 3 that
    ' DownLoadCom sends as a four-byte number.
    mString = mString + "IP=" + ListViewComm.Items(0).SubItems(1).Text + vbCrLf
    mString = mString + "Subnet Mask=" + ListViewComm.Items(1).SubItems(1).Text + vbCrLf
    mString = mString + "GateWay=" + ListViewComm.Items(2).SubItems(1).Text + vbCrLf
    mString = mString + "CAN Baudrate=" + ListViewComm.Items(3).SubItems(1).Text + vbCrLf
    mString = mString + "[Receive CAN]" + vbCrLf
    mString = mString + listRecToStr_S() + vbCrLf
    mString = mString + "[Trasmit CAN]" + vbCrLf
    mString = mString + listSendToStr_S() + vbCrLf

    SaveFileDialog1.InitialDirectory = Application.StartupPath
    SaveFileDialog1.Filter = "All files (*.cfg)|*.cfg"

    SaveFileDialog1.FilterIndex = 2
    SaveFileDialog1.RestoreDirectory = True
    SaveFileDialog1.FileName = ""

    If (SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
      Dim mFile As System.IO.StreamWriter

      ' Passing False for append overwrites any existing file, and the text is encoded as GB2312.
      mFile = New System.IO.StreamWriter(SaveFileDialog1.FileName, False, System.Text.Encoding.GetEncoding("gb2312"))
      mFile.Write(mString)
      mFile.Close()
      MsgBox("Save As Success!")

    End If
  End Sub

  Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click

    OpenFileDialog1.InitialDirectory = Application.StartupPath
    OpenFileDialog1.Filter = "All files (*.cfg)|*.cfg"
    OpenFileDialog1.FilterIndex = 2
    OpenFileDialog1.RestoreDirectory = True
    OpenFileDialog1.FileName = ""

    If (OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
      Dim mFileName As String = OpenFileDialog1.FileName
      ' The IP becomes the text of the tree root keyed "1" only when the tree is empty, so an
      ' existing root keeps its old text.
      Dim mip As String = ReadINI(mFileName, "Setting", "IP")
      If TreeViewDevices.Nodes.Count = 0 Then
        TreeViewDevices.Nodes.Add("1", mip, 1, 1)
        TreeViewDevices.Nodes("1").Nodes.Add("Communication Setting")
        TreeViewDevices.Nodes("1").Nodes.Add("Recieve CAN")
        TreeViewDevices.Nodes("1").Nodes.Add("Transmit CAN")


        TreeViewDevices.Nodes("1").ExpandAll()
      End If

      ' The next lines index rows 0-3, so ListViewComm must have at least four rows after
      ' newListViewComm.
      newListViewComm()
      ListViewComm.Items(0).SubItems(1).Text = mip
      ListViewComm.Items(1).SubItems(1).Text = ReadINI(mFileName, "Setting", "Subnet Mask")
      ListViewComm.Items(2).SubItems(1).Text = ReadINI(mFileName, "Setting", "GateWay")
      ListViewComm.Items(3).SubItems(1).Text = ReadINI(mFileName, "Setting", "CAN Baudrate")

      '读取Receive Can
      Dim icount As Int16 = Val(ReadINI(mFileName, "Receive CAN", "NUM"))

      ' Val gives 0 for a missing or non-numeric NUM, and in that case the list is cleared and
      ' left empty.
      ListViewRec.Items.Clear()
      For i As Integer = 0 To icount - 1
        ' Rows are renumbered from 1, and each stored line is split on commas, so a row gets as
        ' many columns as its line has. An empty line still adds one empty sub-item.
        ListViewRec.Items.Add((i + 1).ToString)
        Dim mstr As String = ReadINI(mFileName, "Receive CAN", (i).ToString)
        Dim l = mstr.Split(",")
        For j As Int16 = 0 To l.Length - 1
          ListViewRec.Items(i).SubItems.Add(l(j))

        Next
      Next

      '读取send can

      icount = Val(ReadINI(mFileName, "Trasmit CAN", "NUM"))
      ' Reads the transmit rows the same way, from the section name that btnSaveAs_Click writes.
      ListViewSend.Items.Clear()
      For i As Integer = 0 To icount - 1
        ListViewSend.Items.Add((i + 1).ToString)
        Dim mstr As String = ReadINI(mFileName, "Trasmit CAN", (i).ToString)
        Dim l = mstr.Split(",")
        For j As Int16 = 0 To l.Length - 1
          ListViewSend.Items(i).SubItems.Add(l(j))

        Next
      Next

    End If
  End Sub

  Private Sub btnSendDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendDelete.Click
    For Each mItem As ListViewItem In ListViewSend.SelectedItems
      mItem.Remove()
    Next
  End Sub

  Private Sub btnRecDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecDelete.Click
    For Each mItem As ListViewItem In ListViewRec.SelectedItems
      mItem.Remove()
    Next
  End Sub

  Private Sub btnDownApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownApp.Click
    ProgressBar1.Value = 0
    PanelDownPro.Visible = True

    ' GetSN resolves to getSN below, because Visual Basic names are case-insensitive.
    GetSN()
  End Sub

    Public Sub getSN()
        Dim cmd(300) As Byte
        ' The request is 10 bytes: 0x0A, command 4, then eight zeros.
        cmd(0) = &HA
        cmd(1) = 4
        cmd(2) = 0
        cmd(3) = 0
        cmd(4) = 0
        cmd(5) = 0
        cmd(6) = 0
        cmd(7) = 0
        cmd(8) = 0
        cmd(9) = 0
        ' The wait below ends when appRecOK turns True, so the flag and the serial number are
        ' cleared before the request goes out.
        appRecOK = False
        mdeviceSn = ""
        SendData(cmd, 0, 10)
        Dim startTime As Date
        startTime = Now
        ' Polls about every 1 ms and pumps UI messages with DoEvents. After 4000 ms it closes the
        ' socket and clears isConnect without showing a message.
        While True
            Thread.Sleep(1)
            Application.DoEvents()
            Dim distance As TimeSpan
            distance = Now - startTime
            If appRecOK Then
                If readBuffer(0) = &HA And readBuffer(1) = 4 Then
                    ' A reply that echoes 0x0A, 4 carries 11 serial-number characters at
                    ' readBuffer(5) to readBuffer(15), and each byte is turned into a character
                    ' with Chr.
                    For i As Byte = 0 To 10
                        mdeviceSn = mdeviceSn & Chr(readBuffer(5 + i))
                    Next
                    labSn.Text = "DeviceSN:" & mdeviceSn
                Else
                    MsgBox("Get sn Fault!")
                End If
                Exit While
            End If
            If distance.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                Exit While
            End If
        End While

    End Sub


  Private Sub btnOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click

    ' downApp returns False both when the file dialog is cancelled and when the device protocol
    ' fails, so a cancel also shows the failure message.
    If downApp() Then
      MsgBox("down app success")
    Else
      MsgBox("down app fault")

    End If
    PanelDownPro.Visible = False
  End Sub

  Function downApp() As Boolean
    ' The whole image is read with one Read call, and len, the file length, drives all block
    ' arithmetic below.
    Dim buffer(40960) As Byte
    OpenFileDialog1.InitialDirectory = Application.StartupPath
    OpenFileDialog1.Filter = "All files (*.bin)|*.bin"
    OpenFileDialog1.FilterIndex = 2
    OpenFileDialog1.RestoreDirectory = True
    OpenFileDialog1.FileName = ""
    Dim len As Integer
    If (OpenFileDialog1.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
      Dim mFileName As String = OpenFileDialog1.FileName
      Using mFileStream As System.IO.FileStream = System.IO.File.OpenRead(mFileName)
        Dim icount As Integer
        len = mFileStream.Length
        icount = mFileStream.Read(buffer, 0, len)
      End Using
    Else
      Return False
    End If

    '先发送命令 下载程序：0xA 0x01 
    Dim cmd(300) As Byte
    ' Start command: 0x0A, 1, then eight zeros. The device must echo 0x0A, 1 within 4000 ms,
    ' polled about every 9 ms.
    cmd(0) = &HA
    cmd(1) = 1
    cmd(2) = 0
    cmd(3) = 0
    cmd(4) = 0
    cmd(5) = 0
    cmd(6) = 0
    cmd(7) = 0
    cmd(8) = 0
    cmd(9) = 0
    appRecOK = False
    SendData(cmd, 0, 10)
    Dim startTime As Date
    startTime = Now
    While True
      Thread.Sleep(9)
      Application.DoEvents()
      Dim distance As TimeSpan
      distance = Now - startTime
      If appRecOK Then
        ' Any other reply ends the download at once with False and no message, and only a timeout
        ' closes the socket.
        If readBuffer(0) = &HA And readBuffer(1) = 1 Then
          Exit While
        Else
          Return False
        End If
      End If

      If distance.TotalMilliseconds > 4000 Then
        mTcp.Client.Close()
        isConnect = False
        MsgBox("down Device app Fault!")
        Return False
      End If
    End While


    '发送代码段0xA 0x02 版本号 代码段序号 长度 数据
    Dim Dst_Len As UInt16
    Dim Dst_End As Byte

    ' Dst_Len counts the image bytes sent so far and serves as each block's offset. Dst_End marks
    ' the block that reaches the end of the image.
    Dst_Len = 0
    Dst_End = 0

    Dim bblock As Byte
    Dim c_Packet As Int16

    bblock = 128
    ' c_Packet is the number of whole 128-byte blocks, and the loop runs at most c_Packet + 1
    ' times. For example, len 300 gives c_Packet 2 and blocks of 128, 128 and 44.
    c_Packet = len \ bblock


    For i As Integer = 0 To c_Packet

      cmd(0) = &HA
      cmd(1) = 2
      ' The offset is sent low byte first, so after two full blocks Dst_Len is 256, giving bytes 0
      ' and 1.
      cmd(2) = CByte(Dst_Len Mod 256)
      cmd(3) = CByte(Dst_Len \ 256)

      ' A block is full while more than 128 bytes remain past its start. Otherwise it takes the
      ' rest and is flagged as the end, so len 256 ends at i = 1 with a full 128-byte block.
      If len - bblock > i * bblock Then
        cmd(4) = bblock
      Else
        cmd(4) = len - i * bblock
        Dst_End = 1
      End If
      Dst_Len = Dst_Len + cmd(4)

      For j As Int16 = 0 To cmd(4) - 1
        cmd(5 + j) = buffer(j + i * bblock)
      Next

      appRecOK = False
      ' Every block frame is sent as bblock + 5 = 133 bytes, and the length byte cmd(4) tells how
      ' many of its data bytes belong to the image.
      SendData(cmd, 0, bblock + 5)

      ' Blocks are paced by a fixed 100 ms pause, with no reply checked per block.
      Thread.Sleep(100)
      Application.DoEvents()


      startTime = Now

      If Dst_End = 1 Then
        Exit For
      End If
      ' Progress is the block index over the count of whole blocks, so with len 300, i = 1 shows
      ' 1*100/2 = 50%.
      Me.ProgressBar1.Value = (i * 100 / (len \ bblock))
      Me.labProcess.Text = Me.ProgressBar1.Value.ToString & "%"
    Next

    ' This waits 1000 ms before the check command.
    Thread.Sleep(1000)
    Application.DoEvents()

    ''发送校验数据(0xA 0x03 飞源代码校验数据)
    cmd(0) = &HA
    cmd(1) = 3
    cmd(2) = CByte(Dst_Len Mod 256)
    cmd(3) = CByte(Dst_Len \ 256)
    cmd(4) = 0
    cmd(5) = 0
    cmd(6) = 0
    cmd(7) = 0
    cmd(8) = 0
    cmd(9) = 0
    appRecOK = False
    SendData(cmd, 0, 10)
    startTime = Now
    While True
      Thread.Sleep(1)
      Application.DoEvents()
      Dim distance As TimeSpan
      distance = Now - startTime
      If appRecOK Then
        ' Only an echo of 0x0A, 3 counts as success, and any other reply returns False at once.
        If readBuffer(0) = &HA And readBuffer(1) = 3 Then
          Exit While
        Else
          Return False
        End If
      End If

      If distance.TotalMilliseconds > 4000 Then
        'Error
        mTcp.Client.Close()
        isConnect = False
        MsgBox("down app Fault!")
        Return False
      End If
    End While
    ' The bar is set to 100% only after the device acknowledges the check command.
    Me.ProgressBar1.Value = 100
    Me.labProcess.Text = "100%"
    Return True
  End Function
#End Region

End Class
