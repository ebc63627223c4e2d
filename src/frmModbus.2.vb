' Implements a TCP link to a device and reads its network settings. Connect opens a TcpClient to
' the given address on mPort, waits up to one second, then starts an asynchronous read chain in
' which DoRead fills the shared readBuffer, sets the RecOK or appRecOK flag and re-arms itself.
' SendData writes under the same stream lock that DoRead takes around EndRead. GetIP sends a
' 13-byte query, polls RecOK for up to four seconds, then parses tagged fields out of readBuffer
' into the text boxes. The form's Load handler creates an unconnected TcpClient and then calls
' ConnectDevice.
Imports System.IO.Ports
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Net

Imports System.Runtime.InteropServices
Partial Public Class frmModbus
    Inherits System.Windows.Forms.Form

#Region "mTcp"

    Public Function Connect(ByVal mip As String) As Boolean

        mIPAddress = mip
        Try
            ' Parse throws on a malformed address string, so that case reaches the Catch and
            ' returns False before any connection attempt.
            Dim rmIPAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(mIPAddress)
            mTcp = New TcpClient(mIPAddress, mPort)
            Dim mtime As System.DateTime = Now
            ' The wait runs for at most 1000 ms, sleeping 1 ms per pass and pumping UI messages so
            ' the form stays responsive.
            While ((Now - mtime).TotalMilliseconds <= 1000 And mTcp.Client.Connected <> True)
                Thread.Sleep(1)
                Application.DoEvents()
            End While
            If mTcp.Client.Connected = True Then
                '开始异步读取
                mTcp.GetStream().BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' 异步读到数据回调函数
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub DoRead(ByVal ar As IAsyncResult)
        ' DoRead runs on a callback thread. Every flag it sets reflects only the latest read,
        ' because each read overwrites readBuffer from index 0.
        Dim bytesRead As Integer
        Dim k As Integer
        Dim tmpstr As String = ""

        Try
            Dim stream As System.Net.Sockets.NetworkStream
            stream = mTcp.GetStream()
            ' The stream is locked for EndRead, and SendData takes the same lock around Write.
            System.Threading.Monitor.Enter(stream)
            Try
                bytesRead = mTcp.GetStream().EndRead(ar)
            Finally
                System.Threading.Monitor.Exit(stream)
            End Try
            ' A read of zero bytes means the peer closed the connection. No new read is armed, so
            ' the chain stops.
            If bytesRead > 0 Then
                tmpstr = ""
                ' The first ten bytes are always checked against "CONFIG_ACK", whatever bytesRead
                ' is, so bytes left from an earlier read can also match.
                For k = 0 To 9
                    tmpstr = tmpstr & Chr(readBuffer(k))
                Next
                If tmpstr = "CONFIG_ACK" Then
                    RecOK = True
                End If
                ' A second reply form counts as received when byte 0 is 16, byte 3 is 8 and at
                ' least 13 bytes arrived.
                If readBuffer(0) = 16 And readBuffer(3) = 8 And bytesRead >= 13 Then
                    RecOK = True

                End If

                If readBuffer(0) = &HA Or readBuffer(0) = &H8A Then
                    appRecOK = True
                End If
                mTcp.GetStream().BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)
            End If
        Catch ex As Exception
            ' Any failure closes the socket, which also ends the read chain.
            mTcp.Client.Close()


        End Try
    End Sub

    Private Function SendData(ByVal sendBytes() As Byte, ByVal mStart As Integer, ByVal mLen As Integer) As Boolean
        connectTime = 0
        ' When the socket is not connected, the function shows a message and returns the default
        ' value, False.
        If mTcp.Client.Connected = True Then
            Try
                Dim stream As System.Net.Sockets.NetworkStream
                stream = mTcp.GetStream()
                System.Threading.Monitor.Enter(stream)
                Try
                    mTcp.GetStream().Write(sendBytes, mStart, mLen)
                Finally
                    System.Threading.Monitor.Exit(stream)
                End Try
                Return True
            Catch ex As Exception
                ' A write error is shown, the socket is closed, and the call reports False.
                MsgBox(ex.ToString)
                mTcp.Client.Close()
                Return False
            End Try
        Else
            MsgBox("tcp close")
        End If


    End Function

#End Region

#Region "group config"
    Private Sub GetIP()

        Dim resp(100) As Byte
        resp(0) = 67
        resp(1) = 79
        resp(2) = 78
        resp(3) = 70
        resp(4) = 73
        resp(5) = 71
        resp(6) = 95
        resp(7) = 71
        resp(8) = 69
        resp(9) = 84
        resp(10) = 0
        resp(11) = 0
        resp(12) = 1

        ' Sends 13 bytes: a ten-byte header, two zero bytes, then 1.
        SendData(resp, 0, 13)
        Dim mtime As System.DateTime = Now
        While (1)
            Thread.Sleep(9)
            If RecOK Then
                Exit While
            End If
            ' After 4000 ms the socket is closed, but parsing still runs on whatever readBuffer
            ' holds. It only proceeds if the header matches.
            If (Now - mtime).TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit While
            End If
        End While
        Dim tmpstr As String = ""
        Dim k As Int16
        For k = 0 To 9
            tmpstr = tmpstr & Chr(readBuffer(k))
        Next

        Dim fromzero As Integer = 0
        Dim strip As String = ""
        Dim strmask As String = ""
        Dim strgateway As String = ""
        Dim longbaud As Int64 = 0
        Dim sendGroup As Integer
        Dim recGroup As Integer



        If tmpstr = "CONFIG_ACK" Then
            ' Byte 12 selects the reply layout. Only layout 1 fills the network fields.
            Select Case (readBuffer(12))
                Case &H1
                    fromzero = 13
                    ' The scan starts at byte 14, where tag 5 is followed by a sub-tag. The bound
                    ' keeps the four value bytes at fromzero+3 through fromzero+6 inside the
                    ' buffer.
                    While fromzero + 6 < readBuffer.Length
                        fromzero = fromzero + 1
                        Select Case (readBuffer(fromzero))
                            Case &H5
                                fromzero = fromzero + 1
                                Select Case (readBuffer(fromzero))
                                    Case &H3
                                        fromzero = fromzero + 1
                                        ' Str adds a leading space for non-negative numbers. For
                                        ' example, bytes 05 03 192 168 1 10 give " 192. 168. 1.
                                        ' 10".
                                        strip = Str(readBuffer(fromzero)) & "." & Str(readBuffer(fromzero + 1)) _
                                                & "." & Str(readBuffer(fromzero + 2)) & "." & Str(readBuffer(fromzero + 3))
                                        ' Moving forward by 3 here, plus the +1 at the top of the
                                        ' loop, lands the scan on the byte just after the four
                                        ' value bytes.
                                        fromzero = fromzero + 3
                                    Case &H4
                                        fromzero = fromzero + 1
                                        strmask = Str(readBuffer(fromzero)) & "." & Str(readBuffer(fromzero + 1)) _
                                                & "." & Str(readBuffer(fromzero + 2)) & "." & Str(readBuffer(fromzero + 3))
                                        fromzero = fromzero + 3
                                    Case &H5
                                        fromzero = fromzero + 1
                                        strgateway = Str(readBuffer(fromzero)) & "." & Str(readBuffer(fromzero + 1)) _
                                                & "." & Str(readBuffer(fromzero + 2)) & "." & Str(readBuffer(fromzero + 3))
                                        fromzero = fromzero + 3
                                    Case &H6
                                        fromzero = fromzero + 1
                                        ' The baud is little-endian. Bytes 20 A1 07 00 give
                                        ' &H7A120 = 500000, which is shown in decimal, as
                                        ' btnSetBase's Val reads it back.
                                        longbaud = readBuffer(fromzero + 3)
                                        longbaud = longbaud * 256 + readBuffer(fromzero + 2)
                                        longbaud = longbaud * 256 + readBuffer(fromzero + 1)
                                        longbaud = longbaud * 256 + readBuffer(fromzero + 0)
                                        fromzero = fromzero + 3
                                        ' The baud field ends the scan, so any tags after it are
                                        ' ignored.
                                        Exit While
                                End Select

                        End Select

                    End While
                    'CONFIG_ACK  CONFIG_SET _ ETHER _ SEN _ 1 _ 3 _ 32 _ 123 _ 1 _ 123 _ 1 _  id _ start _ 0 _  len
                    'format=1 ; type=3;id2;
                Case &H2
                    '                     CONFIG_ACK  CONFIG_SET _ ETHER _ REC _ 1 _ 3 _ 32 _ 123 _ 1 _ 123 _ 1  _ id  start _ 0 _  len
                    'format=1 ; id=2; len=7+8
                    sendGroup = readBuffer(14)

                ' Layouts 2 and 3 only read byte 14 into a local variable. For them, the text
                ' boxes below receive empty strings and a baud of "0".
                Case &H3

                    recGroup = readBuffer(14)

            End Select

            ' The text boxes are updated only when the reply header matched.
            txtIP.Text = strip
            txtMask.Text = strmask
            txtGateWay.Text = strgateway
            txtCanBaud.Text = longbaud.ToString

        End If

    End Sub
#End Region

    Private Sub frmModbus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PanelFirst.Dock = DockStyle.Fill

        ' Creating the client here means mTcp is never Nothing when SendData or DoRead checks
        ' mTcp.Client, even before a connection is made.
        mTcp = New TcpClient
        Panel12.Dock = DockStyle.Fill
        Panel7.Dock = DockStyle.Fill
        ConnectDevice(gDeviceIP)
    End Sub


End Class
