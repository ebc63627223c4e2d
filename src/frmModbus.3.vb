' Configures a device over TCP from a Windows form. Setting handlers build CONFIG_SET frames and
' pass them to SendData; each frame is the ASCII text, two zero bytes and a section byte (1
' network and CAN baud settings, 2 receive table, 3 transmit table). Reading handlers clear RecOK,
' send a 13-byte CONFIG_GET, poll for up to 4 s until RecOK turns true, then check readBuffer for
' CONFIG_ACK and decode it. Tables are edited as text in txtRecMap, one comma-separated line per
' entry. GetMapValue and GetMapValue2 pack that text into 8- or 11-byte records behind a count
' byte, and MapValueToStr and MapValueToStr2 turn the records back into text, so each pair must
' keep the same layout. getMode and ConnectDevice read the device mode after connecting and enable
' parts of the form by its value.
Imports System.IO
Imports System.Net.Sockets
Partial Public Class frmModbus
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends section 1. The 14-byte header (text, two zeros, section 1, one zero) is followed by
    ''' four 6-byte entries, each a 5 marker, a type byte (3 IP, 4 mask, 5 gateway, 6 CAN baud) and
    ''' four value bytes, giving 14 + 24 = 38 bytes. The reading handlers walk the same marker, type
    ''' and value layout. No conversion here is caught, so an address part above 255, or text with
    ''' fewer than four dot-separated parts, raises an exception out of the handler.
    ''' </summary>
    Private Sub btnSetBase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetBase.Click
        Dim wtmp(200) As Byte
        Dim StartCount, ends As Short
        Dim templ As UInt64
        wtmp(0) = 67 'C
        wtmp(1) = 79 'O
        wtmp(2) = 78 'N
        wtmp(3) = 70 'F
        wtmp(4) = 73 'I
        wtmp(5) = 71 'G
        wtmp(6) = 95 '_
        wtmp(7) = 83 'S
        wtmp(8) = 69 'E
        wtmp(9) = 84 'T
        wtmp(10) = 0
        wtmp(11) = 0
        wtmp(12) = 1
        wtmp(13) = 0
        StartCount = 13

        ' ends always points at the last byte written. Each entry fills ends+1 to ends+6 and then
        ' ends moves on by 6, so the entries land at 14-19, 20-25, 26-31 and 32-37.
        ends = StartCount
        wtmp(ends + 1) = 5
        wtmp(ends + 2) = 3
        Dim cc() As String = txtIP.Text.Split("."c)
        Dim j As Integer
        For j = 0 To 3
            wtmp(ends + 3 + j) = Math.Round(Val(cc(j)))
        Next
        ends += 6

        wtmp(ends + 1) = 5
        wtmp(ends + 2) = 4
        cc = txtMask.Text.Split("."c)
        For j = 0 To 3
            wtmp(ends + 3 + j) = Math.Round(Val(cc(j)))
        Next
        ends += 6

        wtmp(ends + 1) = 5
        wtmp(ends + 2) = 5
        cc = txtGateWay.Text.Split("."c)
        For j = 0 To 3
            wtmp(ends + 3 + j) = Math.Round(Val(cc(j)))
        Next
        ends += 6

        wtmp(ends + 1) = 5
        wtmp(ends + 2) = 6
        templ = Math.Round(Val(txtCanBaud.Text))
        For j = 0 To 3
            ' The baud rate is stored low byte first: 250000 is 0x0003D090, so the bytes are 0x90,
            ' 0xD0, 0x03, 0x00.
            wtmp(ends + 3 + j) = (templ \ CLng(Math.Pow(256, j))) Mod 256
        Next
        ends += 6

        ' ends is 37 here, so 38 bytes, indexes 0 through 37, are sent.
        SendData(wtmp, 0, ends + 1)

    End Sub

    ''' <summary>
    ''' Sends section 2. GetMapValue packs txtRecMap into wtmp from index 13 as a count byte plus 8
    ''' bytes per line and returns 1 + 8 × lines, so two lines give 17 and a 30-byte frame.
    ''' </summary>
    Private Sub btnSetRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetRec.Click
        Dim wtmp(340) As Byte
        Dim StartCount As Short
        Dim i As Integer
        i = 0
        wtmp(0) = 67 'C
        wtmp(1) = 79 'O
        wtmp(2) = 78 'N
        wtmp(3) = 70 'F
        wtmp(4) = 73 'I
        wtmp(5) = 71 'G
        wtmp(6) = 95 '_
        wtmp(7) = 83 'S
        wtmp(8) = 69 'E
        wtmp(9) = 84 'T
        wtmp(10) = 0
        wtmp(11) = 0
        wtmp(12) = 2
        StartCount = 13

        i = GetMapValue(txtRecMap.Text, wtmp, StartCount)
        ' 0 means the text was rejected (more than 32 lines, a bad line or a conversion error),
        ' and nothing is sent.
        If i = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub
        Else
            SendData(wtmp, 0, 13 + i)
        End If
    End Sub

    ''' <summary>
    ''' Sends section 3 from the same txtRecMap text, packed by GetMapValue2 into 11-byte records.
    ''' wtmp holds 341 bytes, so 29 lines fit (last index 13 + 1 + 319 − 1 = 332). A 30th line
    ''' writes past the end; GetMapValue2 catches that, returns 0, and the error box shows.
    ''' </summary>
    Private Sub btnSetSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetSend.Click
        Dim wtmp(340) As Byte
        Dim StartCount As Short
        Dim i As Integer
        i = 0
        wtmp(0) = 67 'C
        wtmp(1) = 79 'O
        wtmp(2) = 78 'N
        wtmp(3) = 70 'F
        wtmp(4) = 73 'I
        wtmp(5) = 71 'G
        wtmp(6) = 95 '_
        wtmp(7) = 83 'S
        wtmp(8) = 69 'E
        wtmp(9) = 84 'T
        wtmp(10) = 0
        wtmp(11) = 0
        wtmp(12) = 3
        StartCount = 13

        i = GetMapValue2(txtRecMap.Text, wtmp, StartCount)
        If i = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub
        Else
            SendData(wtmp, 0, 13 + i)
        End If

    End Sub

    ''' <summary>
    ''' Asks for section 2 and, if a CONFIG_ACK reply with section byte 2 comes back, puts the
    ''' decoded receive table into txtRecMap. Thread.Sleep runs on the form's thread and nothing
    ''' pumps messages, so the form neither repaints nor takes input while it waits.
    ''' </summary>
    Private Sub btnReadRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadRec.Click
        Dim wtmp(100) As Byte
        Dim StartCount As Short
        Dim ta, ta1, ta2, ta3 As String
        Dim t1 As Integer
        Dim startTime As Date
        Dim endTime As Timespan
        Dim tp As Long
        Dim tBuf(0 To 1023) As Byte


        wtmp(0) = 67 'C
        wtmp(1) = 79 'O
        wtmp(2) = 78 'N
        wtmp(3) = 70 'F
        wtmp(4) = 73 'I
        wtmp(5) = 71 'G
        wtmp(6) = 95 '_
        wtmp(7) = 71 'G
        wtmp(8) = 69 'E
        wtmp(9) = 84 'T
        wtmp(10) = 0
        wtmp(11) = 0
        wtmp(12) = 2

        ' RecOK is cleared first so that an earlier reply is not taken as the answer.
        RecOK = False
        SendData(wtmp, 0, 13)
        startTime = Now()

        ' This polls RecOK every 9 ms. After 4 s the socket is closed and nothing is parsed.
        Do
            Threading.Thread.Sleep(9)
            endTime = Now() - startTime
            If RecOK Then Exit Do
            If endTime.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Sub
            End If
        Loop
        ' The first ten reply bytes are compared as text with CONFIG_ACK. readBuffer(12) then
        ' holds the section, in the same place as in the request.
        ta = ""
        For StartCount = 0 To 9
            ta = ta & Chr(readBuffer(StartCount))
        Next
        t1 = 0
        ta1 = ""
        ta2 = ""
        ta3 = ""
        tp = 0
        If ta = "CONFIG_ACK" Then
            Select Case readBuffer(12)
                Case 1  '通讯配置

                    ' t1 starts at 13 and moves one byte before each test, so scanning starts at
                    ' 14. After a value is read, t1 is left on its last byte, so the next pass
                    ' lands on the following 5 marker. The walk ends only at the type 6 entry.
                    t1 = 13
                    Do
                        t1 = t1 + 1
                        If readBuffer(t1) = 5 Then
                            t1 = t1 + 1
                            Select Case readBuffer(t1)
                                Case 3  'ip address
                                    t1 = t1 + 1
                                    ' Str puts a space before each number, so bytes 192, 168, 1,
                                    ' 10 become " 192. 168. 1. 10".
                                    ta1 = Str(readBuffer(t1)) & "." & Str(readBuffer(t1 + 1)) & "." & Str(readBuffer(t1 + 2)) & "." & Str(readBuffer(t1 + 3))
                                    t1 = t1 + 3
                                Case 4  'subnet mask
                                    t1 = t1 + 1
                                    ta2 = Str(readBuffer(t1)) & "." & Str(readBuffer(t1 + 1)) & "." & Str(readBuffer(t1 + 2)) & "." & Str(readBuffer(t1 + 3))
                                    t1 = t1 + 3
                                Case 5  'gate way
                                    t1 = t1 + 1
                                    ta3 = Str(readBuffer(t1)) & "." & Str(readBuffer(t1 + 1)) & "." & Str(readBuffer(t1 + 2)) & "." & Str(readBuffer(t1 + 3))
                                    t1 = t1 + 3
                                Case 6  'can baud
                                    t1 = t1 + 1
                                    tp = readBuffer(t1 + 3)
                                    tp = tp * 256 + CLng(readBuffer(t1 + 2))
                                    tp = tp * 256 + CLng(readBuffer(t1 + 1))
                                    tp = tp * 256 + CLng(readBuffer(t1))
                                    t1 = t1 + 3
                                    Exit Do
                            End Select
                        End If
                    Loop

                Case 2  '接收配置
                    t1 = 0
                    ' The reply holds the entry count at byte 14 and the records from byte 15, one
                    ' byte later than the count sits in a CONFIG_SET frame.
                    t1 = readBuffer(14)
                    txtRecMap.Text = MapValueToStr(t1, readBuffer, 15)

                Case 3 '发送配置
                    t1 = 0
                    t1 = readBuffer(14)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Turns mLen 8-byte receive records, starting at rbuf(start), back into the text GetMapValue
    ''' reads. Each line holds a hex ID, two decimal fields, a hex field and a decimal field, and
    ''' lines are joined with CRLF with none after the last. Bytes FE 00 EA 18 01 02 0A 08 give
    ''' "18EA00FE, 1, 2,0A, 8"; the spaces come from Str.
    ''' </summary>
    Public Function MapValueToStr(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim s As String = ""
        Dim PortS As String = ""
        Dim tp, k, idStart As Integer
        tp = start
        ' mLen is cut to the whole records left in rbuf, so a large count byte cannot read past
        ' the end. With a 1001-byte buffer and start 1, at most 1000 \ 8 = 125 records are read.
        If mLen > (rbuf.Length - start) \ 8 Then
            mLen = Math.Max(0, (rbuf.Length - start) \ 8)
        End If
        For k = 0 To mLen - 1
            ' The 4-byte ID is printed high byte first. Leading 00 bytes of the upper three are
            ' left out, but the low byte is always printed, so ID 0x123 shows as "0123" and
            ' 0x18EA00FE as "18EA00FE".
            idStart = s.Length
            PortS = myHex(rbuf(tp + 3))
            If (PortS <> "00" Or s.Length > idStart) Then
                s = s + PortS
            End If
            PortS = myHex(rbuf(tp + 2))
            If (PortS <> "00" Or s.Length > idStart) Then
                s = s + PortS
            End If
            PortS = myHex(rbuf(tp + 1))
            If (PortS <> "00" Or s.Length > idStart) Then
                s = s + PortS
            End If
            s = s & myHex(rbuf(tp)) & ","
            tp = tp + 4
            s = s & (Str(rbuf(tp))) & ","
            tp = tp + 1
            s = s & (Str(rbuf(tp))) & ","
            tp = tp + 1
            ' The third field is hex, as GetMapValue reads it.
            s = s & myHex(rbuf(tp)) & ","
            tp = tp + 1
            s = s & (Str(rbuf(tp)))
            If (k < mLen - 1) Then
                s = s + vbCrLf
            End If
            tp = tp + 1
        Next
        Return s
    End Function

    ''' <summary>
    ''' Does the same exchange as btnReadRec for section 3. The count at byte 14 and the 11-byte
    ''' records from byte 15 are decoded by MapValueToStr2 into txtRecMap, replacing whatever table
    ''' was shown there.
    ''' </summary>
    Private Sub btnReadSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadSend.Click
        Dim wtmp(100) As Byte
        Dim StartCount As Short
        Dim ta, ta1, ta2, ta3 As String
        Dim t1 As Integer
        Dim startTime As Date
        Dim endTime As Timespan
        Dim tp As Long
        Dim tBuf(0 To 1023) As Byte


        wtmp(0) = 67 'C
        wtmp(1) = 79 'O
        wtmp(2) = 78 'N
        wtmp(3) = 70 'F
        wtmp(4) = 73 'I
        wtmp(5) = 71 'G
        wtmp(6) = 95 '_
        wtmp(7) = 71 'G
        wtmp(8) = 69 'E
        wtmp(9) = 84 'T
        wtmp(10) = 0
        wtmp(11) = 0
        wtmp(12) = 3

        RecOK = False
        SendData(wtmp, 0, 13)
        startTime = Now()

        Do
            Threading.Thread.Sleep(9)
            endTime = Now() - startTime
            If RecOK Then Exit Do
            If endTime.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Sub
            End If
        Loop
        ta = ""
        For StartCount = 0 To 9
            ta = ta & Chr(readBuffer(StartCount))
        Next
        t1 = 0
        ta1 = ""
        ta2 = ""
        ta3 = ""
        tp = 0
        If ta = "CONFIG_ACK" Then
            Select Case readBuffer(12)
                Case 1  '通讯配置

                    t1 = 13
                    Do
                        t1 = t1 + 1
                        If readBuffer(t1) = 5 Then
                            t1 = t1 + 1
                            Select Case readBuffer(t1)
                                Case 3  'ip address
                                    t1 = t1 + 1
                                    ta1 = Str(readBuffer(t1)) & "." & Str(readBuffer(t1 + 1)) & "." & Str(readBuffer(t1 + 2)) & "." & Str(readBuffer(t1 + 3))
                                    t1 = t1 + 3
                                Case 4  'subnet mask
                                    t1 = t1 + 1
                                    ta2 = Str(readBuffer(t1)) & "." & Str(readBuffer(t1 + 1)) & "." & Str(readBuffer(t1 + 2)) & "." & Str(readBuffer(t1 + 3))
                                    t1 = t1 + 3
                                Case 5  'gate way
                                    t1 = t1 + 1
                                    ta3 = Str(readBuffer(t1)) & "." & Str(readBuffer(t1 + 1)) & "." & Str(readBuffer(t1 + 2)) & "." & Str(readBuffer(t1 + 3))
                                    t1 = t1 + 3
                                Case 6  'can baud
                                    t1 = t1 + 1
                                    tp = readBuffer(t1 + 3)
                                    tp = tp * 256 + CLng(readBuffer(t1 + 2))
                                    tp = tp * 256 + CLng(readBuffer(t1 + 1))
                                    tp = tp * 256 + CLng(readBuffer(t1))
                                    t1 = t1 + 3
                                    Exit Do
                            End Select
                        End If
                    Loop

                Case 2  '接收配置
                    t1 = 0
                    t1 = readBuffer(14)

                Case 3 '发送配置
                    t1 = 0
                    t1 = readBuffer(14)
                    txtRecMap.Text = MapValueToStr2(t1, readBuffer, 15)
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Picks a file and stores its path in labFileName. downMap reads the path from there, not from
    ''' a parameter.
    ''' </summary>
    Private Sub btnOpen1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen1.Click
        Me.OpenFileDialog1.InitialDirectory = Application.StartupPath
        Me.OpenFileDialog1.Filter = "All files (*.*)|*.*"
        Me.OpenFileDialog1.FilterIndex = 2
        Me.OpenFileDialog1.RestoreDirectory = True
        Me.OpenFileDialog1.FileName = ""

        If Me.OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.labFileName.Text = Me.OpenFileDialog1.FileName
            downMap()
        End If
    End Sub
    ''' <summary>
    ''' Loads a receive table file by packing and then unpacking it. GetMapValue packs the text into
    ''' tBuf with the count at tBuf(0), and MapValueToStr rebuilds the text for txtRecMap. The table
    ''' is shown in normalized form: a line "123,1,2,A,8" comes back as "0123, 1, 2,0A, 8". A file
    ''' that fails to parse leaves txtRecMap unchanged.
    ''' </summary>
    Public Sub downMap()
        Dim Tips As String
        Dim i As Integer, tBuf(0 To 1000) As Byte

        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub
        End If
        If Not File.Exists(labFileName.Text) Then

            MsgBox("文件不存在")
            Exit Sub
        End If

        Tips = ReadFile(labFileName.Text)

        i = GetMapValue(Tips, tBuf, 0)
        If i = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub
        Else
            txtRecMap.Text = MapValueToStr(tBuf(0), tBuf, 1)
        End If

    End Sub
    ''' <summary>
    ''' Reads the whole file as one string with StreamReader's default encoding, which is UTF-8
    ''' unless a byte order mark says otherwise. The path opened is labFileName.Text.
    ''' </summary>
    Public Function ReadFile(ByVal mfile As String) As String
        Dim tfile As StreamReader
        Dim tempBuf As String = ""
        tfile = New StreamReader(labFileName.Text)
        tempBuf = tfile.ReadToEnd
        tfile.Close()
        Return tempBuf
    End Function

    ''' <summary>
    ''' Packs receive table text into mBuf. mBuf(start) gets the line count, and each line of five
    ''' comma fields becomes 8 bytes: the ID as 4 bytes low byte first, then fields 1, 2, 3 (hex)
    ''' and 4, each taken mod 256. Returns the bytes written, 1 + 8 × lines. Returns 0 if there are
    ''' more than 32 lines, if a line is shorter than 8 characters or does not have exactly five
    ''' fields, or if any conversion throws.
    ''' </summary>
    Public Function GetMapValue(ByVal strTemp As String, ByRef mBuf() As Byte, ByVal start As Short) As Object
        Dim sTemp() As String
        Dim Vtemp As UInt32
        Dim tp As Integer
        Dim mtemp() As String
        tp = start
        ' Line breaks at the end of the text are dropped, so it does not end in an empty line.
        sTemp = strTemp.TrimEnd(vbCr, vbLf).Split(vbLf)
        If sTemp.Length > 32 Then
            Return 0
        End If
        ' The count is written before any line is checked, so a rejected text still leaves it in
        ' mBuf(start).
        mBuf(tp) = sTemp.Length
        Try
            For i As Integer = 0 To sTemp.Length - 1
                ' An empty line left inside the text makes Substring(-1) throw, so the whole table
                ' is rejected with 0.
                If sTemp(i).Substring(sTemp(i).Length - 1) = vbCr Then
                    ' Lines from CRLF text keep their CR after the split on LF, so the CR is cut
                    ' off here to let the last field parse.
                    sTemp(i) = sTemp(i).Substring(0, sTemp(i).Length - 1)
                End If
            Next
            tp = tp + 1
            For i As Integer = 0 To sTemp.Length - 1
                If sTemp(i).Length < 8 Then Return 0
                mtemp = sTemp(i).Split(",")
                If mtemp.Length <> 5 Then Return 0
                ' The ID is read as hex, so "18EA00FE" is stored as FE, 00, EA, 18.
                Vtemp = Convert.ToUInt32(mtemp(0), 16)
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1
                Vtemp = Vtemp \ 256
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1
                Vtemp = Vtemp \ 256
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1
                Vtemp = Vtemp \ 256
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1
                ' Val takes the leading number, and text with no number gives 0. A negative number
                ' does not fit the UInt32, so it throws and the method returns 0. A value of 300
                ' is stored as 44 (300 mod 256).
                Vtemp = Val(mtemp(1))
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1
                Vtemp = Val(mtemp(2))
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1
                ' Field 3 is hex: "0A" is stored as 10, and "1FF" as 255.
                Vtemp = Convert.ToUInt16(mtemp(3), 16)
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1
                Vtemp = Val(mtemp(4))
                mBuf(tp) = Vtemp Mod 256
                tp = tp + 1

            Next
        Catch ex As Exception
            Return 0
        End Try
        ' For example, three lines from start 13 leave tp at 13 + 1 + 24 = 38, so 25 is returned.
        Return tp - start
    End Function
    ''' <summary>
    ''' Returns a byte as two uppercase hex digits: 10 gives "0A" and 255 gives "FF".
    ''' </summary>
    Public Function myHex(ByVal v As Byte) As String
        Dim s As String
        s = Hex(v)
        If (s.Length = 1) Then s = "0" + s
        Return s
    End Function

    ''' <summary>
    ''' Works like btnOpen1, but downMap2 reads the file as a transmit table.
    ''' </summary>
    Private Sub btnOpen2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen2.Click
        Me.OpenFileDialog1.InitialDirectory = Application.StartupPath
        Me.OpenFileDialog1.Filter = "All files (*.*)|*.*"
        Me.OpenFileDialog1.FilterIndex = 2
        Me.OpenFileDialog1.RestoreDirectory = True
        Me.OpenFileDialog1.FileName = ""

        If Me.OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.labFileName.Text = Me.OpenFileDialog1.FileName
            Call downMap2()
        End If
    End Sub
    ''' <summary>
    ''' Loads a transmit table file by packing and unpacking it. GetMapValue2 packs the text into
    ''' tBuf, and MapValueToStr2 rebuilds it for txtRecMap. A file that fails to parse leaves
    ''' txtRecMap unchanged.
    ''' </summary>
    Public Sub downMap2()
        Dim Tips As String
        Dim i As Integer, tBuf(0 To 1000) As Byte

        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub
        End If
        If Not File.Exists(labFileName.Text) Then

            MsgBox("文件不存在")
            Exit Sub
        End If

        Tips = ReadFile(labFileName.Text)

        i = GetMapValue2(Tips, tBuf, 0)
        If i = 0 Then

            MsgBox("读取数据错误!")

            Exit Sub
        Else
            txtRecMap.Text = MapValueToStr2(tBuf(0), tBuf, 1)
        End If

    End Sub

    ''' <summary>
    ''' Packs transmit table text. Each line must be longer than 10 characters and have exactly
    ''' seven comma fields, and becomes 11 bytes: a 4-byte ID low byte first, fields 1 and 2, field
    ''' 3 as hex minus 256, fields 4 and 5, and field 6 as two bytes low first. Returns 1 + 11 ×
    ''' lines, or 0 on any rejected line or exception.
    ''' </summary>
    Public Function GetMapValue2(ByVal strTemp As String, ByRef mBuf() As Byte, ByVal start As Short) As Object
        Dim sTemp() As String
        Dim Vtemp As UInt32
        Dim tp As Integer
        Dim mtemp() As String
        tp = start
        ' Line breaks at the end of the text are dropped, so it does not end in an empty line.
        sTemp = strTemp.TrimEnd(vbCr, vbLf).Split(vbLf)
        If sTemp.Length > 32 Then
            Return 0
        End If
        mBuf(tp) = sTemp.Length
        Try
            For i As Integer = 0 To sTemp.Length - 1
                ' An empty line left inside the text makes Substring(-1) throw, so the whole table
                ' is rejected with 0.
                If sTemp(i).Substring(sTemp(i).Length - 1) = vbCr Then
                    sTemp(i) = sTemp(i).Substring(0, sTemp(i).Length - 1)
                End If
            Next
            tp = tp + 1
            For i As Integer = 0 To sTemp.Length - 1
                If sTemp(i).Length > 10 Then
                    mtemp = sTemp(i).Split(",")

                    If mtemp.Length <> 7 Then Return 0

                    Vtemp = Convert.ToUInt32(mtemp(0), 16)
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1
                    Vtemp = Vtemp \ 256
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1
                    Vtemp = Vtemp \ 256
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1
                    Vtemp = Vtemp \ 256
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1

                    Vtemp = Val(mtemp(1))
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1
                    Vtemp = Val(mtemp(2))
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1
                    Vtemp = Convert.ToUInt16(mtemp(3), 16)
                    ' Vtemp is unsigned, so field 3 must be at least 0x100; otherwise the
                    ' subtraction overflows and 0 is returned. For example, "10A" gives 266 − 256
                    ' = 10.
                    Vtemp = Vtemp - 256
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1

                    Vtemp = Val(mtemp(4))
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1
                    Vtemp = Val(mtemp(5))
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1
                    Vtemp = Val(mtemp(6))
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1

                    ' Field 6 is stored as 16 bits, so 1000 becomes E8, 03.
                    Vtemp = Vtemp \ 256
                    mBuf(tp) = Vtemp Mod 256
                    tp = tp + 1

                Else
                    Return 0
                End If
            Next
        Catch ex As Exception
            Return 0
        End Try
        Return tp - start
    End Function
    ''' <summary>
    ''' Reverses GetMapValue2 over 11-byte records, cut to the whole records left in rbuf. Field 3
    ''' is printed as "1" plus two hex digits, putting back the 256 taken off when packing. The last
    ''' field is rebuilt from two bytes, low byte first, so E8 03 gives " 1000".
    ''' </summary>
    Public Function MapValueToStr2(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim s As String = ""
        Dim tp, k, idStart As Integer
        tp = start
        Dim PortS As String = ""
        If mLen > (rbuf.Length - start) \ 11 Then
            mLen = Math.Max(0, (rbuf.Length - start) \ 11)
        End If
        For k = 0 To mLen - 1
            ' As in MapValueToStr, only leading 00 bytes of the ID are left out.
            idStart = s.Length
            PortS = myHex(rbuf(tp + 3))
            If (PortS <> "00" Or s.Length > idStart) Then
                s = s + PortS
            End If
            PortS = myHex(rbuf(tp + 2))
            If (PortS <> "00" Or s.Length > idStart) Then
                s = s + PortS
            End If
            PortS = myHex(rbuf(tp + 1))
            If (PortS <> "00" Or s.Length > idStart) Then
                s = s + PortS
            End If
            s = s & myHex(rbuf(tp)) & ","
            tp = tp + 4
            s = s & (Str(rbuf(tp))) & ","
            tp = tp + 1
            s = s & (Str(rbuf(tp))) & ","
            tp = tp + 1
            ' The third field is hex with 256 added, as GetMapValue2 reads it.
            s = s & "1" & myHex(rbuf(tp)) & ","
            tp = tp + 1
            s = s & (Str(rbuf(tp))) & ","
            tp = tp + 1
            s = s & (Str(rbuf(tp))) & ","
            tp = tp + 1
            s = s & (Str(rbuf(tp + 1) * 256 + rbuf(tp)))
            If (k < mLen - 1) Then
                s = s + vbCrLf
            End If
            tp = tp + 2
        Next
        Return s
    End Function
    ''' <summary>
    ''' Resets ListViewComm to four rows, each keyed by its own text so that lookups such as
    ''' Items("IP Address") find it, and each with one blank sub-item to hold a value. Clearing
    ''' first keeps repeated calls from doubling the rows.
    ''' </summary>
    Public Sub newListViewComm()
        Me.ListViewComm.Items.Clear()
        Me.ListViewComm.Items.Add("IP Address", "IP Address", 0)
        Me.ListViewComm.Items("IP Address").SubItems.Add(" ")
        Me.ListViewComm.Items.Add("Subnet Mask", "Subnet Mask", 0)
        Me.ListViewComm.Items("Subnet Mask").SubItems.Add(" ")
        Me.ListViewComm.Items.Add("GateWay", "GateWay", 0)
        Me.ListViewComm.Items("GateWay").SubItems.Add(" ")
        Me.ListViewComm.Items.Add("CAN Baudrate", "CAN Baudrate", 0)
        Me.ListViewComm.Items("CAN Baudrate").SubItems.Add(" ")
    End Sub
    ''' <summary>
    ''' Sends a fixed 13-byte request and returns byte 6 of the reply. If RecOK is not set within 4
    ''' s, it closes the socket, clears isConnect, shows a message and returns 0.
    ''' Application.DoEvents keeps the form processing messages while it waits, so other handlers
    ''' can run before it returns.
    ''' </summary>
    Public Function getMode() As Byte
        Dim mmode As Byte
        Dim wtmp(100) As Byte
        wtmp(0) = &H10
        wtmp(1) = &H0
        wtmp(2) = 0
        wtmp(3) = 8
        wtmp(4) = 0
        wtmp(5) = 20
        wtmp(6) = 0
        wtmp(7) = 0
        wtmp(8) = 0
        wtmp(9) = 0
        wtmp(10) = 0
        wtmp(11) = 0
        wtmp(12) = 0
        RecOK = False

        SendData(wtmp, 0, 13)
        Dim startTime As Date
        Dim endTime As Timespan
        startTime = Now()
        Do
            Threading.Thread.Sleep(9)
            Application.DoEvents()

            endTime = Now() - startTime
            If RecOK Then
                ' Only byte 6 of the reply is read as the mode.
                mmode = readBuffer(6)
                Exit Do
            End If
            If endTime.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("get device fault!")
                mmode = 0 'MODE_ERROR
                Exit Do
            End If
        Loop
        Return mmode
    End Function

    ''' <summary>
    ''' Connects, then asks for the mode. Mode 1 enables btnDownApp only. Mode 2 shows PanelModbus
    ''' filling the form, enables the file buttons, sets isConnect, and adds a tree node keyed "1"
    ''' for the address with three child nodes. Any other mode, including 0 from a timeout, changes
    ''' nothing here.
    ''' </summary>
    Public Sub ConnectDevice(ByVal mIp As String)
        Dim mMode As Byte

        If Connect(mIp) Then
            mMode = getMode()
            If mMode = 1 Then
                btnDownApp.Enabled = True
            End If

            If mMode = 2 Then

                Me.PanelFirst.Visible = False
                Me.PanelModbus.Dock = DockStyle.Fill
                btnOpen.Enabled = True
                btnSaveAs.Enabled = True
                isConnect = True
                Me.TreeViewDevices.Nodes.Add("1", mIp, 1, 1)
                Me.TreeViewDevices.Nodes("1").Nodes.Add("Communication Setting")
                Me.TreeViewDevices.Nodes("1").Nodes.Add("Recieve CAN")
                Me.TreeViewDevices.Nodes("1").Nodes.Add("Transmit CAN")
                Me.TreeViewDevices.Nodes("1").ExpandAll()
            End If
        Else
            isConnect = False
            MsgBox("Device Connect Fault")
        End If

    End Sub

End Class
