' Shows and edits the v3 device configuration held in the byte buffer mCFG, and sends a text
' command over the serial port. ShowCFG_v3 copies mCFG into the form's combo boxes, check boxes
' and filter list. The SelectedIndexChanged handlers and refresh_Filter write edits back to the
' same mCFG offsets. The filter table is a count at mCFG(31) followed by 8-byte entries from
' mCFG(32). mFilterGroup_V3 must equal the number of rows in lvFilter_V3, because adding, deleting
' and refresh_Filter index rows by it.
Imports System.Collections.Generic
Imports System.Windows.Forms
Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

    'mCFG存放从单片机中读取的数据

    '过滤器变量液晶屏
    '设备版本
    '3.03版

    Public Structure CONF
        Dim IP() As Byte   '127.0.0.1存储格式：0x01,0x00,0x00,0x7f        
        Dim Mask() As Byte '255.255.255.0存储格式：0x00,0x00,0x00,0xff
    End Structure

    ''' <summary>
    ''' Setting SelectedIndex here raises the change handlers below, which write the same value back
    ''' into mCFG. An exception, such as an mCFG value outside a combo's item range, stops the
    ''' update at that point. It shows one Flash-read error and leaves the later controls unchanged.
    ''' </summary>
    Public Sub ShowCFG_v3()
        Dim value As UInt32
        Dim value2 As UInt32
        Dim mmstr As String = ""
        Dim i As Integer, j As Integer

        Try
            bmfiletype.SelectedIndex = mCFG(0)
            bmCanBaud1.SelectedIndex = mCFG(1)
            ' Any non-zero byte 2 counts as enabled, and it also decides whether the three soft
            ' enable boxes can be used; byte 6 is not read here.
            Enablesoft.Checked = (mCFG(2) <> 0)
            bmCanBaud2.SelectedIndex = mCFG(3)

            softfiletype.SelectedIndex = mCFG(4)
            softfiletime.SelectedIndex = mCFG(5)
            softCanBaud1.SelectedIndex = mCFG(7)
            softCanBaud2.SelectedIndex = mCFG(8)
            '---------------------------

            value = 0
            value2 = &HC0000000UI

            If Enablesoft.Checked Then
                softfileenable.Enabled = True
                softcan1enable.Enabled = True
                softcan2enable.Enabled = True
            Else
                softfileenable.Enabled = False
                softcan1enable.Enabled = False
                softcan2enable.Enabled = False
            End If

            '-----------------------------------------------------------------
            value = 0
            For i = 0 To 3
                value = value * 256 + mCFG(13 - i)
            Next
            ' A non-zero byte 15 enables the filter panel; zero disables it.
            chkEnableFilter_V3.Checked = (mCFG(15) <> 0)
            If chkEnableFilter_V3.Checked Then
                panelFilter_V3.Enabled = True
            Else
                panelFilter_V3.Enabled = False
            End If

            '过滤器列表
            mFilterGroup_V3 = mCFG(31)
            '显示滤波器设置
            lvFilter_V3.Items.Clear()
            ' Entry i occupies bytes 32+8i to 39+8i: the start ID, then the end ID, each four
            ' bytes little-endian. Reading j from 0 takes byte 35+8i first, so that byte becomes
            ' the top byte.
            For i = 0 To mFilterGroup_V3 - 1
                value = 0
                For j = 0 To 3
                    value = value * 256 + mCFG(i * 8 + 35 - j)
                Next
                ' Bits 30 and 31 of the start word give the channel and frame type: 00 CAN1
                ' standard, 01 CAN1 extended, 10 CAN2 standard, 11 CAN2 extended. Bytes 23 01 00
                ' 40 give 0x40000123, shown as CAN1 extended with ID 123; the mask keeps the low
                ' 29 bits.
                If (value And &HC0000000UL) = &H40000000UL Then
                    lvFilter_V3.Items.Add("CAN1扩展帧")
                    value = value And &H1FFFFFFFUL
                ElseIf (value And &HC0000000UL) = &H80000000UL Then
                    lvFilter_V3.Items.Add("CAN2标准帧")
                    value = value And &H1FFFFFFFUL
                ElseIf (value And &HC0000000UL) = &HC0000000UL Then
                    lvFilter_V3.Items.Add("CAN2扩展帧")
                    value = value And &H1FFFFFFFUL
                Else
                    value = value And &H1FFFFFFFUL
                    lvFilter_V3.Items.Add("CAN1标准帧")
                End If
                ' Hex() writes no leading zeros; refresh_Filter parses this text back in base 16.
                lvFilter_V3.Items(i).SubItems.Add(Hex(value))

                value = 0
                For j = 0 To 3
                    value = value * 256 + mCFG(i * 8 + 39 - j)
                Next
                ' refresh_Filter puts the type bits into the end word too, but only the start
                ' word's bits choose the label; here they are simply masked off.
                value = value And &H1FFFFFFFUL
                lvFilter_V3.Items(i).SubItems.Add(Hex(value))
            Next
        Catch ex As Exception
            MsgBox("读Flash错误!")
        End Try
    End Sub
    Private Sub btnAddFilter_V3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFilter_V3.Click
        ' When the table already holds FILTERNUM entries, the click does nothing and shows no
        ' message.
        If mFilterGroup_V3 < FILTERNUM Then
            ' Start and stop must be hex text, as refresh_Filter parses them; otherwise no row is
            ' added.
            Try
                Convert.ToUInt32(txtStartID_V3.Text, 16)
                Convert.ToUInt32(txtStopID_V3.Text, 16)
            Catch ex As Exception
                MsgBox("数据格式错误！")
                Exit Sub
            End Try
            ' The new row is addressed at index mFilterGroup_V3, which holds only while the
            ' counter equals the row count. refresh_Filter stores any mode text other than its
            ' three matched labels as CAN1 standard.
            lvFilter_V3.Items.Add(cmbFilterMode_V3.Text)
            lvFilter_V3.Items(mFilterGroup_V3).SubItems.Add(txtStartID_V3.Text)
            lvFilter_V3.Items(mFilterGroup_V3).SubItems.Add(txtStopID_V3.Text)
            mFilterGroup_V3 += 1
            refresh_Filter()
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the count and one 8-byte entry per list row. Slots after the last row keep their
    ''' old bytes; ShowCFG_v3 ignores them because mCFG(31) limits the count.
    ''' </summary>
    Sub refresh_Filter()
        Dim lvtemp As Byte = 0
        mCFG(31) = mFilterGroup_V3
        Dim i As Int32
        Dim value As UInt32

        For i = 0 To mFilterGroup_V3 - 1
            If lvFilter_V3.Items(i).SubItems(0).Text = "CAN1扩展帧" Then
                lvtemp = &H40
            ElseIf lvFilter_V3.Items(i).SubItems(0).Text = "CAN2扩展帧" Then
                lvtemp = &HC0
            ElseIf lvFilter_V3.Items(i).SubItems(0).Text = "CAN2标准帧" Then
                lvtemp = &H80
            Else
                lvtemp = &H0
            End If
            ' The value is stored low byte first, with the type bits ORed into the top byte. A
            ' "CAN2扩展帧" row with start ID 1FF becomes FF 01 00 C0. The end ID's top byte at 39+8i
            ' gets the same bits.
            value = Convert.ToUInt32(lvFilter_V3.Items(i).SubItems(1).Text, 16)
            mCFG(32 + i * 8) = value Mod 256
            value = (value \ 256)
            mCFG(33 + i * 8) = value Mod 256
            value = (value \ 256)
            mCFG(34 + i * 8) = value Mod 256
            value = (value \ 256)
            mCFG(35 + i * 8) = value Mod 256
            mCFG(35 + i * 8) = mCFG(35 + i * 8) Or lvtemp

            value = Convert.ToUInt32(lvFilter_V3.Items(i).SubItems(2).Text, 16)
            mCFG(36 + i * 8) = value Mod 256
            value = (value \ 256)
            mCFG(37 + i * 8) = value Mod 256
            value = (value \ 256)
            mCFG(38 + i * 8) = value Mod 256
            value = (value \ 256)
            mCFG(39 + i * 8) = value Mod 256
            mCFG(39 + i * 8) = mCFG(39 + i * 8) Or lvtemp
        Next
    End Sub

    ''' <summary>
    ''' The counter drops by one for each removed row so it keeps matching the list. refresh_Filter
    ''' then rewrites mCFG(31) and the entries for the shorter table.
    ''' </summary>
    Private Sub btnDelFilter_V3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelFilter_V3.Click
        Dim value As System.Windows.Forms.ListView.SelectedListViewItemCollection
        value = lvFilter_V3.SelectedItems
        For Each item As ListViewItem In value
            lvFilter_V3.Items.Item(item.Index).Remove()
            mFilterGroup_V3 -= 1
        Next
        refresh_Filter()
    End Sub

    Private Sub txtCanBaud2_V3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Label47_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label47.Click

    End Sub

    ''' <summary>
    ''' Nothing is sent while moRS232 is closed. The buffer has Length+3 bytes and index Length is
    ''' never set, so one zero byte lies between the text and CR LF.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim i As Integer
        Dim SetBuf(TextBox1.Text.Length + 2) As Byte
        Dim iTry As Integer
        '打开端口后，发送参数，开始通讯
        If moRS232.IsOpen Then
            For i = 0 To TextBox1.Text.Length - 1
                SetBuf(i) = AscW(TextBox1.Text(i))
            Next i
            SetBuf(TextBox1.Text.Length + 1) = &HD
            SetBuf(TextBox1.Text.Length + 2) = &HA

            ' inBufIndex is reset and both port buffers are purged before writing, so only bytes
            ' of this reply count toward the seven awaited below.
            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.RXClear)
            moRS232.Write(SetBuf)
            Threading.Thread.Sleep(10)
            RecWaitTimer = 0
            ' Each pass sleeps at least 1 ms and lets queued events run through DoEvents; this
            ' loop never changes inBufIndex itself. RecWaitTimer reaches 500 on the last pass, so
            ' the timeout message always shows before the passes run out.
            For iTry = 1 To 500

                Threading.Thread.Sleep(1)
                Application.DoEvents()
                RecWaitTimer += 1
                '超时保护
                If RecWaitTimer >= 500 Then       '大于5秒报错
                    MsgBox("连接超时")
                    Exit For
                End If
                ' Once seven bytes have arrived, only the first four are compared with the
                ' expected reply, and any other content reports failure. Both outcomes end the
                ' wait.
                If inBufIndex >= 7 Then

                    If inBuf(0) = &H4E And inBuf(1) = &H54 And inBuf(2) = &H4F And inBuf(3) = &H4B Then
                        MsgBox("设置时间成功")
                        Exit For
                    Else
                        MsgBox("设置时间失败")
                        Exit For
                    End If

                End If
            Next

        End If
    End Sub
    Private Sub softfiletype_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles softfiletype.SelectedIndexChanged

        ' Stores the index in byte 4, which ShowCFG_v3 reads for this combo, so mCFG stays in step
        ' with what is shown.
        mCFG(4) = softfiletype.SelectedIndex
    End Sub

    Private Sub bmCanBaud2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bmCanBaud2.SelectedIndexChanged
        ' Stores the index in byte 3, the slot ShowCFG_v3 loads into this combo.
        mCFG(3) = bmCanBaud2.SelectedIndex
    End Sub


    Private Sub readtime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles readtime.Click
        ReadOldVer()
    End Sub


    Private Sub softCanBaud2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles softCanBaud2.SelectedIndexChanged
        ' Stores the index in byte 8, the slot ShowCFG_v3 loads into this combo.
        mCFG(8) = softCanBaud2.SelectedIndex
    End Sub


End Class
