' Holds the settings chosen at startup and the helpers the device forms share. main shows
' dlgConnect and stores the chosen device type, IP address and serial port number in the three
' public fields. It then runs the form that matches the device type until that form closes.
' ReadINI reads a whole file and looks up one key in one section without regard to case. CRC16 and
' CHKPage check received frames, while CHKdat, chkNum and HexToDec check and convert text typed
' into the forms.
Imports System.IO
Imports System.Windows.Forms

Module Gloable
    Public gDeviceType As String
    Public gDeviceIP As String
    Public gComNum As Integer
    ''' <summary>
    ''' 将指定的文件内容全部读成字符串，并返回
    ''' </summary>
    ''' <param name="mFileName">文件名(包含路径)</param>
    Private Function ReadFile(ByVal mFileName As String) As String
        Dim sReader As New StreamReader(mFileName, System.Text.Encoding.Default)
        Dim rstr As String = sReader.ReadToEnd()
        sReader.Close()
        Return rstr
    End Function
    ''' <summary>
    ''' 读取指定的INI文件内容，并返回字符串
    ''' </summary>
    ''' <param name="fileName">文件名(包含路径)</param>
    Private Function ReadIniFile(ByVal fileName As String) As String
        ' A missing file yields an empty string, which ReadINI treats the same as an empty file:
        ' the key is reported as not found rather than as an error.
        If File.Exists(fileName) Then
            Return ReadFile(fileName)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' 通过INI文件，读取相应内容
    ''' </summary>
    ''' <param name="fileName">文件名(包含路径)</param>
    ''' <param name="mItem">项名</param>
    ''' <param name="mContent">名称</param>
    Public Function ReadINI(ByVal fileName As String, mItem As String, ByVal mContent As String) As String
        Dim rstr As String = ""
        rstr = ReadIniFile(fileName)
        If rstr <> "" Then
            Return ReadFromString(rstr, mItem, mContent)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' 从字符串中读取相应的内容
    ''' </summary>
    ''' <param name="rStr">源字符串</param>
    ''' <param name="mItem">项名</param>
    ''' <param name="mContent">名称</param>
    Private Function ReadFromString(ByVal rStr As String, mItem As String, ByVal mContent As String) As String
        Dim i As Integer
        Dim origStr As String = rStr
        Dim strArry() As String
        Dim begPos As Integer
        Dim mychar() As Char = {" "c, vbLf, vbCr, vbTab}
        ' Only the copies used for matching are upper-cased; origStr keeps its original case, so
        ' key "port" matches a line "Port=COM3" and returns "COM3" unchanged.
        rStr = rStr.ToUpper
        mItem = mItem.ToUpper
        mContent = mContent.ToUpper
        ' The first occurrence of the bracketed section name wins. The index found in the
        ' upper-cased text is reused on origStr, which relies on upper-casing not changing the
        ' string's length.
        begPos = rStr.IndexOf("[" & mItem & "]")
        If begPos >= 0 Then
            origStr = origStr.Substring(begPos)
            ' Element 0 is the section header line itself, so the scan starts at 1. Splitting on
            ' LF and trimming CR, spaces and tabs handles both CRLF and LF files.
            strArry = origStr.Split(CType(vbLf, Char))
            For i = 1 To UBound(strArry)
                strArry(i) = strArry(i).Trim(mychar)
                ' Reaching the next section header ends the search, so keys are only looked for
                ' inside the requested section.
                If strArry(i).StartsWith("[") Then
                    Return ""
                End If
                rStr = strArry(i).ToUpper
                ' The key must be followed by "=", so key PORT does not match a line PORTNUM=5.
                If rStr.StartsWith(mContent & "=") Then
                    ' Skips the key plus the "=". Spaces around "=" are not removed.
                    Return (strArry(i).Substring(mContent.Length + 1))
                End If
            Next
        Else
            Return ""
        End If
        Return ""
    End Function

    <STAThread()>
    Public Sub main()
        Dim ofrmModbusTcp As frmModbus
        Dim ofrmModbusRTU As frmModbusRtu
        Dim ofrmCanet As FrmCANet
        ' If the dialog is cancelled, main returns at once and the program ends without opening a
        ' form.
        If dlgConnect.ShowDialog() = DialogResult.OK Then
            If dlgConnect.cmbDeviceType.Text <> "" Then
                gDeviceType = dlgConnect.cmbDeviceType.Text
            Else
                ' After the warning the code carries on, so gDeviceType keeps its earlier value
                ' (Nothing at start) and the Select Case below then starts no form.
                MsgBox("Please select device!")
            End If
            gDeviceIP = dlgConnect.ipAddress
            ' The first port in the list gives 1; with nothing selected, SelectedIndex is -1 and
            ' the result is 0.
            gComNum = dlgConnect.cmbCom.SelectedIndex + 1
            ' Application.Run blocks until the chosen form closes; a type string not listed here
            ' starts no form.
            Select Case gDeviceType
                Case "Modbus/Tcp-Can"
                    ofrmModbusTcp = New frmModbus
                    Application.Run(ofrmModbusTcp)
                Case "CANREC"
                    ofrmModbusRTU = New frmModbusRtu
                    Application.Run(ofrmModbusRTU)
                Case "CANet"
                    ofrmCanet = New FrmCANet
                    Application.Run(ofrmCanet)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' 计算CRC
    ''' </summary>
    Public Function CRC16(ByRef indata() As Byte, ByVal datalen As Byte) As UInt16
        ' Computes the Modbus-style CRC-16. The register starts at 0xFFFF and is held as
        ' crch:crcl. Each input byte is XORed into the low byte, then the register is shifted
        ' right eight times. Whenever the bit shifted out is 1, the register is XORed with 0xA001.
        Dim crch, crcl, temn, temk, i, j As Byte
        crch = &HFF
        crcl = &HFF
        ' datalen is a Byte, so at most 255 bytes are covered, counted from index 0.
        For j = 0 To datalen - 1
            crcl = (crcl Xor indata(j))
            For i = 0 To 7
                temn = crch
                temk = crcl
                ' The two halves are shifted separately; the low bit of the old high byte is
                ' carried into bit 7 of the low byte on the next test.
                crch = crch \ 2
                crcl = crcl \ 2
                If (temn And 1) = 1 Then
                    crcl = (crcl Xor &H80)
                End If
                ' temk holds crcl from before the shift, so this tests the bit that fell off the
                ' 16-bit register.
                If (temk And 1) = 1 Then
                    crch = (crch Xor &HA0)
                    crcl = (crcl Xor &H1)
                End If
            Next
        Next
        ' The high byte comes first: crch 0x12 and crcl 0x34 return 0x1234.
        Return crch * 256 + crcl
    End Function

    ''' <summary>
    ''' Returns 1 for a valid frame and 0 otherwise. A valid frame starts with 0x01 and ends with
    ''' 0x1B. Its last two bytes before 0x1B hold the CRC of all earlier bytes, high byte first. For
    ''' mLen = 10: the CRC covers bytes 0 to 6 and sits in bytes 7 and 8, with the terminator in
    ''' byte 9.
    ''' </summary>
    Public Function CHKPage(ByVal mbuf As Byte(), ByVal mLen As Integer) As Integer
        Dim crcCode As Integer
        ' The CRC is computed before the start and end bytes are tested, so mLen - 3 must fit
        ' CRC16's Byte parameter even for frames that are then rejected.
        crcCode = CRC16(mbuf, mLen - 3)
        If mbuf(0) = &H1 And mbuf(mLen - 1) = &H1B Then
            If mbuf(mLen - 3) * 256 + mbuf(mLen - 2) = crcCode Then
                Return (1)
            Else
                Return (0)
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' True only for one or two hexadecimal digits after trimming. Letters must be upper case, so
    ''' "1F" passes while "1f", "" and "100" fail.
    ''' </summary>
    Public Function CHKdat(ByVal v As String) As Boolean
        Dim jj As String
        Dim kk As String

        kk = Trim(v)
        If (kk.Length = 1) Then
            If ((Asc(kk) >= Asc("0") And Asc(kk) <= Asc("9")) Or (Asc(kk) >= Asc("A") And Asc(kk) <= Asc("F"))) Then
                Return True
            Else
                Return False
            End If
        ElseIf kk.Length = 2 Then
            jj = Mid(kk, 1, 1)
            If ((Asc(jj) >= Asc("0") And Asc(jj) <= Asc("9")) Or (Asc(jj) >= Asc("A") And Asc(jj) <= Asc("F"))) Then
                jj = Mid(kk, 2, 1)
                If ((Asc(jj) >= Asc("0") And Asc(jj) <= Asc("9")) Or (Asc(jj) >= Asc("A") And Asc(jj) <= Asc("F"))) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' 检查数字
    ''' </summary>
    Public Function chkNum(ByVal v As String) As Boolean
        Dim i As Integer
        ' Accepts only a non-empty string made entirely of the digits 0 to 9. Signs, spaces and
        ' points fail: "42" gives True, "-5" gives False.
        If v.Length > 0 Then
            For i = 1 To v.Length
                If Asc(Mid(v, i, 1)) < Asc("0") Or Asc(Mid(v, i, 1)) > Asc("9") Then
                    Return False
                End If
            Next
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Converts hex text to an integer by place value, ignoring case: "1F" gives 1*16 + 15 = 31.
    ''' Characters that are not hex digits add 0 but still take a place, so "1G" gives 16.
    ''' </summary>
    Public Function HexToDec(ByVal value As String) As Integer
        Dim i As Integer
        Dim hex As Integer
        value = value.ToUpper
        HexToDec = 0
        For i = 0 To (value.Length - 1)
            hex = 0
            Select Case value(i)
                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    hex = Val(value(i))
                Case "A"
                    hex = 10
                Case "B"
                    hex = 11
                Case "C"
                    hex = 12
                Case "D"
                    hex = 13
                Case "E"
                    hex = 14
                Case "F"
                    hex = 15
            End Select
            ' 16 ^ n is a Double; the running sum is converted back to Integer when assigned to
            ' the function result.
            HexToDec = HexToDec + hex * (16 ^ (value.Length - 1 - i))
        Next
    End Function
End Module
