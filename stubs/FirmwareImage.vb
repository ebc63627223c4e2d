' Stand-in helper, not a device of its own: the firmware a device stand-in receives with the
' update frames 0A 01 (start), 0A 02 offLo offHi n data (a chunk) and 0A 03 totLo totHi (the end,
' answered 0A 03 when the total matches what arrived, 8A 03 otherwise), and the 0A 04 answer that
' carries the serial number in bytes 5-15.
Public Class FirmwareImage
    Private mBytes(65535) As Byte
    Private mLength As Integer

    ''' <summary>
    ''' The bytes loaded by the last update, in offset order.
    ''' </summary>
    Public ReadOnly Property Bytes As Byte()
        Get
            Dim b(mLength - 1) As Byte
            Array.Copy(mBytes, b, mLength)
            Return b
        End Get
    End Property

    Public Shared Function SerialNumberAnswer(ByVal sn As String) As Byte()
        Dim r As New List(Of Byte) From {&HA, 4, 0, 0, 0}
        r.AddRange(sn.PadRight(11).Take(11).Select(Function(c) CByte(AscW(c))))
        Return r.ToArray()
    End Function

    ''' <summary>
    ''' The answer to 0A 01 or 0A 03; Nothing for a chunk.
    ''' </summary>
    Public Function Answer(ByVal f As Byte()) As Byte()
        Select Case f(1)
            Case 1
                mLength = 0
                Return {&HA, 1, 0, 0, 0, 0, 0, 0, 0, 0}
            Case 2
                Dim offset As Integer = f(2) + f(3) * 256
                Array.Copy(f, 5, mBytes, offset, f(4))
                mLength = Math.Max(mLength, offset + f(4))
            Case 3
                Dim ok As Boolean = f(2) + f(3) * 256 = mLength
                Return {If(ok, &HA, &H8A), 3, f(2), f(3), 0, 0, 0, 0, 0, 0}
        End Select
        Return Nothing
    End Function
End Class
