Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes a new value into every selected row. Rows labelled "RS233/485 Baud" or "CAN Baudrate"
    ''' take the combo text, and any other row takes txtComEdit.Text. A row turns UpdateColor only
    ''' when its text actually changed, so picking the same value again leaves its colour alone.
    ''' </summary>
    Private Sub cmbComm_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbComm.SelectedIndexChanged
        Dim thisItem As ListViewItem
        Dim preItemText As String
        ' Refilling the list clears the selection first; that writes nothing into the row.
        If cmbComm.SelectedIndex < 0 Then Exit Sub
        For Each thisItem In ListViewComm.SelectedItems
            If thisItem.SubItems(0).Text = "RS233/485 Baud" Then
                preItemText = thisItem.SubItems(1).Text
                thisItem.SubItems(1).Text = cmbComm.Text
                If preItemText <> thisItem.SubItems(1).Text Then
                    thisItem.BackColor = UpdateColor
                End If
            ElseIf thisItem.SubItems(0).Text = "CAN Baudrate" Then
                preItemText = thisItem.SubItems(1).Text
                thisItem.SubItems(1).Text = cmbComm.Text
                If preItemText <> thisItem.SubItems(1).Text Then
                    thisItem.BackColor = UpdateColor
                End If
            Else
                preItemText = thisItem.SubItems(1).Text
                thisItem.SubItems(1).Text = txtComEdit.Text
                If preItemText <> thisItem.SubItems(1).Text Then
                    thisItem.BackColor = UpdateColor
                End If
            End If
        Next thisItem
    End Sub

    ''' <summary>
    ''' Returns True only after four replies in turn: command 1, command 2 (length), command 3 for
    ''' each packet and command 4 (length again). Each frame starts with RS232_CFG_LEN_VER201
    ''' followed by the command number. Any reply with a different header, and any timed-out wait,
    ''' shows a message and returns False.
    ''' </summary>
    Public Function downStm32App() As Boolean
        Dim mBinFile(40960) As Byte
        Dim TXBUFFER() As Byte
        Dim PacketData() As Byte
        Dim PackNum As UInt16
        Dim CheckBeginPack As Byte
        Dim PackDataLen As Byte
        Dim flen As Integer
        Dim binfilelen As Long
        Dim i As Integer

        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.bin)|*.bin"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        ' Cancelling the dialog returns False before anything is sent.
        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            Dim strfilepath As String
            Dim mfilebin As IO.FileStream
            Dim coun As Integer
            strfilepath = OpenFileDialog1.FileName
            mfilebin = File.OpenRead(strfilepath)
            ' The image must fit mBinFile, 40961 bytes.
            flen = mfilebin.Length
            coun = mfilebin.Read(mBinFile, 0, flen)
            mfilebin.Close()

        Else
            Return False
        End If

        ' Command frames are 8 bytes: header, command number and six payload bytes. Command 1
        ' carries no payload.
        ReDim TXBUFFER(7)
        TXBUFFER(0) = RS232_CFG_LEN_VER201
        TXBUFFER(1) = 1
        binfilelen = flen
        TXBUFFER(2) = 0
        TXBUFFER(3) = 0
        TXBUFFER(4) = 0
        TXBUFFER(5) = 0
        TXBUFFER(6) = 0
        TXBUFFER(7) = 0
        ' Reset before writing so that the wait loop counts only bytes of this reply.
        inBufIndex = 0
        mdeviceSn = ""

        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(TXBUFFER)

        RecWaitTimer = 0
        ' The failure check fires at READ_BUFFER_SIZE ticks. If the 2000 passes end first without
        ' 8 reply bytes, the code moves on to command 2 without an error.
        For i = 1 To 2000
            Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If (RecWaitTimer >= READ_BUFFER_SIZE) Then
                MsgBox("down Device app over time1!")
                Return False
            End If

            If (inBufIndex >= 8) Then
                If (inBuf(0) = (RS232_CFG_LEN_VER201) And inBuf(1) = 1) Then

                    ' Builds an 11-character string from inBuf(2) through inBuf(12), which means
                    ' inBuf must hold at least 13 bytes.
                    For k = 0 To 10
                        mdeviceSn = mdeviceSn + Chr(inBuf(2 + k))
                    Next
                    MsgBox(mdeviceSn)
                    Exit For
                Else
                    MsgBox("down Device app back Fault1!")
                    Return False
                End If
            End If
        Next

        TXBUFFER(0) = RS232_CFG_LEN_VER201
        TXBUFFER(1) = 2
        binfilelen = flen
        ' Length goes out low byte first in bytes 2 to 5. For example, flen = 1000 gives E8 03 00
        ' 00.
        TXBUFFER(2) = binfilelen Mod 256
        binfilelen \= 256
        TXBUFFER(3) = binfilelen Mod 256
        binfilelen \= 256
        TXBUFFER(4) = binfilelen Mod 256
        binfilelen \= 256
        TXBUFFER(5) = binfilelen Mod 256
        TXBUFFER(6) = 0
        TXBUFFER(7) = 0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(TXBUFFER)

        RecWaitTimer = 0
        ' Waits at least 5000 one-millisecond sleeps for the length acknowledge; Sleep(1) can last
        ' longer than 1 ms.
        For i = 1 To 6000
            Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If (RecWaitTimer >= 5000) Then
                MsgBox("down Device app over time1!")
                Return False
            End If

            If (inBufIndex >= 8) Then
                If (inBuf(0) = (RS232_CFG_LEN_VER201) And inBuf(1) = 2) Then
                    Exit For
                Else
                    MsgBox("down Device app back Fault1!")
                    Return False
                End If
            End If
        Next
        PackNum = 0
        CheckBeginPack = 0
        ' Each packet is 69 bytes: header, command 3, a data-length byte, up to 64 data bytes and
        ' trailing room.
        PackDataLen = 64
        ReDim PacketData((PackDataLen + 5) - 1)
        i = 0
        ' The loop can run PackTotal + 1 times, but it leaves through loop3 as soon as the short
        ' or final packet has been sent.
        Dim PackTotal As Short = flen \ PackDataLen
        For i = 0 To PackTotal Step 1

            PacketData(0) = RS232_CFG_LEN_VER201
            PacketData(1) = 3
            ' A packet is full while more than 64 bytes remain after it. With flen = 1000, packets
            ' 0 to 14 carry 64 bytes and packet 15 carries 1000 - 960 = 40 bytes and is marked
            ' last. With flen = 128, packet 1 carries 64 bytes and is last, so i = 2 is never
            ' sent.
            If ((flen - PackDataLen) > i * PackDataLen) Then
                PacketData(2) = PackDataLen
            Else
                PacketData(2) = flen - i * PackDataLen
                CheckBeginPack = 1
            End If

            ' Copies this packet's slice starting at offset i*64. Bytes past the slice length keep
            ' whatever the previous packet left there.
            For k = 0 To PacketData(2) - 1 Step 1
                PacketData(3 + k) = mBinFile(k + i * PackDataLen)
            Next

            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            ' The full 69-byte array is written even for a short final packet; byte 2 tells the
            ' device how many data bytes count.
            moRS232.Write(PacketData)

            RecWaitTimer = 0
            For j = 1 To 1000
                Thread.Sleep(1)
                Application.DoEvents()
                RecWaitTimer = RecWaitTimer + 1
                If (RecWaitTimer >= 500) Then
                    MsgBox("down Device app over time 2-" & i.ToString)
                    Return False
                End If

                ' The acknowledge must be as long as a packet (69 bytes) and echo the header and
                ' command 3.
                If (inBufIndex >= (PackDataLen + 5)) Then
                    If (inBuf(0) = (RS232_CFG_LEN_VER201) And inBuf(1) = 3) Then

                        Exit For
                    Else
                        MsgBox("down Device app back Fault 2-" & i.ToString)
                        Return False
                    End If
                End If
            Next
            ' 100 ms gap between packets.
            Thread.Sleep(100)
            Application.DoEvents()
            ' Leaving here skips the progress division. When flen < 64 the divisor flen \ 64 is 0,
            ' but packet 0 is then already the last one, so the division is never reached with 0.
            If (CheckBeginPack = 1) Then
                GoTo loop3
            End If
            ' For example, with flen = 1000, after packet 14 this gives 1400 / 15 ≈ 93.3, which is
            ' stored as 93.
            ProgressBar1.Value = ((i * 100) / (flen \ PackDataLen))
            labProcess.Text = ProgressBar1.Value.ToString() & "%"
        Next

loop3:
        ' One-second pause after the last packet before the closing command 4.
        Thread.Sleep(1000)
        Application.DoEvents()
        ReDim TXBUFFER(7)
        TXBUFFER(0) = RS232_CFG_LEN_VER201
        TXBUFFER(1) = 4
        ' Command 2 divided binfilelen down to 0, so it is set again to the image length.
        binfilelen = flen
        TXBUFFER(2) = binfilelen Mod 256
        binfilelen \= 256
        TXBUFFER(3) = binfilelen Mod 256
        binfilelen \= 256
        TXBUFFER(4) = binfilelen Mod 256
        binfilelen \= 256
        TXBUFFER(5) = binfilelen Mod 256
        TXBUFFER(6) = 0
        TXBUFFER(7) = 0
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(TXBUFFER)

        RecWaitTimer = 0
        For i = 1 To 1000
            Thread.Sleep(1)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If (RecWaitTimer >= 500) Then
                MsgBox("down Device app overtime 3!")
                Return False
            End If

            If (inBufIndex >= 8) Then
                If (inBuf(0) = (RS232_CFG_LEN_VER201) And inBuf(1) = 4) Then
                    Exit For
                Else
                    MsgBox("down Device app back Fault 3!")
                    Return False
                End If
            End If
        Next

        ' The bar reaches 100 only here, because the last packet jumps past the per-packet update.
        ProgressBar1.Value = 100
        labProcess.Text = "100%"
        Return True
    End Function


    ''' <summary>
    ''' Opens port gComNum, shows the progress panel and runs the download. The Boolean result is
    ''' not used.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        OpenCOM(gComNum)
        ProgressBar1.Value = 0
        PanelDownPro.Visible = True
        downStm32App()
    End Sub


    ''' <summary>
    ''' Opens gComNum at 57600 baud, 8 data bits, even parity and 1 stop bit, with DTR and RTS low.
    ''' It then sends 0x7F and expects a one-byte reply.
    ''' </summary>
    Private Sub btnOpenCom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenCom.Click
        Dim ms() As Byte

        Try
            With moRS232

                .Port = gComNum

                .BaudRate = 57600

                .DataBit = 8

                .StopBit = Rs232.DataStopBit.StopBit_1

                .Parity = Rs232.DataParity.Parity_Even

                .Timeout = 100
            End With

            moRS232.Open()

            moRS232.Dtr = False
            moRS232.Rts = False

            ' The receive thread starts only when the port reports open. Without it, later waits
            ' see no reply bytes.
            If moRS232.IsOpen = True Then

                '启动接收数据线程
                RecDataThread = New Thread(AddressOf RecData_Thread)
                RecDataThread.Start()

            End If

        Catch ex As Exception
            ' A failed open leaves before the 0x7F probe is sent.
            MsgBox("打开 COM" + gComNum.ToString + "口失败")
            Exit Sub

        End Try
        ReDim ms(0)

        ' Labstate turns yellow first and keeps that colour when the probe gets no 0x79 reply.
        Labstate.BackColor = Color.Yellow
        ms(0) = &H7F
        If SendBinData(ms, 1, 1) = 1 Then
            Labstate.Text = "Connect ok"
        End If
    End Sub
    ''' <summary>
    ''' Copies the first TXLEN bytes into the shared Sendbuff and writes them. With RXLEN = 0 it
    ''' returns 0 at once, without waiting. Otherwise it returns 1 only when reply byte RXLEN-1
    ''' equals 0x79, and 0 on any other byte or on a 500-tick time-out.
    ''' </summary>
    Private Function SendBinData(ByRef TXBUFFER As Byte(), ByVal TXLEN As Long, ByVal RXLEN As Integer) As Integer
        Dim i As Long

        ReDim Sendbuff(TXLEN - 1)
        For i = 0 To TXLEN - 1
            Sendbuff(i) = TXBUFFER(i)
        Next i
        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(Sendbuff)

        If RXLEN > 0 Then

            RecWaitTimer = 0
            ' The loop allows 1000 passes, but the RecWaitTimer check ends it at 500.
            For i = 1 To 1000
                Thread.Sleep(1)
                Application.DoEvents()
                RecWaitTimer = RecWaitTimer + 1
                If (RecWaitTimer >= 500) Then
                    MsgBox("back overtime !")
                    Exit For
                End If

                If (inBufIndex >= (RXLEN)) Then
                    For k = 0 To RXLEN - 1
                        Recvbuff(k) = inBuf(k)
                    Next k

                    ' Only the last expected byte is tested. With RXLEN = 1, that is the single
                    ' reply byte.
                    If Recvbuff(RXLEN - 1) = &H79 Then
                        SendBinData = 1
                        Exit Function
                    Else
                        ' On a non-0x79 reply, the first byte of the frame that drew it is shown
                        ' in labWriteHex.
                        labWriteHex.Text = Sendbuff(0).ToString
                        SendBinData = 0
                        Exit Function
                    End If
                End If
            Next
        End If
        SendBinData = 0
    End Function
    ''' <summary>
    ''' XOR of the first TXLEN bytes, starting from the function's default 0. For example, 08 00 00
    ''' 00 gives 0x08, which is the checksum hard-coded for the jump address.
    ''' </summary>
    Private Function Crccalc(ByRef TXBUFFER As Byte(), ByVal TXLEN As Long) As Byte
        Dim j As Long

        For j = 0 To TXLEN - 1
            Crccalc = Crccalc Xor TXBUFFER(j)
        Next j
    End Function

    Private Sub cmdOpen_Click()
    End Sub

    ''' <summary>
    ''' Loads the whole chosen file into bin and Slen. If the dialog is cancelled, the previous bin
    ''' and Slen are reused for padding.
    ''' </summary>
    Private Sub btnOpenHex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenHex.Click
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""

        If OpenFileDialog1.ShowDialog = DialogResult.OK Then
            Dim strfilepath As String
            Dim mfilebin As IO.FileStream

            strfilepath = OpenFileDialog1.FileName
            mfilebin = File.OpenRead(strfilepath)
            Slen = mfilebin.Length
            ReDim bin(Slen - 1)
            Slen = mfilebin.Read(bin, 0, Slen)
            mfilebin.Close()
        Else
        End If

        ' Slash is floating division. Stored in a whole-number BAnk it rounds to nearest: 1000
        ' bytes gives 3.906 → 4 and BINLEN 1279, while 300 bytes gives 1 and BINLEN 511.
        BAnk = (Slen / 256)
        BINLEN = (BAnk + 1) * 256 - 1

        Progresswrite.Maximum = BINLEN
        Progresswrite.Minimum = 0
        Progresswrite.Value = 0

        ' The write loop reads up to index BAnk*256 + 255, which equals BINLEN, so Binfile must
        ' reach at least that index.
        ReDim Binfile(BINLEN + 1)
        Dim address, addrl, addrh As Long

        For address = 0 To BINLEN
            addrl = address Mod 256
            addrh = address / 256
            If address < Slen Then
                Binfile(address) = bin(address)
            Else
                ' Space past the file is filled with 0xFF, so each page sent is a full 256 bytes.
                Binfile(address) = &HFF
            End If
        Next address
    End Sub

    ''' <summary>
    ''' Erases flash, then sends pages 0 to BAnk of Binfile. Each page goes out as a write command,
    ''' a 4-byte address with XOR, a 0xFF byte, 256 data bytes and a checksum. An optional jump
    ''' command follows. Each command byte is followed by its bitwise complement, for example 0x43
    ''' then 0xBC.
    ''' </summary>
    Private Sub btnWriteHEX_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteHEX.Click
        Dim mCrc As Byte
        Dim ms(2) As Byte
        Dim start_time, stop_time As Long

        ms(0) = &H43
        ms(1) = &HBC
        Dim mAck As Integer = SendBinData(ms, 2, 1)

        ' 0xFF followed by checksum 0x00 requests a global erase. Nothing is written unless both
        ' the command and the erase are acknowledged.
        ms(0) = &HFF
        ms(1) = 0
        If mAck <> 1 OrElse SendBinData(ms, 2, 1) <> 1 Then
            MsgBox("Earse flash error")
            Labstate.BackColor = Color.Red
            Exit Sub
        End If
        Labstate.Text = "Earse flash ok"

        Dim pag, Count As Long
        Dim TXBUFF() As Byte
        start_time = Environment.TickCount
        Labstate.Text = "Writing"

        For pag = 0 To BAnk
            ReDim ms(2)
            ms(0) = &H31
            ms(1) = &HCE
            ' The reply to the write command and to the address is not tested. Only the checksum
            ' reply at the end of the page decides whether writing goes on.
            SendBinData(ms, 2, 1)

            ReDim TXBUFF(5)
            TXBUFF(0) = &H8
            ' The address bytes are 0x08, pag \ 256, pag mod 256 and 0, giving 0x08000000 +
            ' 256*pag; pag 3 sends 08 00 03 00 with checksum 0x0B.
            TXBUFF(1) = pag \ 256
            TXBUFF(2) = pag Mod 256
            TXBUFF(3) = &H0
            TXBUFF(4) = Crccalc(TXBUFF, 4)
            SendBinData(TXBUFF, 5, 1)

            ReDim ms(0)
            ms(0) = &HFF
            ' Data bytes go out with RXLEN 0, so there is no per-byte wait.
            SendBinData(ms, 1, 0)

            ' Seeding with 0xFF folds the 0xFF byte sent before the data into the checksum.
            mCrc = &HFF
            For Count = 0 To &HFF
                ms(0) = Binfile(pag * 256 + Count)
                SendBinData(ms, 1, 0)
                mCrc = mCrc Xor ms(0)
            Next Count
            ms(0) = mCrc
            ' Anything but an ACK to the checksum, a time-out included, stops the write and turns
            ' Labstate red.
            If SendBinData(ms, 1, 1) <> 1 Then
                MsgBox("Write flash error")
                Labstate.BackColor = Color.Red
                Exit Sub
            End If
            ' Progresswrite.Maximum is BINLEN, so after the last page the value stays below the
            ' maximum until it is set there after the loop.
            Progresswrite.Value = (256 * pag)
        Next
        ' Jump request: 0x21/0xDE, then address 08 00 00 00 with its XOR checksum 0x08.
        If CheckJUMP.Checked = True Then
            ReDim ms(1)
            ms(0) = &H21
            ms(1) = &HDE
            SendBinData(ms, 2, 1)
            ReDim TXBUFF(4)
            TXBUFF(0) = &H8
            TXBUFF(1) = 0
            TXBUFF(2) = 0
            TXBUFF(3) = 0
            TXBUFF(4) = 8
            SendBinData(TXBUFF, 5, 1)
        End If
        Progresswrite.Value = (Progresswrite.Maximum)
        stop_time = Environment.TickCount
        ' TickCount difference in milliseconds, covering the page loop and any jump.
        Labstate.Text = "Total time: " & (stop_time - start_time) & " mS"
        Labstate.BackColor = Color.Green
    End Sub

    ''' <summary>
    ''' Sends 0x92 and its complement 0x6D. The label changes whatever the reply was.
    ''' </summary>
    Private Sub btnUnReadProtect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnReadProtect.Click
        Dim ms(1) As Byte
        ms(0) = &H92
        ms(1) = &H6D
        SendBinData(ms, 2, 1)
        Labstate.Text = "un read ok"
    End Sub

    ''' <summary>
    ''' Sends 0x82 and its complement 0x7D. As with unprotect, the label does not depend on the
    ''' reply.
    ''' </summary>
    Private Sub btnSetReadProtect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetReadProtect.Click
        Dim ms(1) As Byte
        ms(0) = &H82
        ms(1) = &H7D
        SendBinData(ms, 2, 1)
        Labstate.Text = "set read ok"
    End Sub


    ''' <summary>
    ''' The control handlers below store selections in fixed mCFG slots: 0, 1, 2, 7, 5 and 15.
    ''' </summary>
    Private Sub bmfiletype_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bmfiletype.SelectedIndexChanged
        mCFG(0) = bmfiletype.SelectedIndex
    End Sub
    Private Sub bmCanBaud1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bmCanBaud1.SelectedIndexChanged
        mCFG(1) = bmCanBaud1.SelectedIndex
    End Sub

    ''' <summary>
    ''' Besides storing 1 or 0 in slot 2, this enables or disables the three dependent controls
    ''' together.
    ''' </summary>
    Private Sub Enablesoft_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Enablesoft.CheckedChanged
        mCFG(2) = IIf(Enablesoft.Checked, 1, 0)
        If Enablesoft.Checked Then
            softfileenable.Enabled = True
            softcan1enable.Enabled = True
            softcan2enable.Enabled = True
        Else
            softfileenable.Enabled = False
            softcan1enable.Enabled = False
            softcan2enable.Enabled = False
        End If
    End Sub

    Private Sub softCanBaud1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles softCanBaud1.SelectedIndexChanged
        mCFG(7) = softCanBaud1.SelectedIndex
    End Sub

    Private Sub softfiletime_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles softfiletime.SelectedIndexChanged
        mCFG(5) = softfiletime.SelectedIndex
    End Sub

    Private Sub chkEnableFilter_V3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnableFilter_V3.CheckedChanged
        mCFG(15) = IIf(chkEnableFilter_V3.Checked, 1, 0)
        If chkEnableFilter_V3.Checked = True Then
            panelFilter_V3.Enabled = True
        Else
            panelFilter_V3.Enabled = False
        End If

    End Sub

    Private Sub btnDefault_V3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault_V3.Click
        SetDefault_v3()
    End Sub
    ''' <summary>
    ''' Zeroes mCFG indexes 0 through 128, clears the filter list and puts the controls back to
    ''' their first entries and to zero IDs. Setting SelectedIndex or Checked fires the handlers
    ''' above only when the value actually changes, and those handlers write the same 0 again.
    ''' </summary>
    Sub SetDefault_v3()
        Dim i As Integer

        mCFG(0) = 0
        mCFG(1) = 0
        mCFG(2) = 0
        mCFG(3) = 0

        mCFG(4) = 0
        mCFG(5) = 0
        mCFG(6) = 0
        mCFG(7) = 0

        mCFG(8) = 0
        mCFG(9) = 0
        mCFG(10) = 0
        mCFG(11) = 0

        mCFG(FILTERNUM) = 0
        mCFG(13) = 0
        mCFG(14) = 0
        mCFG(15) = 0

        mCFG(16) = 0
        mCFG(17) = 0
        mCFG(18) = 0
        mCFG(19) = 0

        mCFG(20) = 0
        mCFG(21) = 0
        mCFG(22) = 0
        mCFG(23) = 0

        mCFG(24) = 0
        mCFG(25) = 0
        mCFG(RS232_CFG_LEN_VER201) = 0
        mCFG(27) = 0

        mCFG(28) = 0
        mCFG(29) = 0
        mCFG(30) = 0
        mCFG(31) = 0

        ' i runs from 0 to 96, so this clears mCFG(32) through mCFG(128); mCFG needs at least 129
        ' elements.
        For i = 0 To 127 - 31
            mCFG(32 + i) = 0
        Next

        lvFilter_V3.Items.Clear()

        bmfiletype.SelectedIndex = 0
        bmCanBaud1.SelectedIndex = 0
        Enablesoft.Checked = False

        softCanBaud1.SelectedIndex = 0
        softCanBaud2.SelectedIndex = 0
        softfiletime.SelectedIndex = 0

        bmCanBaud2.SelectedIndex = 0
        softfiletype.SelectedIndex = 0
        cmbFilterMode_V3.SelectedIndex = 0
        chkEnableFilter_V3.Checked = False
        txtStartID_V3.Text = "000000"
        txtStopID_V3.Text = "000000"
        txtStartSign.Text = "00"
        txtEndSign.Text = "00"
    End Sub

    ''' <summary>
    ''' Frame of 133 bytes: 1, 0x06, mCFG(0..127), a CRC16 of the first 130 bytes (high byte first)
    ''' and 0x1B. For example, checksum 0x1234 puts 0x12 in byte 130 and 0x34 in byte 131.
    ''' </summary>
    Private Sub btnWrite_V3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWrite_V3.Click
        Dim checksum As Integer
        Dim i, j As Integer
        ReDim vWrite(132)
        vWrite(0) = 1
        vWrite(1) = &H6
        For i = 0 To 127 Step 1
            vWrite(i + 2) = mCFG(i)
        Next
        checksum = CRC16(vWrite, 130)
        vWrite(130) = checksum >> 8
        vWrite(131) = checksum And 255
        vWrite(132) = &H1B

        inBufIndex = 0
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        ' Both directions are purged here, unlike the other senders, so that stale input is
        ' dropped before the reply.
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.RXClear)
        moRS232.Write(vWrite)
        Thread.Sleep(10)
        RecWaitTimer = 0
        ' Waits up to 2000 passes of 10 ms, about 20 s.
        For j = 1 To 2000
            Thread.Sleep(10)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If (RecWaitTimer >= 2000) Then
                Exit For
            End If

            ' When HardVer is 200 or less, no reply is examined, and the loop ends in the failure
            ' message.
            If HardVer > 200 Then
                ' Exactly 133 bytes are required. A reply that overshoots that count is never
                ' accepted.
                If inBufIndex = 133 Then
                    If CHKPage(inBuf, inBufIndex) > 0 Then
                        If inBuf(1) = &H16 Then
                            For i = 0 To 127 Step 1
                                ' Success needs the device to echo every one of the 128 settings.
                                ' The first mismatch reports failure.
                                If mCFG(i) <> inBuf(i + 2) Then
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
    ''' ReadOldVer runs only after a successful read and after its message box is closed.
    ''' </summary>
    Private Sub btnRead_V3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRead_V3.Click
        If ReadCFG_V3() = False Then
            MsgBox("读取参数失败！")
        Else
            MsgBox("读取参数成功！")
            ReadOldVer()
        End If
    End Sub

    ''' <summary>
    ''' Puts a CRC16 of vRead's first 4 bytes into bytes 4 and 5, high byte first, and sends vRead.
    ''' The reply is checked once, after a fixed 150 × 10 ms wait.
    ''' </summary>
    Function ReadCFG_V3() As Boolean
        Dim i As Integer
        Dim crcValue As Integer

        inBufIndex = 0
        crcValue = CRC16(vRead, 4)
        vRead(4) = crcValue \ 256
        vRead(5) = crcValue Mod 256

        ' Only the transmit buffer is purged, so inBufIndex = 0 is what discards earlier reply
        ' bytes.
        moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
        moRS232.Write(vRead)

        RecWaitTimer = 0
        ' There is no early exit on data, so every call takes about 1.5 s.
        For i = 1 To 200
            Thread.Sleep(10)
            Application.DoEvents()
            RecWaitTimer = RecWaitTimer + 1
            If (RecWaitTimer >= 150) Then
                Exit For
            End If
        Next

        ' Accepts only HardVer 303 or higher and a 133-byte reply that passes CHKPage with
        ' function byte 0x13. It then copies the 128 settings into mCFG and refreshes the controls
        ' through ShowCFG_v3.
        If HardVer >= 303 Then
            If inBufIndex = 133 Then
                If CHKPage(inBuf, inBufIndex) > 0 Then
                    If inBuf(1) = &H13 Then
                        For i = 0 To 127 Step 1
                            mCFG(i) = inBuf(i + 2)
                        Next
                        ShowCFG_v3()
                        ReadCFG_V3 = True
                        Exit Function
                    End If
                End If
            End If
        End If

        ReadCFG_V3 = False

    End Function
End Class
