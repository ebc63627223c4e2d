' Configures a device through SendData using framed requests: ten ASCII tag letters (CONFIG_GET or
' CONFIG_SET), two zero bytes and a function byte at FILTERNUM. After sending a request, the code
' polls the shared RecOK flag every 9 ms for up to 4 seconds. It then reads the reply from the
' shared readBuffer, checks it for the tag CONFIG_ACK and decodes it by its function byte.
' Function 1 carries IP, mask, gateway and baud as entries made of a length of 5, a type and four
' data bytes. Functions 2 and 3 carry entry tables, which are shown as text in txtRecMap and can
' be loaded from files. MapValueToStr and GetMapValue convert such a table between the byte form
' and the text form, in both directions.
Imports System.Threading
Imports System.Timers
Imports System.IO.Ports
Imports System.Net.Sockets


Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Asks the device for its network settings with CONFIG_GET and function byte 1, then fills the
    ''' IP, mask, gateway and baud boxes from the reply.
    ''' </summary>
    Private Sub GetIP()
        Dim i As Int16
        Dim nowtime As Date
        Dim recStr1, recStr2, recStr3 As String
        Dim btemp As Byte
        Dim a(100) As Byte
        Dim diffTime As TimeSpan
        Dim sData9 As String
        Dim re_port As Int32
        Dim NowBaud As Long
        Dim a_len, maxInterlainoLen As Int32

        a(0) = Asc("C")
        a(1) = Asc("O")
        a(2) = Asc("N")
        a(3) = Asc("F")
        a(4) = Asc("I")
        a(5) = Asc("G")
        a(6) = Asc("_")
        a(7) = Asc("G")
        a(8) = Asc("E")
        a(9) = Asc("T")
        a(10) = 0
        a(11) = 0
        a(FILTERNUM) = 1
        ' Bytes 0 to 12 of a are sent: the ten tag letters, the two zero bytes and one more byte.
        SendData(a, 0, 13)

        nowtime = Now
        ' Polls every 9 ms until RecOK is set or more than 4000 ms have passed; on time-out the
        ' socket of mTcp is closed.
        Do
            Thread.Sleep(9)
            diffTime = Now - nowtime
            If RecOK = True Then Exit Do
            If diffTime.TotalMilliseconds > 4000 Then

                mTcp.Client.Close()

                Exit Do
            End If
        Loop

        ' The first ten reply bytes are read as characters, and any tag other than CONFIG_ACK
        ' leaves the boxes unchanged.
        sData9 = ""
        For i = 0 To 9
            sData9 = sData9 & Chr(readBuffer(i))
        Next i
        re_port = 0
        recStr1 = ""
        recStr2 = ""
        recStr3 = ""
        NowBaud = 0
        If sData9 = "CONFIG_ACK" Then
            ' A reply function byte of 1 becomes 0 here and selects the settings entries.
            btemp = readBuffer(FILTERNUM) - 1   '获取功能码
            Select Case btemp
                Case 0
                    re_port = 13
                    ' Entries start at index 14 as a length byte of 5, a type byte and four data
                    ' bytes; a byte that is not 5 is skipped one at a time. Types 3 to 6 map to
                    ' cases 0 to 3, and the loop ends only after the type-6 baud entry. Example:
                    ' bytes 5,3,192,168,1,10 at 14 to 19 give recStr1 " 192. 168. 1. 10", because
                    ' Str puts a space before each positive number.
                    Do
                        re_port += 1
                        a_len = readBuffer(re_port)
                        If a_len = 5 Then
                            re_port += 1
                            btemp = readBuffer(re_port) - 3
                            Select Case btemp
                                Case 0
                                    re_port += 1
                                    recStr1 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    ' re_port is left on the last data byte, so the increment at
                                    ' the top of the loop lands on the next length byte.
                                    re_port += 3
                                Case 1
                                    re_port += 1
                                    recStr2 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3

                                Case 2
                                    re_port += 1
                                    recStr3 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3
                                Case 3   '波特率
                                    re_port += 1
                                    ' The baud is stored low byte first. For bytes 128,37,0,0 the
                                    ' steps give 0, 0, 37 and then 37*256+128 = 9600.
                                    NowBaud = readBuffer(re_port + 3)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port + 2)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port + 1)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port)
                                    re_port += 3
                                    Exit Do
                            End Select
                        End If
                    Loop
                Case 1
                    maxInterlainoLen = readBuffer(14)
                Case 2
                    maxInterlainoLen = readBuffer(14)

            End Select
            ' All four boxes are written whenever the tag matches, so a reply with another
            ' function byte sets them to empty text and 0.
            txtIP.Text = recStr1
            txtMask.Text = recStr2
            txtGateWay.Text = recStr3
            ' Shown in decimal, as btnSetBase's Val reads it back.
            txtCanBaud.Text = NowBaud.ToString
        End If

    End Sub

    ''' <summary>
    ''' The receive thread is stopped before the serial port is closed; when the port is not open,
    ''' neither step runs.
    ''' </summary>
    Private Sub frmModbusRtu_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If moRS232.IsOpen Then
            RecDataThread.Abort()
            moRS232.Close()
        End If
    End Sub

    ''' <summary>
    ''' mTcp is created here before ConnectDevice runs; the reply time-outs in this file close
    ''' mTcp.Client.
    ''' </summary>
    Private Sub frmModbusRtu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PanelFirst.Dock = DockStyle.Fill
        mTcp = New TcpClient()
        Panel12.Dock = DockStyle.Fill
        Panel7.Dock = DockStyle.Fill
        ConnectDevice(gComNum)
        ' The CAN and CMB232 panels share one position, 200 across and 120 down.
        PanelCANCom.Top = 120
        PanelCANCom.Left = 200
        PanelCMB232.Top = 120
        PanelCMB232.Left = 200
    End Sub



    ''' <summary>
    ''' Builds a CONFIG_SET request with function byte 1 whose body has the same layout GetIP
    ''' parses: from index 14, four entries of length 5, type and four bytes, with type 3 for IP, 4
    ''' for mask, 5 for gateway and 6 for baud.
    ''' </summary>
    Private Sub btnSetBase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetBase.Click
        Dim i As Int32
        Dim a(200) As Byte
        Dim add As UInt64
        Dim recStr() As String
        Dim b_cmb As Int16

        a(0) = Asc("C")
        a(1) = Asc("O")
        a(2) = Asc("N")
        a(3) = Asc("F")
        a(4) = Asc("I")
        a(5) = Asc("G")
        a(6) = Asc("_")
        a(7) = Asc("S")
        a(8) = Asc("E")
        a(9) = Asc("T")
        a(10) = 0
        a(11) = 0
        a(FILTERNUM) = 1

        a(13) = 0

        b_cmb = 0
        ' b_cmb marks the byte before each entry and grows by 6 per entry: 13, 19, 25, 31, ending
        ' at 37, so 38 bytes are sent.
        b_cmb = 13
        a(b_cmb + 1) = 5
        a(b_cmb + 2) = 3
        ' Each address needs at least four dot-separated parts, or recStr(i) throws. Val ignores
        ' the spaces that GetIP's Str output puts in.
        recStr = txtIP.Text.Split(".")
        For i = 0 To 3
            a(b_cmb + 3 + i) = Val(recStr(i))
        Next i
        b_cmb += 6
        a(b_cmb + 1) = 5
        a(b_cmb + 2) = 4
        recStr = txtMask.Text.Split(".")
        For i = 0 To 3
            a(b_cmb + 3 + i) = Val(recStr(i))
        Next i
        b_cmb += 6
        a(b_cmb + 1) = 5
        a(b_cmb + 2) = 5
        recStr = txtGateWay.Text.Split(".")
        For i = 0 To 3
            a(b_cmb + 3 + i) = Val(recStr(i))
        Next i
        b_cmb += 6
        a(b_cmb + 1) = 5
        a(b_cmb + 2) = 6
        ' \ binds tighter than Mod, so each byte is (add \ 256^i) Mod 256. For 9600 the loop
        ' writes 128, 37, 0, 0, which GetIP reassembles into 9600.
        add = Val(txtCanBaud.Text)
        For i = 0 To 3
            a(b_cmb + 3 + i) = add \ (256 ^ i) Mod (256)
        Next i
        b_cmb += 6

        SendData(a, 0, b_cmb + 1)
    End Sub

    ''' <summary>
    ''' Sends the table text in txtRecMap as CONFIG_SET with function byte 2. GetMapValue writes the
    ''' entry count at a(13) and eight bytes per entry after it, and returns 1 plus 8 per entry. For
    ''' example, 3 entries return 25 and give a 38-byte send, and the 32-entry limit gives at most
    ''' 270 bytes, which fits in a(340).
    ''' </summary>
    Private Sub btnSetRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetRec.Click
        Dim sendLen As Int32
        Dim a(340) As Byte

        a(0) = Asc("C")
        a(1) = Asc("O")
        a(2) = Asc("N")
        a(3) = Asc("F")
        a(4) = Asc("I")
        a(5) = Asc("G")
        a(6) = Asc("_")
        a(7) = Asc("S")
        a(8) = Asc("E")
        a(9) = Asc("T")
        a(10) = 0
        a(11) = 0
        a(FILTERNUM) = 2
        sendLen = 0
        sendLen = GetMapValue(txtRecMap.Text, a, 13)
        ' A return of 0 means the text was rejected, and nothing is sent.
        If sendLen = 0 Then
            MsgBox("读取数据错误!")
        Else
            SendData(a, 0, 13 + sendLen)
        End If

    End Sub

    ''' <summary>
    ''' Works like btnSetRec, but uses function byte 3 and encodes txtRecMap through GetMapValue2.
    ''' </summary>
    Private Sub btnSetSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetSend.Click
        Dim sendLen As Int32
        Dim a(340) As Byte

        a(0) = Asc("C")
        a(1) = Asc("O")
        a(2) = Asc("N")
        a(3) = Asc("F")
        a(4) = Asc("I")
        a(5) = Asc("G")
        a(6) = Asc("_")
        a(7) = Asc("S")
        a(8) = Asc("E")
        a(9) = Asc("T")
        a(10) = 0
        a(11) = 0
        a(FILTERNUM) = 3

        sendLen = 0
        sendLen = GetMapValue2(txtRecMap.Text, a, 13)
        If sendLen = 0 Then
            MsgBox("读取数据错误!")
        Else
            SendData(a, 0, 13 + sendLen)
        End If
    End Sub

    ''' <summary>
    ''' Reads table 2 by sending CONFIG_GET with function byte 2. A CONFIG_ACK reply whose function
    ''' byte is 2 has its entry count at index 14 and its eight-byte entries from index 15, and
    ''' these are shown in txtRecMap.
    ''' </summary>
    Private Sub btnReadRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadRec.Click
        Dim i As Int16
        Dim a(100) As Byte
        Dim nowtime As Date
        Dim recStr1, recStr2, recStr3 As String
        Dim btemp As Byte
        Dim diffTime As TimeSpan
        Dim sData9 As String
        Dim re_port As Int32
        Dim NowBaud As Long
        Dim a_len, maxInterlainoLen As Int32
        a(0) = Asc("C")
        a(1) = Asc("O")
        a(2) = Asc("N")
        a(3) = Asc("F")
        a(4) = Asc("I")
        a(5) = Asc("G")
        a(6) = Asc("_")
        a(7) = Asc("G")
        a(8) = Asc("E")
        a(9) = Asc("T")
        a(10) = 0
        a(11) = 0
        a(FILTERNUM) = 2
        ' RecOK is cleared first so that an earlier reply is not taken as the answer, and nothing
        ' is parsed after a time-out.
        RecOK = False
        SendData(a, 0, 13)

        nowtime = Now
        ' The wait sleeps on the UI thread, so the form does not respond for up to about 4
        ' seconds; on time-out the socket is closed and the handler returns without parsing.
        Do
            Thread.Sleep(9)
            diffTime = Now - nowtime
            If RecOK = True Then Exit Do
            If diffTime.TotalMilliseconds > 4000 Then

                mTcp.Client.Close()

                Exit Sub
            End If
        Loop

        sData9 = ""
        For i = 0 To 9
            sData9 = sData9 & Chr(readBuffer(i))
        Next i
        re_port = 0
        recStr1 = ""
        recStr2 = ""
        recStr3 = ""
        NowBaud = 0
        If sData9 = "CONFIG_ACK" Then
            btemp = readBuffer(FILTERNUM) - 1   '获取功能码
            Select Case btemp
                Case 0
                    re_port = 13
                    Do
                        re_port += 1
                        a_len = readBuffer(re_port)
                        If a_len = 5 Then
                            re_port += 1
                            btemp = readBuffer(re_port) - 3
                            Select Case btemp
                                Case 0
                                    re_port += 1
                                    recStr1 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3
                                Case 1
                                    re_port += 1
                                    recStr2 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3

                                Case 2
                                    re_port += 1
                                    recStr3 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3
                                Case 3   '波特率
                                    re_port += 1
                                    NowBaud = readBuffer(re_port + 3)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port + 2)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port + 1)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port)
                                    re_port += 3
                                    Exit Do
                            End Select
                        End If
                    Loop
                Case 1
                    maxInterlainoLen = readBuffer(14)
                    txtRecMap.Text = MapValueToStr(maxInterlainoLen, readBuffer, 15)
                Case 2
                    maxInterlainoLen = readBuffer(14)

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Turns mLen eight-byte entries starting at rbuf(start) into text lines joined by CRLF, with
    ''' no line break after the last line; an mLen of 0 gives an empty string. Bytes 0 to 3 of an
    ''' entry are an ID stored low byte first and printed high byte first. Example: bytes 05 00 00
    ''' 00 01 02 1A 03 give "05, 1, 2,1A, 3", which GetMapValue reads back to the same eight bytes.
    ''' </summary>
    Public Function MapValueToStr(ByVal mLen As Int32, ByVal rbuf() As Byte, ByVal start As Int16) As String
        Dim re_ptr, idStart As Int32
        Dim tempStr As String
        Dim tempCh As String
        tempStr = ""
        tempCh = ""
        re_ptr = start

        For i As Int32 = 0 To mLen - 1
            ' Leading upper ID bytes equal to 00 are left out; the lowest byte is always printed,
            ' so ID 5 reads "05" and 0x10005 reads "010005".
            idStart = tempStr.Length
            tempCh = myHex(rbuf(re_ptr + 3))
            If tempCh <> "00" Or tempStr.Length > idStart Then tempStr = tempStr & tempCh
            tempCh = myHex(rbuf(re_ptr + 2))
            If tempCh <> "00" Or tempStr.Length > idStart Then tempStr = tempStr & tempCh
            tempCh = myHex(rbuf(re_ptr + 1))
            If tempCh <> "00" Or tempStr.Length > idStart Then tempStr = tempStr & tempCh
            ' The lowest ID byte ends the ID field and is followed by a comma.
            tempStr = tempStr & myHex(rbuf(re_ptr)) & ","
            re_ptr = re_ptr + 4
            ' The remaining bytes are printed in decimal with Str, each with a leading space, but
            ' the third in hex, as GetMapValue reads it.
            tempStr = tempStr & Str(rbuf(re_ptr)) & ","
            re_ptr += 1
            tempStr = tempStr & Str(rbuf(re_ptr)) & ","
            re_ptr += 1
            tempStr = tempStr & myHex(rbuf(re_ptr)) & ","
            re_ptr += 1
            tempStr = tempStr & Str(rbuf(re_ptr))
            ' CRLF goes only between entries, and GetMapValue strips the CR again after splitting
            ' on LF.
            If i < mLen - 1 Then tempStr = tempStr & vbCrLf
            re_ptr += 1
        Next i
        Return tempStr
    End Function

    ''' <summary>
    ''' Reads table 3 by sending CONFIG_GET with function byte 3. A CONFIG_ACK reply whose function
    ''' byte is 3 has its count at index 14 and its entries from index 15, and these are shown
    ''' through MapValueToStr2.
    ''' </summary>
    Private Sub btnReadSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadSend.Click
        Dim i As Int16
        Dim a(100) As Byte
        Dim nowtime As Date
        Dim recStr1, recStr2, recStr3 As String
        Dim btemp As Byte
        Dim diffTime As TimeSpan
        Dim sData9 As String
        Dim re_port As Int32
        Dim NowBaud As Long
        Dim a_len, maxInterlainoLen As Int32

        a(0) = Asc("C")
        a(1) = Asc("O")
        a(2) = Asc("N")
        a(3) = Asc("F")
        a(4) = Asc("I")
        a(5) = Asc("G")
        a(6) = Asc("_")
        a(7) = Asc("G")
        a(8) = Asc("E")
        a(9) = Asc("T")
        a(10) = 0
        a(11) = 0
        a(FILTERNUM) = 3
        ' RecOK is cleared before sending, as in btnReadRec.
        RecOK = False
        SendData(a, 0, 13)

        nowtime = Now
        Do
            Thread.Sleep(9)
            diffTime = Now - nowtime
            If RecOK = True Then Exit Do
            If diffTime.TotalMilliseconds > 4000 Then

                mTcp.Client.Close()

                Exit Sub
            End If
        Loop

        sData9 = ""
        For i = 0 To 9
            sData9 = sData9 & Chr(readBuffer(i))
        Next i
        re_port = 0
        recStr1 = ""
        recStr2 = ""
        recStr3 = ""
        NowBaud = 0
        If sData9 = "CONFIG_ACK" Then
            btemp = readBuffer(FILTERNUM) - 1   '获取功能码
            Select Case btemp
                Case 0
                    re_port = 13
                    Do
                        re_port += 1
                        a_len = readBuffer(re_port)
                        If a_len = 5 Then
                            re_port += 1
                            btemp = readBuffer(re_port) - 3

                            Select Case btemp
                                Case 0
                                    re_port += 1
                                    recStr1 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3
                                Case 1
                                    re_port += 1
                                    recStr2 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3

                                Case 2
                                    re_port += 1
                                    recStr3 = Str(readBuffer(re_port)) & "." & Str(readBuffer(re_port + 1)) & "." & Str(readBuffer(re_port + 2)) & "." & Str(readBuffer(re_port + 3))
                                    re_port += 3
                                Case 3   '波特率
                                    re_port += 1
                                    NowBaud = readBuffer(re_port + 3)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port + 2)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port + 1)
                                    NowBaud = NowBaud * 256 + readBuffer(re_port)
                                    re_port += 3
                                    Exit Do
                            End Select
                        End If
                    Loop
                Case 1
                    maxInterlainoLen = readBuffer(14)
                Case 2
                    maxInterlainoLen = readBuffer(14)
                    txtRecMap.Text = MapValueToStr2(maxInterlainoLen, readBuffer, 15)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a table file and loads it into txtRecMap through downMap; the table goes
    ''' to the device only when btnSetRec is pressed.
    ''' </summary>
    Private Sub btnOpen1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen1.Click
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            labFileName.Text = OpenFileDialog1.FileName
            downMap()
        End If
    End Sub
    ''' <summary>
    ''' Checks the file name and whether the file exists, then parses the file with GetMapValue into
    ''' a local buffer (count at 0, entries from 1) and prints it back with MapValueToStr. This
    ''' round trip rewrites the text in the reply's form; for example, "5,1,2,1a,3" shows as "05, 1,
    ''' 2,1A, 3".
    ''' </summary>
    Public Sub downMap()
        Dim add As Int32
        Dim mStr As String
        Dim mbuf(1000) As Byte

        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub
        End If
        If Not (IO.File.Exists(labFileName.Text)) Then
            MsgBox("文件不存在")
            Exit Sub
        Else
            mStr = ReadFile(labFileName.Text)
            ' The 1001-byte buffer is well above the 257 bytes that 32 entries need.
            add = GetMapValue(mStr, mbuf, 0)
            If add = 0 Then
                MsgBox("读取数据错误!")
                Exit Sub
            End If
            txtRecMap.Text = MapValueToStr(mbuf(0), mbuf, 1)
        End If
    End Sub
    ''' <summary>
    ''' Reads the whole file at labFileName.Text into one string. StreamReader detects the encoding
    ''' from a byte-order mark and otherwise uses UTF-8.
    ''' </summary>
    Public Function ReadFile(ByVal mfile As String) As String
        Dim strline, tempStr As String
        Dim sr As IO.StreamReader
        strline = ""
        sr = New IO.StreamReader(labFileName.Text)
        tempStr = sr.ReadToEnd()
        sr.Close()
        Return tempStr
    End Function
    ''' <summary>
    ''' Parses table text into mBuf from index start: one count byte, then for each line four ID
    ''' bytes (low byte first) and one byte for each of the other fields. Returns the number of
    ''' bytes written, which is 1 plus 8 per line, or 0 if any line is bad.
    ''' </summary>
    Public Function GetMapValue(ByVal strTemp As String, ByRef mBuf() As Byte, start As Int16)
        Dim i, fangde_add As Int32
        Dim ip_Add, mac_Add As UInt32
        Dim charA() As String
        Dim strB() As String

        fangde_add = start
        ' Each line is one entry "ID,d1,d2,h3,d4": the ID and the fourth field in hex, the others
        ' in decimal. Lines are split on LF, and at most 32 are accepted. Line breaks at the end of
        ' the text are dropped first, so a file that ends in one reads like one that does not.
        charA = strTemp.TrimEnd(vbCr, vbLf).Split(vbLf)
        ' More than 32 lines rejects the whole text before anything is written.
        If charA.Length > 32 Then
            Return 0
        End If
        ' The count is stored before the lines are checked, so after a return of 0, mBuf may
        ' already be partly written.
        mBuf(fangde_add) = charA.Length
        Try
            For i = 0 To charA.Length - 1
                ' An empty line left inside the text makes Substring(-1) throw, so the catch returns
                ' 0 and the whole map is rejected.
                If charA(i).Substring(charA(i).Length - 1) = vbCr Then charA(i) = charA(i).Substring(0, charA(i).Length - 1)
            Next
            fangde_add += 1
            For i = 0 To charA.Length - 1
                ' A line shorter than 8 characters, or one without exactly five comma-separated
                ' fields, rejects the map.
                If charA(i).Length >= 8 Then
                    strB = charA(i).Split(",")

                    If strB.Length = 5 Then
                        ' Convert.ToUInt32 with base 16 throws on text that is not hex or on a
                        ' value above FFFFFFFF, and the Catch turns this into 0. The ID is written
                        ' low byte first, so 1A2B gives 2B, 1A, 00, 00.
                        ip_Add = Convert.ToUInt32(strB(0), 16)
                        mBuf(fangde_add) = ip_Add Mod 256
                        fangde_add += 1
                        ip_Add = ip_Add \ 256
                        mBuf(fangde_add) = ip_Add Mod 256
                        fangde_add += 1
                        ip_Add = ip_Add \ 256
                        mBuf(fangde_add) = ip_Add Mod 256
                        fangde_add += 1
                        ip_Add = ip_Add \ 256
                        mBuf(fangde_add) = ip_Add Mod 256
                        fangde_add += 1
                        ' Val reads a leading number, skips spaces and gives 0 for text without
                        ' digits. Only the low byte is kept, so 300 is stored as 44.
                        ip_Add = Val(strB(1))
                        mBuf(fangde_add) = ip_Add Mod 256
                        fangde_add += 1
                        ip_Add = Val(strB(2))
                        mBuf(fangde_add) = ip_Add Mod 256
                        fangde_add += 1
                        ' The fourth field is read as hex up to FFFF, and only its low byte
                        ' remains, so 1FF is stored as FF.
                        mac_Add = Convert.ToUInt16(strB(3), 16)
                        mBuf(fangde_add) = mac_Add Mod 256
                        fangde_add += 1
                        mac_Add = Val(strB(4))
                        mBuf(fangde_add) = mac_Add Mod 256
                        fangde_add += 1
                    Else
                        Return 0
                    End If

                Else
                    Return 0
                End If
            Next i
        Catch ex As Exception
            Return 0
        End Try
        ' fangde_add now points just past the last entry, so the difference is the byte count. For
        ' example, 2 lines give 17.
        Return (fangde_add - start)
    End Function

    ''' <summary>
    ''' Hex gives uppercase digits without padding, so 10 becomes "0A". Every byte becomes two
    ''' characters, which the hex parse in GetMapValue accepts.
    ''' </summary>
    Public Function myHex(ByVal v As Byte) As String
        Dim tempStr As String
        tempStr = Hex(v)
        If tempStr.Length = 1 Then tempStr = "0" & tempStr
        Return tempStr
    End Function


    ''' <summary>
    ''' Lets the user pick a table file and loads it through downMap2.
    ''' </summary>
    Private Sub btnOpen2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen2.Click
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            labFileName.Text = OpenFileDialog1.FileName
            downMap2()
        End If
    End Sub
    ''' <summary>
    ''' Does the same checks and round trip as downMap, but parses with GetMapValue2 and prints with
    ''' MapValueToStr2.
    ''' </summary>
    Public Sub downMap2()
        Dim add As Int32
        Dim mStr As String
        Dim mbuf(1000) As Byte

        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub
        End If
        If Not (IO.File.Exists(labFileName.Text)) Then
            MsgBox("文件不存在")
            Exit Sub
        Else
            mStr = ReadFile(labFileName.Text)
            add = GetMapValue2(mStr, mbuf, 0)
            If add = 0 Then
                MsgBox("读取数据错误!")
                Exit Sub
            End If
            txtRecMap.Text = MapValueToStr2(mbuf(0), mbuf, 1)
        End If
    End Sub

End Class
