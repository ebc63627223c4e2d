' Drives a serial-connected device from this form: it downloads a .bin image in blocks, writes a
' fixed serial number, reads the hardware version and device info, and reads and writes one
' configuration block held in mCFG. Every exchange follows the same pattern: clear inBufIndex,
' purge pending output, write one frame, then poll inBuf with short sleeps and DoEvents until a
' reply of the expected length and header arrives or a counter runs out. HardVer, set by
' ReadOldVer, must be above 200 before ReadCFG or btnWrite_Click can succeed, so the version read
' has to come first. The change handlers of the settings controls write straight into mCFG, so
' ShowCFG and SetDefault also update mCFG through those events.
Option Explicit On

Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs a three-step download: command 1 opens the transfer, command 2 frames carry the image
    ''' in blocks, and command 3 closes it with the total byte count. Each step must be echoed by
    ''' the device before the next is sent, and any bad header or timeout shows a message and
    ''' returns False.
    ''' </summary>
    Public Function downApp() As Boolean
        Dim vBuf(40960) As Byte
        Dim length As Integer

        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.bin)|*.bin"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim mFileName = OpenFileDialog1.FileName   '存放选择的文件路径
            ' The image must fit vBuf, 40961 bytes.
            Using org As System.IO.FileStream = System.IO.File.OpenRead(mFileName)
                length = org.Length
                Dim size As Integer = org.Read(vBuf, 0, length)
            End Using
        Else
            Return False
        End If
        ' The start frame is 10 bytes: &HA, command 1, then eight zero bytes.
        Dim vCmd(9) As Byte
        vCmd(0) = &HA
        vCmd(1) = 1
        vCmd(2) = 0
        vCmd(3) = 0
        vCmd(4) = 0
        vCmd(5) = 0
        vCmd(6) = 0
        vCmd(7) = 0
        vCmd(8) = 0
        vCmd(9) = 0
        ' inBufIndex is cleared before writing, so the reply is counted from inBuf(0). The poll
        ' below expects it to grow while messages are pumped.
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vCmd)
        RecWaitTimer = 0
        ' Each pass sleeps about 1 ms, so RecWaitTimer reaching 500 gives a timeout of roughly
        ' half a second plus the time spent in DoEvents.
        For i = 1 To READ_BUFFER_SIZE
            Threading.Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                MsgBox("down Device app Fault!")
                Return False
            End If
            ' A reply is judged only once at least 10 bytes are in. Its first two bytes must echo
            ' &HA and the command code, otherwise the download stops.
            If inBufIndex >= 10 Then
                If inBuf(0) = &HA And inBuf(1) = 1 Then
                    Exit For
                Else
                    MsgBox("down Device app Fault!")
                    Return False
                End If

            End If
        Next
        ' vAddr is the byte offset of the next block within the image. It goes out low byte first
        ' in vCmd(2) and high byte in vCmd(3).
        Dim vAddr As UInt16
        vAddr = 0
        Dim vPacket As Byte
        vPacket = 0
        Dim vLen As Byte
        Dim EndFlag As Byte
        vLen = RS232_CFG_LEN_VER303
        ' A data frame is vLen + 5 bytes: a five-byte header (&HA, 2, address low, address high,
        ' payload length) followed by up to vLen payload bytes. ReDim without Preserve also zeroes
        ' the buffer.
        ReDim vCmd(vLen + 5 - 1)
        ' Example: a 150-byte image with 64-byte blocks gives block_num = 2, so the loop may run
        ' for i = 0, 1 and 2.
        Dim block_num As Int16 = length \ vLen
        For i = 0 To block_num
            vCmd(0) = &HA
            vCmd(1) = 2
            vCmd(2) = vAddr Mod 256
            vCmd(3) = vAddr \ 256

            ' A block is full while more than one block of data lies past its start. In the 150/64
            ' example, i = 0 and i = 1 send 64 bytes; at i = 2, 86 > 128 fails, so 150 − 128 = 22
            ' bytes go out and EndFlag marks the last block. For a 128-byte image the test already
            ' fails at i = 1, which sends the final 64 bytes and ends there.
            If length - vLen > i * vLen Then
                vCmd(4) = vLen
            Else
                vCmd(4) = length - i * vLen
                EndFlag = 1
            End If
            ' After the last block, vAddr equals the number of bytes sent, which the finish
            ' command reports.
            vAddr = vAddr + vCmd(4)
            For j As Int16 = 0 To vCmd(4) - 1
                vCmd(5 + j) = vBuf(j + i * vLen)
            Next
            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.Write(vCmd)
            RecWaitTimer = 0
            For K = 1 To READ_BUFFER_SIZE
                Threading.Thread.Sleep(1)
                Application.DoEvents()
                RecWaitTimer = RecWaitTimer + 1
                If RecWaitTimer >= 500 Then
                    MsgBox("down Device app Fault!")
                    Return False
                End If
                ' The data reply must be as long as the frame sent, vLen + 5 bytes, and echo &HA
                ' and command 2.
                If inBufIndex >= vLen + 5 Then
                    If inBuf(0) = &HA And inBuf(1) = 2 Then
                        Exit For
                    Else
                        MsgBox("down Device app Fault!")
                        Return False
                    End If

                End If
            Next
            ' Pause of about 100 ms between blocks, after the echo has arrived.
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
            ' The loop leaves before the progress update on the last block, so 100% is set only
            ' after the finish command is confirmed.
            If EndFlag = 1 Then
                Exit For
            End If
            ' Percent of full blocks sent. With block_num = 2, i = 1 gives 1 * 100 / 2 = 50.
            ProgressBar1.Value = (i * 100 / (length \ vLen))
            labProcess.Text = ProgressBar1.Value.ToString & "%"
        Next
        ' Wait one second before sending the finish command.
        System.Threading.Thread.Sleep(1000)
        Application.DoEvents()

        ' The finish frame is &HA, command 3, the total byte count (low byte, then high byte) and
        ' six zero bytes. Its reply is checked like the start reply.
        ReDim vCmd(9)
        vCmd(0) = &HA
        vCmd(1) = 3
        vCmd(2) = vAddr Mod 256
        vCmd(3) = vAddr \ 256
        vCmd(4) = 0
        vCmd(5) = 0
        vCmd(6) = 0
        vCmd(7) = 0
        vCmd(8) = 0
        vCmd(9) = 0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vCmd)
        RecWaitTimer = 0
        For i = 1 To READ_BUFFER_SIZE
            Threading.Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                MsgBox("down Device app Fault!")
                Return False
            End If
            If inBufIndex >= 10 Then
                If inBuf(0) = &HA And inBuf(1) = 3 Then
                    Exit For
                Else
                    MsgBox("down Device app Fault!")
                    Return False
                End If
            End If
        Next
        ProgressBar1.Value = 100
        labProcess.Text = "100%"
        Return True
    End Function

    Private Sub frmModbusRtu_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

    End Sub

    ''' <summary>
    ''' Sends a 19-byte frame, &amp;HA, command 5, a length byte of 16 and the 16 ASCII characters
    ''' of the fixed serial string. It then waits for a reply of at least 19 bytes echoing &amp;HA
    ''' and 5.
    ''' </summary>
    Private Sub btnWriteSn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteSn.Click
        Dim i As Integer

        Dim sn As String
        Dim vWriteData(18) As Byte
        vWriteData(0) = &HA
        vWriteData(1) = 5
        vWriteData(2) = 16
        sn = "UGP3152115071001"
        ' Mid is 1-based, so character i + 1 goes to frame byte i + 3, filling bytes 3 to 18.
        For i = 0 To 15
            vWriteData(i + 3) = Asc(Mid(sn, i + 1, 1))
        Next
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vWriteData)
        RecWaitTimer = 0
        For i = 1 To READ_BUFFER_SIZE
            ' Sleeps of 5 ms with a 500-pass limit give a timeout of about 2.5 seconds.
            Threading.Thread.Sleep(5)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 500 Then
                MsgBox("Write Sn Overtime!")
                Exit Sub
            End If
            If inBufIndex >= 19 Then
                If inBuf(0) = &HA And inBuf(1) = 5 Then
                    Exit For
                Else
                    MsgBox("Write SN Fault!")
                    Exit Sub
                End If
            End If
        Next
        MsgBox("Write SN Success")
    End Sub

    ''' <summary>
    ''' 读取老版本（硬件版本在2.5及2.5一下）设备信息
    ''' </summary>
    Public Function ReadOldVer() As Integer
        ' Returns the hardware version as an integer (hundredths), or 0 if any check fails. The
        ' displayed info and CAN option lists are set only on success.
        Dim i As Integer, crcValue As Integer

        ' The CRC over the first four bytes of vVer goes into bytes 4 and 5, high byte first.
        crcValue = CRC16(vVer, 4)
        vVer(4) = crcValue \ 256
        vVer(5) = crcValue Mod 256
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vVer)
        RecWaitTimer = 0
        ' There is no early exit: the loop always waits the full 50 passes of about 10 ms, so the
        ' reply is examined only after roughly half a second.
        For i = 1 To 2 * 50
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 50 Then Exit For
        Next
        ' A valid reply has at least 23 bytes, passes CHKPage and carries function code &H12.
        If inBufIndex >= 23 Then
            If CHKPage(inBuf, inBufIndex) > 0 Then
                If inBuf(1) = &H12 Then
                    ' The version is big-endian in bytes 2 and 3 and shown divided by 100. For
                    ' example, bytes 01 2C give 300, shown as "3", and 253 is shown as "2.53".
                    HardVer = inBuf(2) * 256 + inBuf(3)
                    labVer.Text = Strings.Format(HardVer / 100, "###0.##")
                    labVer_V3.Text = Strings.Format(HardVer / 100, "###0.##")
                    ' Bytes 4 to 10 are shown as device-type characters. The last of them,
                    ' inBuf(10), picks the CAN layout below.
                    Label55.Text = "设备类型: " & Chr(inBuf(4)) & Chr(inBuf(5)) & Chr(inBuf(6)) & Chr(inBuf(7)) & Chr(inBuf(8)) & Chr(inBuf(9)) & Chr(inBuf(10))
                    ' When it is the character "1", the second-CAN controls are hidden and only
                    ' CAN1 filter modes are offered. Any other value shows both channels.
                    If inBuf(10) = Asc("1") Then '第10位是型号
                        bmCanBaud2.Visible = False
                        Label40.Visible = False
                        softcan2enable.Visible = False
                        cmbFilterMode_V3.Items.Clear()
                        cmbFilterMode_V3.Items.AddRange(New Object() {"CAN1标准帧", "CAN1扩展帧"})
                        softCanBaud1.Items.Clear()
                        softCanBaud1.Items.AddRange(New Object() {"1000k", "800k", "500k", "250k", "125k", "100k", "50k", "20k", "10k"})

                    Else
                        bmCanBaud2.Visible = True
                        Label40.Visible = True
                        softcan2enable.Visible = True
                        cmbFilterMode_V3.Items.Clear()
                        cmbFilterMode_V3.Items.AddRange(New Object() {"CAN1标准帧", "CAN1扩展帧", "CAN2标准帧", "CAN2扩展帧"})
                        bmCanBaud1.Items.Clear()
                        bmCanBaud1.Items.AddRange(New Object() {"1000k", "500k", "250k", "125k", "100k", "50k", "40k", "20k"})
                        softCanBaud1.Items.Clear()
                        softCanBaud1.Items.AddRange(New Object() {"1000k", "500k", "250k", "125k", "100k", "50k", "40k", "20k"})
                    End If

                    ' Bytes 11 to 19 are the serial characters after the "GC" prefix.
                    Label58.Text = "SN:GC"
                    For j As Integer = 0 To 8
                        Label58.Text &= Chr(inBuf(11 + j))

                    Next
                    ' Bytes 20 to 25 are six date-time fields, each shown as two decimal digits
                    ' after the "20" century prefix.
                    Label29.Text = "设备时间：20"
                    For j As Integer = 0 To 5
                        Label29.Text &= String.Format("{0:D2} ", inBuf(20 + j))
                    Next
                    ' Fills TextBox1 with "NT=" and the current local time as yyyyMMddHHmmss, for
                    ' example NT=20240102030405 style text.
                    TextBox1.Text = "NT=" & System.DateTime.Now.ToString("yyyyMMddHHmmss")
                    Return HardVer

                End If
            End If
        End If
        ' Reached on a timeout, a short reply, a failed CHKPage or a different function code.
        Return 0

    End Function

    ''' <summary>
    ''' Sends the read frame vRead with its CRC, waits a fixed half second, then accepts only an
    ''' exact-length reply with code &amp;H13 from a device whose HardVer is above 200. On success
    ''' it copies the block into mCFG and refreshes the controls.
    ''' </summary>
    Public Function ReadCFG() As Boolean
        Dim i As Integer, crcValue As Integer

        inBufIndex = 0
        crcValue = CRC16(vRead, 4)
        vRead(4) = crcValue \ 256
        vRead(5) = crcValue Mod 256
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vRead)
        RecWaitTimer = 0
        For i = 1 To 2 * 50
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 50 Then Exit For
        Next

        If HardVer > 200 Then
            ' The length must be exactly CFG_LEN + 5: two header bytes, the CFG_LEN configuration
            ' bytes from inBuf(2), and three trailing bytes.
            If inBufIndex = CFG_LEN + 5 Then
                If CHKPage(inBuf, inBufIndex) > 0 Then
                    If inBuf(1) = &H13 Then
                        For i = 0 To CFG_LEN - 1
                            mCFG(i) = inBuf(i + 2)
                        Next
                        ShowCFG()
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Loads the controls from mCFG. Selector values are stored 1-based, so 1 selects index 0. Each
    ''' assignment can fire the matching change handler, which writes the same value back into mCFG.
    ''' If a value is out of range for its control, the exception stops the remaining assignments
    ''' and one message is shown.
    ''' </summary>
    Public Sub ShowCFG()
        Dim i As Integer, strSendSign As String
        Try
            strSendSign = ""
            cmbMode.SelectedIndex = mCFG(0) - 1
            cmbDirect.SelectedIndex = mCFG(1) - 1
            chkEnableInfo.Checked = IIf(mCFG(2) = 0, False, True)
            chkEnableID.Checked = IIf(mCFG(3) = 0, False, True)
            nudOffSetAddr.Value = mCFG(4)
            nudAddrLen.Value = mCFG(5)
            nudIntervalNUM.Value = mCFG(6)
            cmbRS232Baud.SelectedIndex = mCFG(7) - 1
            cmbCanBaud.SelectedIndex = mCFG(8) - 1
            cmbType.SelectedIndex = mCFG(9) - 1

            ' Bytes 10 to 13 hold the send sign least-significant first, so they are shown from 13
            ' down to 10. This is the order txtSendSign_TextChanged reads back from the right. The
            ' filter mask (16 to 19) and filter ID (20 to 23) follow the same scheme.
            For i = 0 To 3
                strSendSign &= String.Format("{0:X2} ", mCFG(13 - i))
            Next
            txtSendSign.Text = strSendSign

            cmbFilterMode.SelectedIndex = mCFG(14) - 1  'V3.04
            chkEnableFilter.Checked = IIf(mCFG(15) = 0, False, True)    'V3.04
            strSendSign = ""
            For i = 0 To 3
                strSendSign &= String.Format("{0:X2} ", mCFG(19 - i))
            Next
            txtFilterMask.Text = strSendSign
            strSendSign = ""
            For i = 0 To 3
                strSendSign &= String.Format("{0:X2} ", mCFG(23 - i))
            Next
            txtFilterID.Text = strSendSign
            ' The text is trimmed before it is assigned, so the Trim in txtStartSign_TextChanged
            ' finds nothing to change.
            txtStartSign.Text = Trim(String.Format("{0:X2} ", mCFG(24)))
            txtEndSign.Text = Trim(String.Format("{0:X2} ", mCFG(25)))
        Catch ex As Exception
            MsgBox("读Flash错误!")
        End Try
    End Sub

    Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        SetDefault()
    End Sub

    ''' <summary>
    ''' Writes default values into mCFG, then sets the controls to match. The change handlers fired
    ''' by the control assignments keep mCFG equal to what is shown; for instance, "00 00 00 01"
    ''' parses back to mCFG(10) = 1 and bytes 11 to 13 = 0. mCFG(24) and mCFG(25) are reached only
    ''' through the start and end sign handlers.
    ''' </summary>
    Public Sub SetDefault()
        mCFG(0) = 1
        mCFG(1) = 1
        mCFG(2) = 1
        mCFG(3) = 1
        mCFG(4) = 1
        mCFG(5) = 2
        mCFG(6) = 2
        mCFG(7) = 2
        mCFG(8) = 1
        mCFG(9) = 1
        mCFG(10) = 1
        mCFG(11) = 0
        mCFG(FILTERNUM) = 0
        mCFG(13) = 0
        mCFG(14) = 1
        mCFG(15) = 0
        mCFG(16) = 0
        mCFG(17) = 0
        mCFG(18) = 0
        mCFG(19) = 0
        mCFG(20) = 0
        mCFG(21) = 0
        mCFG(22) = 0
        mCFG(23) = 0
        cmbMode.SelectedIndex = 0
        cmbDirect.SelectedIndex = 0
        chkEnableInfo.Checked = True
        chkEnableID.Checked = True
        nudOffSetAddr.Value = 1
        nudAddrLen.Value = 2
        nudIntervalNUM.Value = 2
        ' Index 1 matches mCFG(7) = 2 under the 1-based coding.
        cmbRS232Baud.SelectedIndex = 1
        cmbCanBaud.SelectedIndex = 0
        cmbType.SelectedIndex = 0
        txtSendSign.Text = "00 00 00 01"

        cmbFilterMode.SelectedIndex = 0 'V3.04
        chkEnableFilter.Checked = False 'V3.04
        txtFilterMask.Text = "00 00 00 00"  'V3.04
        txtFilterID.Text = "00 00 00 00"     'V3.04
        txtStartSign.Text = "00"            'V3.04
        txtEndSign.Text = "00"               'V3.04
    End Sub

    ''' <summary>
    ''' ReadCFG has already updated mCFG and the controls on success; this only reports the result.
    ''' </summary>
    Private Sub btnRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead.Click

        If ReadCFG() = False Then
            MsgBox("读取参数失败！")
            Exit Sub
        End If
        MsgBox("读取参数成功！")
    End Sub

    ''' <summary>
    ''' Builds a write frame in vWrite: 1, 6, the CFG_LEN bytes of mCFG, the CRC of those first
    ''' CFG_LEN + 2 bytes (high byte first), and one more byte holding CFG_LEN + 1. It then waits
    ''' for the device to echo the stored block.
    ''' </summary>
    Private Sub btnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite.Click
        Dim i As Integer, j As Integer, crcValue As Integer
        vWrite(0) = 1
        vWrite(1) = 6
        For i = 0 To CFG_LEN - 1
            vWrite(i + 2) = mCFG(i)
        Next

        crcValue = CRC16(vWrite, CFG_LEN + 2)
        vWrite(CFG_LEN + 2) = crcValue >> 8
        vWrite(CFG_LEN + 3) = crcValue And 255
        vWrite(CFG_LEN + 4) = CFG_LEN + 1
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vWrite)
        RecWaitTimer = 0
        ' Polls every 10 ms and gives up after 100 passes, about one second. A matching reply ends
        ' the wait early.
        For i = 1 To 5 * 100
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If RecWaitTimer >= 100 Then Exit For

            ' With HardVer at 200 or below, no reply is accepted, so the write always ends in the
            ' failure message after the timeout.
            If HardVer > 200 Then
                If inBufIndex = CFG_LEN + 5 Then
                    If CHKPage(inBuf, inBufIndex) > 0 Then
                        If inBuf(1) = &H16 Then   '写入flash完成
                            ' Success requires every echoed byte from inBuf(2) to match mCFG. The
                            ' first mismatch reports failure at once.
                            For j = 0 To CFG_LEN - 1
                                If mCFG(j) <> inBuf(j + 2) Then
                                    MsgBox("设置参数失败！")
                                    Exit Sub
                                End If
                            Next
                            MsgBox("设置参数成功！")
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Next
        MsgBox("设置参数失败！")

    End Sub

    ''' <summary>
    ''' Stores the mode 1-based and enables only the inputs that mode uses: mode 1 uses the info and
    ''' ID checkboxes and the send sign, mode 2 uses offset, length and interval, and any other
    ''' value uses the start and end signs.
    ''' </summary>
    Private Sub cmbMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbMode.SelectedIndexChanged
        mCFG(0) = cmbMode.SelectedIndex + 1
        If mCFG(0) = 1 Then 'canid 模式
            chkEnableInfo.Enabled = True
            chkEnableID.Enabled = True
            labPosition.Enabled = False
            labOffset.Enabled = False
            nudOffSetAddr.Enabled = False
            labLen.Enabled = False
            nudAddrLen.Enabled = False
            labInterval.Enabled = False
            nudIntervalNUM.Enabled = False
            labInterval2.Enabled = False
            labSendSign.Enabled = True
            txtSendSign.Enabled = True
            labHEX.Enabled = True
            labStartSign.Enabled = False
            txtStartSign.Enabled = False
            labEndSign.Enabled = False
            txtEndSign.Enabled = False
            labStartSignHEX.Enabled = False
            labEndSignHEX.Enabled = False
        ElseIf mCFG(0) = 2 Then 'offset 模式
            chkEnableInfo.Enabled = False
            chkEnableID.Enabled = False
            labPosition.Enabled = True
            labOffset.Enabled = True
            nudOffSetAddr.Enabled = True
            labLen.Enabled = True
            nudAddrLen.Enabled = True
            labInterval.Enabled = True
            nudIntervalNUM.Enabled = True
            labInterval2.Enabled = True
            labSendSign.Enabled = False
            txtSendSign.Enabled = False
            labHEX.Enabled = False
            labStartSign.Enabled = False
            txtStartSign.Enabled = False
            labEndSign.Enabled = False
            txtEndSign.Enabled = False
            labStartSignHEX.Enabled = False
            labEndSignHEX.Enabled = False
        Else                       'string模式
            chkEnableInfo.Enabled = False
            chkEnableID.Enabled = False
            labPosition.Enabled = False
            labOffset.Enabled = False
            nudOffSetAddr.Enabled = False
            labLen.Enabled = False
            nudAddrLen.Enabled = False
            labInterval.Enabled = False
            nudIntervalNUM.Enabled = False
            labInterval2.Enabled = False
            labSendSign.Enabled = False
            txtSendSign.Enabled = False
            labHEX.Enabled = False
            labStartSign.Enabled = True
            txtStartSign.Enabled = True
            labEndSign.Enabled = True
            txtEndSign.Enabled = True
            labStartSignHEX.Enabled = True
            labEndSignHEX.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' This and the other selector handlers store SelectedIndex + 1, the coding ShowCFG undoes by
    ''' subtracting one. Checkbox handlers store 1 for checked and 0 for cleared.
    ''' </summary>
    Private Sub cmbDirect_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDirect.SelectedIndexChanged
        mCFG(1) = cmbDirect.SelectedIndex + 1
    End Sub

    Private Sub chkEnableInfo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableInfo.CheckedChanged
        mCFG(2) = IIf(chkEnableInfo.Checked = True, 1, 0)
    End Sub

    Private Sub chkEnableID_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableID.CheckedChanged
        mCFG(3) = IIf(chkEnableID.Checked = True, 1, 0)
    End Sub

    ''' <summary>
    ''' The up-down handlers store the control's value unchanged into bytes 4, 5 and 6.
    ''' </summary>
    Private Sub nudOffSetAddr_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudOffSetAddr.ValueChanged
        mCFG(4) = nudOffSetAddr.Value
    End Sub

    Private Sub nudAddrLen_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudAddrLen.ValueChanged
        mCFG(5) = nudAddrLen.Value
    End Sub

    Private Sub nudIntervalNUM_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudIntervalNUM.ValueChanged
        mCFG(6) = nudIntervalNUM.Value
    End Sub

    Private Sub txtStartSign_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStartSign.TextChanged

        ' Assigning the trimmed text fires this handler again when trimming changed it; the second
        ' pass finds nothing to trim, so the recursion stops there.
        txtStartSign.Text = Trim(txtStartSign.Text)
        ' CHKdat validates the hex text and HexToDec converts it. On bad input, mCFG(24) keeps its
        ' previous value. Because this runs on every text change, a half-typed value can already
        ' raise the message.
        If CHKdat(txtStartSign.Text.ToUpper) = True Then
            mCFG(24) = HexToDec(txtStartSign.Text.ToUpper)
        Else
            MsgBox("数据格式错误！")
            Exit Sub
        End If
    End Sub

    Private Sub txtEndSign_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEndSign.TextChanged
        txtEndSign.Text = Trim(txtEndSign.Text)
        If CHKdat(txtEndSign.Text.ToUpper) = True Then
            mCFG(25) = HexToDec(txtEndSign.Text.ToUpper)

        Else
            MsgBox("数据格式错误！")
            Exit Sub
        End If
    End Sub

    Private Sub cmbRS232Baud_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRS232Baud.SelectedIndexChanged
        mCFG(7) = cmbRS232Baud.SelectedIndex + 1
    End Sub

    Private Sub cmbCanBaud_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCanBaud.SelectedIndexChanged
        mCFG(8) = cmbCanBaud.SelectedIndex + 1
    End Sub

    Private Sub cmbType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbType.SelectedIndexChanged
        mCFG(9) = cmbType.SelectedIndex + 1
    End Sub

    Private Sub txtSendSign_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendSign.TextChanged
        Dim tmp() As String, i As Integer, cnt As Byte
        ' Tokens are read from the right, so the last token goes to mCFG(10). This matches the
        ' most-significant-first display. Only four tokens fit before the filter mode byte at 14,
        ' so a fifth counts as a bad token. With fewer tokens, the higher bytes keep their old
        ' values.
        tmp = txtSendSign.Text.ToUpper.Trim(" "c).Split(" "c)
        cnt = 0
        For i = 0 To tmp.Length - 1
            ' Bytes written for tokens before a bad one stay written, so a rejected entry can
            ' leave mCFG partly updated.
            If i < 4 AndAlso CHKdat(tmp(tmp.Length - 1 - i)) Then
                mCFG(10 + i) = HexToDec(tmp(tmp.Length - 1 - i))
                cnt = cnt + 1
            Else
                MsgBox("数据格式错误！")
                Exit Sub
            End If
        Next
    End Sub

    Private Sub cmbFilterMode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFilterMode.SelectedIndexChanged   'V3.04
        mCFG(14) = cmbFilterMode.SelectedIndex + 1
    End Sub

    Private Sub chkEnableFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableFilter.CheckedChanged     'v3.04
        mCFG(15) = IIf(chkEnableFilter.Checked = True, 1, 0)
    End Sub

    ''' <summary>
    ''' Same parsing as the send sign, into bytes 16 to 19. For example, "12 34 56 78" gives
    ''' mCFG(16) = &amp;H78, mCFG(17) = &amp;H56, mCFG(18) = &amp;H34 and mCFG(19) = &amp;H12.
    ''' </summary>
    Private Sub txtFilterMask_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFilterMask.TextChanged     'v3.04
        Dim tmp() As String, i As Integer, cnt As Byte

        tmp = txtFilterMask.Text.ToUpper.Trim(" "c).Split(" "c)
        cnt = 0
        For i = 0 To tmp.Length - 1
            If i < 4 AndAlso CHKdat(tmp(tmp.Length - 1 - i)) Then
                mCFG(16 + i) = HexToDec(tmp(tmp.Length - 1 - i))
                cnt = cnt + 1
            Else
                MsgBox("数据格式错误！")
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same parsing again, into bytes 20 to 23, the bytes ShowCFG displays in txtFilterID from 23
    ''' down to 20.
    ''' </summary>
    Private Sub txtFilterID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFilterID.TextChanged       'v3.04
        Dim tmp() As String, i As Integer, cnt As Byte

        tmp = txtFilterID.Text.ToUpper.Trim(" "c).Split(" "c)
        cnt = 0
        For i = 0 To tmp.Length - 1
            If i < 4 AndAlso CHKdat(tmp(tmp.Length - 1 - i)) Then
                mCFG(20 + i) = HexToDec(tmp(tmp.Length - 1 - i))
                cnt = cnt + 1
            Else
                MsgBox("数据格式错误！")
                Exit Sub
            End If
        Next

    End Sub
End Class
