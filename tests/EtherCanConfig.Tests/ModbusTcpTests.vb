Imports System.Reflection
Imports System.Threading

''' <summary>
''' Job 21: ModbusTcp polls register blocks and writes queued values against the Modbus TCP
''' stand-in server at 127.0.0.3.
''' </summary>
Public Class ModbusTcpTests
    Private Const Ip As String = "127.0.0.3"
    Private Const Port As Integer = 5020

    ''' <summary>
    ''' Close ends the polling thread.
    ''' </summary>
    Private Shared Sub StopPolling(ByVal m As ModbusTcp)
        m.Close()
        Assert.True(CType(GetType(ModbusTcp).GetField("runThread", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(m), Thread).Join(10000))
    End Sub

    <Fact>
    Public Sub PollsBlocksAndWritesQueuedValues()
        Using s As New ModbusServerStub(Ip, Port)
            s.Registers(100) = 300
            s.Registers(101) = 7
            s.Registers(200) = 42
            s.Registers(250) = 9
            Dim m As New ModbusTcp(Ip, Port, True)
            m.AddMapTable(True, 3, 100, 2, {0, 0, 0}, {0, 1, 2})
            m.AddMapTable(True, 33, 0, 2, {0, 250, 200}, {0, 11, 12})
            m.StartUSR()
            Try
                Assert.True(SpinWait.SpinUntil(Function() If(m.InputValue, "").Contains("12,42;"), 10000))
                Assert.StartsWith("1,300;2,7;11,9;12,42;", m.InputValue)
                m.SendStr = "10,5;11,6;12,7;20,1;"
                Assert.True(SpinWait.SpinUntil(Function() s.Registers(20) = 1, 10000))
                Assert.Equal(New UShort() {5, 6, 7}, s.Registers.Skip(10).Take(3))
                Assert.Equal("", m.mFault)
            Finally
                StopPolling(m)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub NoServerIsReportedInMFault()
        Dim m As New ModbusTcp(Ip, Port + 1, True)
        m.StartUSR()
        Try
            Assert.True(SpinWait.SpinUntil(Function() m.mFault <> "", 10000))
            Assert.Equal("Connect:Tcp Create Connect Fault" & Ip, m.mFault)
        Finally
            StopPolling(m)
        End Try
    End Sub
End Class
