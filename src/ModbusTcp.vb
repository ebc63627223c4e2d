''' <summary>
''' Polls a Modbus TCP server from a background thread and sends it queued register writes.
''' AddMapTable registers read blocks: contiguous ranges for function 3 or 4, or address lists for
''' function 33. StartUSR starts a thread that connects, reads every block and then sends what
''' callers appended to SendStr. Each request is written synchronously, and the thread then spins on
''' a flag that the asynchronous DoRead callback sets when a reply with the matching function code
''' arrives, so one request is in flight at a time. Read results are appended to InputValue, and
''' failures set mFault and close the socket, which makes the loop reconnect.
''' </summary>
Public Class ModbusTcp

    Private Const READ_BUFFER_SIZE As Integer = 1000

    Public client As System.Net.Sockets.TcpClient
    ''' <summary>
    ''' Each BeginRead fills at most READ_BUFFER_SIZE bytes, one fewer than this array holds, and
    ''' DoRead parses each completion as one whole reply starting at offset 0.
    ''' </summary>
    Private readBuffer(READ_BUFFER_SIZE) As Byte
    Private recBuf As String
    ''' <summary>
    ''' recOK, recOutOK and rec16OutOK are the handshake between the polling thread and DoRead. The
    ''' poller clears one before sending and spins until DoRead sets it for a reply with function
    ''' code 3/4/33, 6 or 16 respectively.
    ''' </summary>
    Private recOK As Boolean
    Private recOutOK As Boolean
    Private rec16OutOK As Boolean
    ''' <summary>
    ''' Grows by one "id,value;" pair per register of each accepted read reply; nothing in this
    ''' class shortens it.
    ''' </summary>
    Public InputValue As String
    ''' <summary>
    ''' Holds the text of the latest failure; each new failure overwrites it.
    ''' </summary>
    Public mFault As String
    Public SendStr As String
    Private mIPAddress As String
    Private mPort As Integer
    Private mReConnect As Boolean
    Private runThread As System.Threading.Thread
    ''' <summary>
    ''' Set by Close, so that Run_Thread ends; StartUSR clears it.
    ''' </summary>
    Private mClosed As Boolean

    ''' <summary>
    ''' One polled block. For function 3 or 4, ModbusAddr and len give a contiguous register range;
    ''' for function 33, mModbusAddr(1..len) lists each address. AddrID(1..len) gives the id written
    ''' into InputValue for each returned value, and index 0 of both arrays is unused.
    ''' </summary>
    Private Structure Map
        Public FC As Byte
        Public mModbusAddr() As Integer
        Public ModbusAddr As Integer
        Public len As Integer
        Public AddrID() As Integer
    End Structure
    Dim mapTableLen As Integer
    ''' <summary>
    ''' mapTable and mapTable33 each have 11 slots (0 to 10), so at most 11 blocks of each kind fit
    ''' between resets.
    ''' </summary>
    Dim mapTable(10) As Map
    Dim mapTableLen33 As Integer
    Dim mapTable33(10) As Map
    ''' <summary>
    ''' mapAddr/mapLen and mapAddr33/mapLen33 copy the ids and count of the request in flight, so
    ''' DoRead, which runs on another thread, can label the values in its reply.
    ''' </summary>
    Dim mapAddr() As Integer
    Dim mapLen As Integer
    Dim mapAddr33() As Integer
    Dim mapLen33 As Integer

    ''' <summary>
    ''' Only stores settings and builds an unconnected TcpClient. Because it is unconnected, the
    ''' first Run_Thread pass takes the reconnect branch.
    ''' </summary>
    Public Sub New(ByVal m_strServerIP As String, ByVal m_ServerPort As Integer, ByVal reConnect As Boolean)
        mIPAddress = m_strServerIP
        mPort = m_ServerPort
        mReConnect = reConnect
        mapLen = 0
        mapTableLen = 0
        mapLen33 = 0
        mapTableLen33 = 0
        recOK = False
        recOutOK = False
        recBuf = ""
        mFault = ""
        SendStr = ""
        client = New System.Net.Sockets.TcpClient
    End Sub


    Public Function StartUSR() As Boolean

        ' Cleared before the thread starts, so StartUSR after Close resumes polling. The function
        ' sets no return value, so it yields False.
        mClosed = False
        runThread = New System.Threading.Thread(AddressOf Run_Thread)
        runThread.Start()

    End Function
    ''' <summary>
    ''' While connected, this loop polls every block and then flushes queued writes. While
    ''' disconnected, it waits 2 s and reconnects. It ends after Close.
    ''' </summary>
    Private Sub Run_Thread()
        Do

            ' The 10 ms pause keeps the loop from spinning when there are no blocks and no writes.
            System.Threading.Thread.Sleep(10)

            If client.Client.Connected Then

                ' Reads come first, so writes queued in SendStr wait until every block has been
                ' polled.
                ReadModbus()
                WriteModbus()
            Else
                ' Every timeout or error in this class closes the socket and lands here, giving a
                ' 2 s pause between connection attempts.
                System.Threading.Thread.Sleep(2000)
                Connect()

            End If

        Loop Until mClosed
        ' A Connect that ran while Close was called leaves a new socket open.
        client.Client.Close()
    End Sub
    ''' <summary>
    ''' Adds a block to the table for its function code; any other fc is ignored. mNew restarts that
    ''' table at slot 0 first, so a table is rebuilt by passing True for the first block and False
    ''' for the rest. Arrays are read from index 1 to len, so callers pass 1-based arrays of at
    ''' least len+1 elements. Example: AddMapTable(True, 3, 100, 2, m, ids) makes slot 0 read
    ''' registers 100 and 101 with function 3.
    ''' </summary>
    Public Sub AddMapTable(ByVal mNew As Boolean, ByVal fc As Byte, ByVal modbusAddr As Integer, ByVal len As Integer, ByVal mModbusAddr() As Integer, ByVal addrId() As Integer)
        Dim i As Integer

        If fc = 3 Or fc = 4 Then
            If mNew Then
                mapTableLen = 0
            End If
            mapTable(mapTableLen).ModbusAddr = modbusAddr
            mapTable(mapTableLen).len = len
            mapTable(mapTableLen).FC = fc
            ReDim mapTable(mapTableLen).AddrID(len)
            ReDim mapTable(mapTableLen).mModbusAddr(len)
            For i = 1 To len
                mapTable(mapTableLen).AddrID(i) = addrId(i)
                mapTable(mapTableLen).mModbusAddr(i) = mModbusAddr(i)
            Next
            mapTableLen += 1
        ElseIf fc = 33 Then
            If mNew Then
                mapTableLen33 = 0
            End If
            mapTable33(mapTableLen33).ModbusAddr = modbusAddr
            mapTable33(mapTableLen33).len = len
            mapTable33(mapTableLen33).FC = fc
            ReDim mapTable33(mapTableLen33).AddrID(len)
            ReDim mapTable33(mapTableLen33).mModbusAddr(len)
            For i = 1 To len
                mapTable33(mapTableLen33).AddrID(i) = addrId(i)
                mapTable33(mapTableLen33).mModbusAddr(i) = mModbusAddr(i)
            Next
            mapTableLen33 += 1
        End If

    End Sub

    Public Function Connect() As Boolean
        Dim ipA As System.Net.IPAddress

        Dim dt As TimeSpan
        Dim strtime As DateTime

        Try
            ' mIPAddress must be an IP literal. Any other string makes Parse throw, and the Catch
            ' records the fault.
            ipA = System.Net.IPAddress.Parse(mIPAddress)
            ' The TcpClient(host, port) constructor connects before returning and throws if it
            ' cannot, which the Catch turns into a fault.
            client = New System.Net.Sockets.TcpClient(mIPAddress, mPort)
            strtime = Now
            ' Gives Connected up to 2 s to report true.
            While True
                dt = Now - strtime
                If dt.TotalMilliseconds > 2000 Or client.Client.Connected Then
                    Exit While

                End If
                System.Threading.Thread.Sleep(10)
            End While

            If client.Client.Connected Then
                ' Arms the first asynchronous read; after this, DoRead starts the next read itself
                ' after each reply.
                client.GetStream.BeginRead(Me.readBuffer, 0, READ_BUFFER_SIZE, New AsyncCallback(AddressOf Me.DoRead), Nothing)
                Return (True)
            Else
                Return (False)
            End If
        Catch ex As Exception
            mFault = "Connect:Tcp Create Connect Fault" + mIPAddress
        End Try
        ' Reached only after the Catch.
        Return (False)
    End Function
    ''' <summary>
    ''' Sends one request per block and waits for DoRead to flag its reply before sending the next.
    ''' After a timeout closes the socket, the remaining blocks fail in SendData and only set
    ''' mFault; Run_Thread reconnects on its next pass.
    ''' </summary>
    Private Sub ReadModbus()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim sendByte(255) As Byte
        For i = 0 To mapTableLen - 1
            ' 12-byte frame: bytes 0-6 are the MBAP header (transaction 0, protocol 0, length 6
            ' for unit id plus five PDU bytes, unit id 0), then function code, start address and
            ' register count, each big-endian. Example: ModbusAddr 300 gives bytes 1 and 44.
            ' ModbusAddr and len must lie in 0..65535 for the high byte to fit.
            sendByte(0) = 0
            sendByte(1) = 0
            sendByte(2) = 0
            sendByte(3) = 0
            sendByte(4) = 0
            sendByte(5) = 6
            sendByte(6) = 0
            sendByte(7) = mapTable(i).FC
            sendByte(8) = mapTable(i).ModbusAddr \ 256
            sendByte(9) = mapTable(i).ModbusAddr Mod 256
            sendByte(10) = mapTable(i).len \ 256
            sendByte(11) = mapTable(i).len Mod 256
            ' Cleared before sending so a flag left from an earlier reply cannot end this wait.
            recOK = False

            ' Published before the send, because DoRead may run as soon as the reply arrives.
            mapLen = mapTable(i).len
            ReDim mapAddr(mapLen)
            For k = 1 To mapLen
                mapAddr(k) = mapTable(i).AddrID(k)
            Next
            If SendData(sendByte, 0, 12) Then
                Dim strtime As DateTime
                Dim dt As TimeSpan
                strtime = Now
                While True


                    ' Checks the flag every 9 ms for up to 10 s.
                    System.Threading.Thread.Sleep(9)
                    dt = Now - strtime
                    If recOK Then
                        Exit While
                    End If
                    If dt.TotalMilliseconds > 10000 Then
                        mFault = "ReadModbus:Connect Over Time"
                        client.Client.Close()
                        Exit While
                    End If

                End While
            Else
                mFault = "ReadModbus:Tcp SendData Fault"
            End If

        Next i
        ' Function 33 frames carry a byte count and then each address as two big-endian bytes. The
        ' length field is byte count + 3 (unit id, function code, byte count), and the frame is
        ' that plus the 6 header bytes before it. Example: len 3 gives byte count 6, length 9 and
        ' a 15-byte frame with addresses in bytes 9 to 14.
        For i = 0 To mapTableLen33 - 1
            sendByte(0) = 0
            sendByte(1) = 0
            sendByte(2) = 0
            sendByte(3) = 0
            sendByte(4) = 0

            sendByte(6) = 0
            sendByte(7) = 33
            ' len*2 and len*2+3 are stored in single bytes, so both must stay at or below 255.
            sendByte(8) = mapTable33(i).len * 2

            sendByte(5) = sendByte(8) + 3
            For j = 0 To mapTable33(i).len - 1
                sendByte(2 * j + 9) = mapTable33(i).mModbusAddr(j + 1) \ 256
                sendByte(2 * j + 10) = mapTable33(i).mModbusAddr(j + 1) Mod 256
            Next j

            recOK = False

            mapLen33 = mapTable33(i).len
            ReDim mapAddr33(mapLen33)
            For k = 1 To mapLen33
                mapAddr33(k) = mapTable33(i).AddrID(k)
            Next
            If SendData(sendByte, 0, sendByte(5) + 6) Then
                Dim strtime As DateTime
                Dim dt As TimeSpan
                strtime = Now
                While True


                    System.Threading.Thread.Sleep(9)
                    dt = Now - strtime
                    If recOK Then
                        Exit While
                    End If
                    If dt.TotalMilliseconds > 5000 Then
                        mFault = "ReadModbus:Connect Over Time"
                        client.Client.Close()
                        Exit While
                    End If

                End While
            Else
                mFault = "ReadModbus:Tcp SendData Fault"
            End If

        Next i
    End Sub
    ''' <summary>
    ''' Turns SendStr into writes. A run of pairs whose addresses rise by exactly 1 goes out as one
    ''' function 16 (write multiple registers) frame starting at the run's first address, and a pair
    ''' not joined to a neighbour goes out as a function 6 (write single register) frame. Each write
    ''' waits up to 4 s for DoRead's acknowledgement. Example: "10,1;11,2;20,5;" sends function 16
    ''' to address 10 with values 1 and 2, then function 6 to address 20 with value 5.
    ''' </summary>
    Private Sub WriteModbus()
        Dim sendByte() As Byte
        Dim mStart As Integer = 0
        ' pTable collects the values of the current run in indices 0 to 50, so a run holds at most
        ' 51 registers; pCount is the index of its last value.
        Dim pTable(50) As Integer
        Dim pCount As Integer = 0
        Dim i As Integer
        ' SendStr holds "address,value;" pairs. It is processed only if a ';' appears after the
        ' first character. It is taken and cleared in one step, so pairs appended during the
        ' writes wait for the next cycle.
        If SendStr.IndexOf(";") > 0 Then
            Dim tmpStr As String
            Dim tString() As String

            Dim uM As Integer
            tmpStr = System.Threading.Interlocked.Exchange(SendStr, "")
            ' A trailing ";" leaves an empty last element. The check below skips it, and as a
            ' look-ahead entry its address reads as Val("") = 0, so it ends any run at a
            ' non-negative address.
            tString = Split(tmpStr, ";")
            uM = UBound(tString)
            For i = 0 To uM
                If tString(i) <> "" Then
                    Dim tOutputs() As String
                    tOutputs = Split(tString(i), ",")
                    ' pCount = 0 means this pair opens a new run; otherwise its value was already
                    ' added as the look-ahead of the previous step.
                    If pCount = 0 Then
                        mStart = Val(tOutputs(0))
                        pTable(pCount) = Val(tOutputs(1))
                    End If
                    ' Each step looks one pair ahead: if the next address is this one plus 1, the
                    ' next value joins the run; otherwise the open run or single pair is sent now.
                    If i < uM Then
                        Dim tOutputs1() As String
                        tOutputs1 = Split(tString(i + 1), ",")

                        If Val(tOutputs1(0)) = Val(tOutputs(0)) + 1 Then
                            pCount += 1
                            pTable(pCount) = Val(tOutputs1(1))
                        Else
                            If pCount > 0 Then
                                ' Function 16 frame for n = pCount+1 registers: length field 7 +
                                ' 2n (unit id, function code, address, quantity, byte count,
                                ' data), byte count 2n at byte 12, data from byte 13, total 13 +
                                ' 2n bytes. Example: n = 2 gives length 11 and a 17-byte frame.
                                ReDim sendByte(13 + (pCount + 1) * 2)
                                sendByte(0) = 0
                                sendByte(1) = 0
                                sendByte(2) = 0
                                sendByte(3) = 0
                                sendByte(4) = 0
                                sendByte(6) = 0
                                sendByte(5) = 7 + (pCount + 1) * 2
                                sendByte(7) = 16
                                sendByte(8) = mStart \ 256
                                sendByte(9) = mStart Mod 256
                                sendByte(10) = (pCount + 1) \ 256
                                sendByte(11) = (pCount + 1) Mod 256

                                sendByte(12) = (pCount + 1) * 2
                                Dim k As Integer
                                For k = 0 To pCount
                                    ' And 65535 keeps the low 16 bits, so negative values go out
                                    ' as two's complement: -2 becomes 65534, sent as 255 and 254.
                                    sendByte(13 + k * 2) = (pTable(k) And 65535) \ 256
                                    sendByte(13 + k * 2 + 1) = pTable(k) And 255
                                Next k
                                rec16OutOK = False
                                If SendData(sendByte, 0, 13 + (pCount + 1) * 2) Then
                                    Dim strtime As DateTime
                                    Dim dt As TimeSpan
                                    strtime = Now
                                    While True


                                        System.Threading.Thread.Sleep(9)
                                        dt = Now - strtime
                                        If rec16OutOK Then
                                            Exit While
                                        End If
                                        If dt.TotalMilliseconds > 4000 Then
                                            mFault = "WriteModbus:Connect Over Time"
                                            client.Client.Close()
                                            Exit While
                                        End If

                                    End While

                                Else
                                    mFault = "writeModbus:Tcp SendData Fault"


                                End If
                                ' Resetting pCount makes the next pair open a new run.
                                pCount = 0
                                mStart = 0

                            Else


                                ' Function 6 frame: the address and then the value, each as two
                                ' big-endian bytes after the function code, with length field 6.
                                ReDim sendByte(12)
                                sendByte(0) = 0
                                sendByte(1) = 0
                                sendByte(2) = 0
                                sendByte(3) = 0
                                sendByte(4) = 0

                                sendByte(6) = 0
                                sendByte(5) = 6
                                sendByte(7) = 6
                                ' Uses the current pair; with pCount 0 here, the run holds only
                                ' this pair.
                                sendByte(8) = Val(tOutputs(0)) \ 256
                                sendByte(9) = Val(tOutputs(0)) Mod 256
                                sendByte(10) = (Val(tOutputs(1)) And 65535) \ 256
                                sendByte(11) = Val(tOutputs(1)) And 255

                                recOutOK = False
                                If SendData(sendByte, 0, 12) Then
                                    Dim strtime As DateTime
                                    Dim dt As TimeSpan
                                    strtime = Now
                                    While True


                                        System.Threading.Thread.Sleep(9)
                                        dt = Now - strtime
                                        If recOutOK Then
                                            Exit While
                                        End If
                                        If dt.TotalMilliseconds > 4000 Then
                                            mFault = "WriteModbus:Connect Over Time"
                                            client.Client.Close()
                                            Exit While
                                        End If

                                    End While
                                Else
                                    mFault = "writeModbus:Tcp SendData Fault"
                                End If

                            End If
                        End If
                    Else
                        ' Last element of the split, reached when SendStr does not end with ";".
                        ' Whatever is open is sent without look-ahead: as function 16 if the run
                        ' has more than one value, otherwise as a single write.
                        If pCount > 0 Then
                            ReDim sendByte(13 + (pCount + 1) * 2)
                            sendByte(0) = 0
                            sendByte(1) = 0
                            sendByte(2) = 0
                            sendByte(3) = 0
                            sendByte(4) = 0
                            sendByte(6) = 0
                            sendByte(5) = 7 + (pCount + 1) * 2
                            sendByte(7) = 16
                            sendByte(8) = mStart \ 256
                            sendByte(9) = mStart Mod 256
                            sendByte(10) = (pCount + 1) \ 256
                            sendByte(11) = (pCount + 1) Mod 256

                            sendByte(12) = (pCount + 1) * 2
                            Dim k As Integer
                            For k = 0 To pCount
                                sendByte(13 + k * 2) = (pTable(k) And 65535) \ 256
                                sendByte(13 + k * 2 + 1) = pTable(k) And 255
                            Next k
                            rec16OutOK = False
                            If SendData(sendByte, 0, 13 + (pCount + 1) * 2) Then
                                Dim strtime As DateTime
                                Dim dt As TimeSpan
                                strtime = Now
                                While True


                                    System.Threading.Thread.Sleep(9)
                                    dt = Now - strtime
                                    If rec16OutOK Then
                                        Exit While
                                    End If
                                    If dt.TotalMilliseconds > 4000 Then
                                        mFault = "WriteModbus:Connect Over Time"
                                        client.Client.Close()
                                        Exit While
                                    End If

                                End While

                            Else
                                mFault = "writeModbus:Tcp SendData Fault"


                            End If
                            pCount = 0
                            mStart = 0

                        Else

                            ReDim sendByte(12)
                            sendByte(0) = 0
                            sendByte(1) = 0
                            sendByte(2) = 0
                            sendByte(3) = 0
                            sendByte(4) = 0

                            sendByte(6) = 0
                            sendByte(5) = 6
                            sendByte(7) = 6
                            sendByte(8) = Val(tOutputs(0)) \ 256
                            sendByte(9) = Val(tOutputs(0)) Mod 256
                            sendByte(10) = (Val(tOutputs(1)) And 65535) \ 256
                            sendByte(11) = Val(tOutputs(1)) And 255

                            recOutOK = False
                            If SendData(sendByte, 0, 12) Then
                                Dim strtime As DateTime
                                Dim dt As TimeSpan
                                strtime = Now
                                While True


                                    System.Threading.Thread.Sleep(9)
                                    dt = Now - strtime
                                    If recOutOK Then
                                        Exit While
                                    End If
                                    If dt.TotalMilliseconds > 4000 Then
                                        mFault = "WriteModbus:Connect Over Time"
                                        client.Client.Close()
                                        Exit While
                                    End If

                                End While
                            Else
                                mFault = "writeModbus:Tcp SendData Fault"
                            End If

                        End If

                    End If
                End If
            Next i

        End If
    End Sub

    ''' <summary>
    ''' Completion callback of BeginRead, run on a thread pool thread. Byte 7 is the function code
    ''' after the 7-byte MBAP header, byte 8 the byte count and data starts at byte 9.
    ''' </summary>
    Private Sub DoRead(ByVal ar As IAsyncResult)
        Dim recvBytes As Integer
        Dim i As Integer
        Try

            ' Locks the stream object that SendData also locks (GetStream returns the same stream
            ' for one TcpClient), so EndRead and Write do not overlap.
            SyncLock client.GetStream

                recvBytes = client.GetStream.EndRead(ar)
            End SyncLock

            If recvBytes > 0 Then
                Dim b As Byte
                recBuf = ""


                b = readBuffer(7)
                If b = 3 Or b = 4 Then
                    ' Values are accepted only when the byte count matches the request in flight;
                    ' otherwise recOK is still set, so the poller moves on with nothing appended.
                    ' Example: mapLen 2, ids 101 and 102, and data bytes 1, 2, 0, 5 append
                    ' "101,258;102,5;".
                    If mapLen = readBuffer(8) \ 2 Then

                        For i = 0 To mapLen - 1

                            recBuf = recBuf + mapAddr(i + 1).ToString + "," + (readBuffer(2 * i + 9) * 256 + readBuffer(2 * i + 10)).ToString + ";"

                        Next i
                    End If
                    InputValue = InputValue + recBuf
                    recOK = True
                ElseIf b = 33 Then
                    If mapLen33 = readBuffer(8) \ 2 Then

                        For i = 0 To mapLen33 - 1

                            recBuf = recBuf + mapAddr33(i + 1).ToString + "," + (readBuffer(2 * i + 9) * 256 + readBuffer(2 * i + 10)).ToString + ";"

                        Next i
                    End If
                    InputValue = InputValue + recBuf
                    recOK = True
                ElseIf b = 6 Then
                    recOutOK = True
                ElseIf b = 134 Then
                    ' 134, 131, 132 and 144 are function codes 6, 3, 4 and 16 plus 128, the Modbus
                    ' exception replies. None of them sets the flag the sender waits on, so that
                    ' wait runs to its timeout and closes the socket.
                    recOK = False
                ElseIf b = 131 Then
                    recOK = False
                ElseIf b = 16 Then
                    rec16OutOK = True
                ElseIf b = 144 Then
                    rec16OutOK = False
                ElseIf b = 132 Then
                    recOK = False

                Else
                    recOK = False


                End If

                ' Re-armed only after a non-empty completion; a 0-byte read leaves no read
                ' pending.
                client.GetStream.BeginRead(Me.readBuffer, 0, READ_BUFFER_SIZE, New AsyncCallback(AddressOf Me.DoRead), Nothing)
            End If
        Catch e As Exception


            ' Closing the socket makes Run_Thread's Connected check fail, so it reconnects.
            mFault = "DoRead:Tcp Connect Fault"
            client.Client.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when Write completes. When the socket is not connected it returns the
    ''' default False without setting mFault, and a failed write closes the socket.
    ''' </summary>
    Private Function SendData(ByVal sendBytes() As Byte, ByVal mStart As Integer, ByVal mLen As Integer) As Boolean
        If client.Client.Connected Then
            Try
                SyncLock client.GetStream
                    client.GetStream.Write(sendBytes, mStart, mLen)
                End SyncLock
                Return True
            Catch ex As Exception
                mFault = "SendDataTcp SendData Fault"
                client.Client.Close()
                Return False
            End Try
        End If

    End Function


    Public Sub Close()
        ' The polling thread stops once it sees this flag at the end of its current pass.
        mClosed = True
        client.Client.Close()
    End Sub
End Class
