' Stand-in for a Modbus TCP server (a PLC or I/O unit) that the ModbusTcp class polls and writes.
' It holds 65536 registers in memory: function 3 and 4 read a block, 33 reads the registers at the
' addresses listed in the request, 6 writes one register and 16 several.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ModbusServerStub
    Implements IDisposable

    Public ReadOnly Registers(65535) As UShort
    Private ReadOnly mListener As TcpListener

    Public Sub New(ByVal ip As String, ByVal port As Integer)
        mListener = New TcpListener(IPAddress.Parse(ip), port)
        mListener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        mListener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        Try
            While True
                Dim c As TcpClient = mListener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function Word(ByVal f As Byte(), ByVal i As Integer) As Integer
        Return f(i) * 256 + f(i + 1)
    End Function

    ''' <summary>
    ''' The reply PDU (function code onward) to one request frame.
    ''' </summary>
    Private Function Answer(ByVal f As Byte()) As List(Of Byte)
        Dim fc As Byte = f(7)
        Dim pdu As New List(Of Byte) From {fc}
        Select Case fc
            ' Functions 3 and 4 both read the one Registers array. The Modbus standard keeps
            ' holding registers and input registers as separate tables.
            Case 3, 4
                ' Nothing checks the address or the quantity. A block that runs past 65535 throws,
                ' which ends Serve and closes the connection, where a Modbus server would answer
                ' with exception code 2.
                Dim count As Integer = Word(f, 10)
                pdu.Add(CByte(count * 2))
                For i As Integer = 0 To count - 1
                    pdu.AddRange({CByte(Registers(Word(f, 8) + i) >> 8), CByte(Registers(Word(f, 8) + i) And 255)})
                Next
            Case 33
                pdu.Add(f(8))
                For i As Integer = 0 To f(8) \ 2 - 1
                    Dim r As UShort = Registers(Word(f, 9 + 2 * i))
                    pdu.AddRange({CByte(r >> 8), CByte(r And 255)})
                Next
            Case 6
                Registers(Word(f, 8)) = CUShort(Word(f, 10))
                pdu.AddRange(f.Skip(8).Take(4))
            Case 16
                For i As Integer = 0 To Word(f, 10) - 1
                    Registers(Word(f, 8) + i) = CUShort(Word(f, 13 + 2 * i))
                Next
                pdu.AddRange(f.Skip(8).Take(4))
            Case Else
                pdu(0) = CByte(fc Or &H80)
                pdu.Add(1)
        End Select
        Return pdu
    End Function

    Private Sub Serve(ByVal c As TcpClient)
        Dim buf As New List(Of Byte)
        Dim chunk(4095) As Byte
        Try
            Dim s As NetworkStream = c.GetStream()
            While True
                Dim n As Integer = s.Read(chunk, 0, chunk.Length)
                If n = 0 Then Exit While
                buf.AddRange(chunk.Take(n))
                While buf.Count >= 6 AndAlso buf.Count >= 6 + buf(4) * 256 + buf(5)
                    Dim len As Integer = 6 + buf(4) * 256 + buf(5)
                    Dim frame As Byte() = buf.Take(len).ToArray()
                    buf.RemoveRange(0, len)
                    Dim pdu As List(Of Byte) = Answer(frame)
                    Dim reply As New List(Of Byte)(frame.Take(4))
                    reply.AddRange({CByte((pdu.Count + 1) >> 8), CByte((pdu.Count + 1) And 255), frame(6)})
                    reply.AddRange(pdu)
                    s.Write(reply.ToArray(), 0, reply.Count)
                End While
            End While
        Catch ex As Exception
        End Try
        c.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Stop()
    End Sub
End Class
