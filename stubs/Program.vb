' Starts one stand-in device from the command line and keeps it running until the process ends:
'   DeviceStubs gateway ip=127.0.0.1 mode=2 sn=GW123456789
'   DeviceStubs canet ip=127.0.0.2 mode=2 sn=CN123456789
'   DeviceStubs modbus-server ip=127.0.0.3 port=5020
'   DeviceStubs canrec com=1 dir=src/bin/Debug/net48 mode=2 ver=301 type=CANREC2 sn=123456789
Imports System.Threading

Module Program
    Function Setting(ByVal args As String(), ByVal key As String, ByVal def As String) As String
        For Each a As String In args
            If a.StartsWith(key & "=") Then Return a.Substring(key.Length + 1)
        Next
        Return def
    End Function

    Sub Main(ByVal args As String())
        Dim ip As String = Setting(args, "ip", "127.0.0.1")
        Dim mode As Byte = CByte(Setting(args, "mode", "2"))
        Dim sn As String = Setting(args, "sn", "SN000000001")
        Select Case If(args.Length > 0, args(0), "")
            Case "gateway"
                Dim d As New ModbusGatewayStub(ip, mode, sn)
            Case "canet"
                Dim d As New CanetStub(ip, mode, sn)
            Case "modbus-server"
                Dim d As New ModbusServerStub(ip, CInt(Setting(args, "port", "502")))
            Case "canrec"
                Dim d As New CanrecStub(CInt(Setting(args, "com", "1")), Setting(args, "dir", "."), mode, CInt(Setting(args, "ver", "301")), Setting(args, "type", "CANREC2"), Setting(args, "sn", "123456789"))
            Case Else
                Console.Error.WriteLine("usage: DeviceStubs gateway|canet [ip=..] [mode=1|2] [sn=..] | modbus-server [ip=..] [port=502] | canrec [com=1] [dir=.] [mode=1|2] [ver=301|303|304] [type=..] [sn=..]")
                Return
        End Select
        Console.WriteLine(args(0) & " stand-in ready")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
