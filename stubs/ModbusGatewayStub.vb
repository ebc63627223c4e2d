' Stand-in for the Modbus/Tcp-Can gateway that frmModbus configures (TCP port 22080). It answers
' from its own state: the mode and serial number it was started with, the communication block and
' the receive and transmit tables last written with CONFIG_SET, and the firmware it was sent.
Public Class ModbusGatewayStub
    Inherits TcpDeviceStub

    ''' <summary>
    ''' The records 05 03 ip, 05 04 mask, 05 05 gateway, 05 06 baud (little-endian).
    ''' </summary>
    Public Comm As Byte() = {5, 3, 192, 168, 1, 10, 5, 4, 255, 255, 255, 0, 5, 5, 192, 168, 1, 1, 5, 6, &H20, &HA1, 7, 0}
    ''' <summary>
    ''' A count byte, then 8-byte receive entries.
    ''' </summary>
    Public RecTable As Byte() = {0}
    ''' <summary>
    ''' A count byte, then 11-byte transmit entries.
    ''' </summary>
    Public SendTable As Byte() = {0}

    Public Sub New(ByVal ip As String, ByVal mode As Byte, ByVal sn As String)
        MyBase.New(ip, mode, sn)
    End Sub

    Private Shared Function Header(ByVal buf As IList(Of Byte)) As String
        Return New String(buf.Take(10).Select(Function(b) ChrW(b)).ToArray())
    End Function

    Protected Overrides Function FrameLength(ByVal buf As List(Of Byte)) As Integer
        If buf(0) = &H10 Then Return 13
        If buf(0) <> AscW("C"c) Then Return -1
        If buf.Count < 14 Then Return 0
        Select Case Header(buf)
            Case "CONFIG_GET"
                Return 13
            Case "CONFIG_SET"
                Select Case buf(12)
                    Case 1
                        Return 14 + Comm.Length
                    Case 2
                        Return 14 + 8 * buf(13)
                    Case 3
                        Return 14 + 11 * buf(13)
                End Select
        End Select
        Return -1
    End Function

    Protected Overrides Function Answer(ByVal f As Byte()) As Byte()
        If f(0) = &H10 Then
            Dim r(12) As Byte
            Array.Copy(f, r, 6)
            If f(5) = &H14 Then r(6) = Mode
            Return r
        End If
        Dim n As Byte = f(12)
        Dim reply As New List(Of Byte)("CONFIG_ACK".Select(Function(c) CByte(AscW(c))))
        reply.AddRange({0, 0, n})
        If Header(f) = "CONFIG_SET" Then
            Select Case n
                Case 1
                    Comm = f.Skip(14).ToArray()
                Case 2
                    RecTable = f.Skip(13).ToArray()
                Case 3
                    SendTable = f.Skip(13).ToArray()
            End Select
        Else
            Select Case n
                Case 1
                    reply.Add(0)
                    reply.AddRange(Comm)
                Case 2
                    reply.Add(0)
                    reply.AddRange(RecTable)
                Case 3
                    reply.Add(0)
                    reply.AddRange(SendTable)
                Case Else
                    Return Nothing
            End Select
        End If
        Return reply.ToArray()
    End Function
End Class
