' Stand-in for the CANet gateway that FrmCANet configures (TCP port 22080). Frames are 13 bytes
' 10 00 00 08 00 cmd par ch 00 v0 v1 v2 v3; a reply echoes the first 9 bytes and carries the value
' in bytes 9-12. It answers from its own state: its mode and serial number (settings), its network
' addresses and each channel's settings as last written, and the firmware it was sent.
Public Class CanetStub
    Inherits TcpDeviceStub

    ''' <summary>
    ''' Parameters 1-3 of cmd 0x0D/0x0C: IP address, mask, gateway, bytes in address order.
    ''' </summary>
    Public Net As Byte()() = {Nothing, New Byte() {192, 168, 1, 20}, New Byte() {255, 255, 255, 0}, New Byte() {192, 168, 1, 1}}
    ''' <summary>
    ''' Channels(ch, par) for cmd 0x0A/0x02: par 1 baud, 2 TCP port, 3 mode, 4 filter count.
    ''' </summary>
    Public Channels(,) As UInteger = {{0, 0, 0, 0, 0}, {0, 500000, 4001, 0, 0}, {0, 250000, 4002, 1, 2}}
    ''' <summary>
    ''' While set, the device answers nothing.
    ''' </summary>
    Public Mute As Boolean

    Public Sub New(ByVal ip As String, ByVal mode As Byte, ByVal sn As String)
        MyBase.New(ip, mode, sn)
    End Sub

    Protected Overrides Function FrameLength(ByVal buf As List(Of Byte)) As Integer
        Return If(buf(0) = &H10, 13, -1)
    End Function

    Protected Overrides Function Answer(ByVal f As Byte()) As Byte()
        If Mute Then Return Nothing
        Dim r(12) As Byte
        Array.Copy(f, r, 9)
        Dim par As Integer = f(6)
        Dim ch As Integer = f(7)
        Select Case f(5)
            Case &H14
                r(6) = Mode
            Case &H15
                ReDim Preserve r(17)
                For i As Integer = 0 To 10
                    r(7 + i) = AscW(SerialNumber.PadRight(11)(i))
                Next
            Case &HD
                Array.Copy(Net(par), 0, r, 9, 4)
            Case &HC
                Net(par) = f.Skip(9).Take(4).ToArray()
                Array.Copy(f, 9, r, 9, 4)
            Case &HA
                Array.Copy(BitConverter.GetBytes(Channels(ch, par)), 0, r, 9, 4)
            Case &H2
                Channels(ch, par) = BitConverter.ToUInt32(f, 9)
                Array.Copy(f, 9, r, 9, 4)
        End Select
        Return r
    End Function
End Class
