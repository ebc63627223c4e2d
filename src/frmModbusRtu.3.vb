' Incoming serial data reaches the rest of the form through the inBuf and readBuffer arrays and
' the inBufIndex counter. A background thread polls the port, appends each chunk to both arrays
' and advances inBufIndex. OpenCOM opens the port at 115200 baud, 8 data bits, no parity and 1
' stop bit, then starts that thread. Connect and SendData set inBufIndex to zero before writing,
' so each reply is stored from index 0. doRead and Connect then inspect the start of those arrays.
Imports System.Threading

Partial Public Class frmModbusRtu
    Inherits System.Windows.Forms.Form

#Region "Sub"


#Region "Serial communication"

    '读串口数据
    Private Sub RecData_Thread()

        Dim readTmp As Byte()
        Dim i As Integer
        Dim mCount As Integer

        ' This loop has no exit, so the thread runs until it is aborted, as Connect does when the
        ' device does not answer.
        While True

            Thread.Sleep(1)

            If moRS232.IsOpen Then
                While moRS232.Read(1) > 0

                    readTmp = moRS232.InputStream

                    If readTmp.Length > 0 Then

                        ' Zeroing the counter on each chunk keeps Connect's RecWaitTimer check
                        ' from firing while bytes are still arriving.
                        RecWaitTimer = 0

                        ' The copy is limited to the space left in the smaller array. For example,
                        ' if both arrays hold 64 bytes, inBufIndex is 60 and 10 bytes arrive, only
                        ' 4 are copied and 6 are dropped.
                        mCount = Math.Min(readTmp.Length, Math.Min(inBuf.Length, readBuffer.Length) - inBufIndex)

                        If mCount > 0 Then
                            For i = 0 To mCount - 1
                                inBuf(inBufIndex + i) = readTmp(i)
                                readBuffer(inBufIndex + i) = readTmp(i)
                            Next
                            inBufIndex = inBufIndex + mCount
                        End If

                    End If

                End While
            End If
        End While

    End Sub


    Public Sub doRead()

        Dim i As Integer
        Dim checktemp As String = ""

        ' Compares the first ten bytes with the ten-character "CONFIG_ACK", once all ten have
        ' arrived. RecOK is only set here, never cleared.
        If inBufIndex >= 10 Then

            checktemp = ""
            For i = 0 To 9
                checktemp = checktemp & Chr(readBuffer(i))
            Next

            If checktemp = "CONFIG_ACK" Then
                RecOK = True
            End If

        End If

    End Sub

    '打开指定串口
    Public Sub OpenCOM(ByVal mComNum As Integer)
        Try
            With moRS232
                .Port = mComNum                 '串口
                .BaudRate = 115200
                .DataBit = 8
                .StopBit = Rs232.DataStopBit.StopBit_1
                .Parity = Rs232.DataParity.Parity_None
                .Timeout = 50
            End With

            moRS232.Open()
            moRS232.Dtr = False
            moRS232.Rts = False

            If moRS232.IsOpen Then '串口打开成功
                RecDataThread = New Thread(AddressOf RecData_Thread)
                RecDataThread.Start()
            End If
        Catch ex As Exception
            MsgBox("打开 COM" & mComNum.ToString() & "口失败")
        End Try
    End Sub

    Public Function Connect(ByVal mComNum As Integer) As Boolean

        Dim mTime As Integer
        Dim i As Integer
        Dim mCRC As Integer

        Call OpenCOM(mComNum)

        If moRS232.IsOpen Then
            ' The CRC covers bytes 0 to 7. The high byte goes to index 8 and the low byte to index
            ' 9, so 0x1234 is sent as 0x12 then 0x34.
            mCRC = CRC16(vOpen, 8)
            vOpen(8) = mCRC \ 256
            vOpen(9) = mCRC Mod 256

            inBufIndex = 0
            mdeviceSn = ""
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.Write(vOpen)

            RecWaitTimer = 0

            ' The wait is capped at 1000 passes of at least 1 ms each.
            For mTime = 1 To 1000

                Thread.Sleep(1)
                Application.DoEvents()

                RecWaitTimer += 1
                If RecWaitTimer >= 1000 Then Exit For

                ' A reply counts only when at least 16 bytes have arrived and they start with 0x0A
                ' 0x04. Bytes 5 to 15 then form the 11-character serial number.
                If inBufIndex >= 16 Then

                    If inBuf(0) = &HA And inBuf(1) = &H4 Then

                        For i = 0 To 10
                            mdeviceSn = mdeviceSn & Chr(inBuf(5 + i))

                        Next

                        Return True

                    End If

                End If

            Next

            MsgBox("连接设备失败")

            If moRS232.IsOpen Then
                ' The reader thread is stopped before the port is closed.
                RecDataThread.Abort()
                moRS232.Close()
            End If
        Else
            MsgBox("打开 COM" & mComNum.ToString() & "口失败")
        End If

        Return False

    End Function

    Private Function SendData(ByVal sendBytes() As Byte, ByVal mStart As Integer, ByVal mLen As Integer) As Boolean

        Dim i As Integer

        If moRS232.IsOpen Then

            ' Bytes are copied starting at index 0 of sendBytes.
            sendTmp = New Byte(mLen - 1) {}
            For i = 0 To mLen - 1
                sendTmp(i) = sendBytes(i)
            Next

            inBufIndex = 0
            moRS232.PurgeBuffer(Rs232.PurgeBuffers.TxClear)
            moRS232.Write(sendTmp)

        End If

    End Function


#End Region


#End Region


End Class
