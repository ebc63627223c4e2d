' Stand-in helper, not a device of its own: the TCP side shared by the gateway stand-ins. It
' listens on a loopback address, cuts what arrives into frames, answers each one after a short
' pause as a device would, and keeps the firmware that the 0A frames load (FirmwareImage).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public MustInherit Class TcpDeviceStub
    Implements IDisposable

    Public Const DevicePort As Integer = 22080
    Public Mode As Byte
    Public SerialNumber As String
    Private mListener As TcpListener
    Private ReadOnly mClients As New List(Of TcpClient)
    Public ReadOnly Firmware As New FirmwareImage

    Protected Sub New(ByVal ip As String, ByVal mode As Byte, ByVal sn As String)
        Me.Mode = mode
        SerialNumber = sn
        mListener = New TcpListener(IPAddress.Parse(ip), DevicePort)
        mListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        mListener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' The length of the frame at the start of buf: 0 while more bytes are needed, -1 when buf
    ''' starts with no frame this device knows.
    ''' </summary>
    Protected MustOverride Function FrameLength(ByVal buf As List(Of Byte)) As Integer

    ''' <summary>
    ''' The reply to one frame, or Nothing for none.
    ''' </summary>
    Protected MustOverride Function Answer(ByVal frame As Byte()) As Byte()

    Private Function AnyFrameLength(ByVal buf As List(Of Byte)) As Integer
        If buf(0) <> &HA Then Return FrameLength(buf)
        If buf.Count < 2 Then Return 0
        Return If(buf(1) = 2, 133, 10)
    End Function

    Private Function FirmwareAnswer(ByVal f As Byte()) As Byte()
        Return If(f(1) = 4, FirmwareImage.SerialNumberAnswer(SerialNumber), Firmware.Answer(f))
    End Function

    Private Sub AcceptLoop()
        Try
            While True
                Dim c As TcpClient = mListener.AcceptTcpClient()
                SyncLock mClients
                    mClients.Add(c)
                End SyncLock
                Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Serve(ByVal c As TcpClient)
        Dim buf As New List(Of Byte)
        Dim chunk(4095) As Byte
        Try
            Dim s As NetworkStream = c.GetStream()
            While True
                Dim n As Integer = s.Read(chunk, 0, chunk.Length)
                If n = 0 Then Exit While
                buf.AddRange(chunk.Take(n))
                While buf.Count > 0
                    Dim len As Integer = AnyFrameLength(buf)
                    If len = 0 OrElse buf.Count < len Then Exit While
                    If len < 0 Then
                        buf.RemoveAt(0)
                        Continue While
                    End If
                    Dim frame As Byte() = buf.Take(len).ToArray()
                    buf.RemoveRange(0, len)
                    Dim reply As Byte() = If(frame(0) = &HA, FirmwareAnswer(frame), Answer(frame))
                    If reply IsNot Nothing Then
                        Thread.Sleep(20)
                        s.Write(reply, 0, reply.Length)
                    End If
                End While
            End While
        Catch ex As Exception
        End Try
        c.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Stop()
        SyncLock mClients
            For Each c As TcpClient In mClients
                c.Close()
            Next
        End SyncLock
    End Sub
End Class
