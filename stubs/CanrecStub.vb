' Stand-in for the CANREC CAN recorder that frmModbusRtu configures over a serial port. It holds a
' pseudo-terminal whose slave is linked as COMn in a directory (the program opens "COMn" there;
' Mono needs stubs/ptyshim.so preloaded for that). It answers from its own state: its mode, kind,
' hardware version, model type and serial number (settings), its clock as last set with "NT=...",
' the configuration block last written to it (26 bytes for version 301, 128 for 303 and 304) and
' the firmware it was sent. Its 01 ... 1B frames carry a CRC16 (high byte first) and end in 1B.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class CanrecStub
    Implements IDisposable

    Public Mode As Byte
    Public Kind As Byte = 1
    Public Version As Integer
    Public ModelType As String
    ''' <summary>
    ''' Nine characters; the 0A 04 answer carries them behind "GC".
    ''' </summary>
    Public SerialNumber As String
    Public Config As Byte()
    ''' <summary>
    ''' While set, the device answers nothing.
    ''' </summary>
    Public Mute As Boolean
    Public ReadOnly Firmware As New FirmwareImage
    Private mClockOffset As TimeSpan
    Private ReadOnly mLink As String
    Private ReadOnly mMaster As Integer
    Private ReadOnly mSlave As Integer
    Private mStop As Boolean

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PollFd
        Public fd As Integer
        Public events As Short
        Public revents As Short
    End Structure

    <DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function close(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function read(ByVal fd As Integer, ByVal buf As Byte(), ByVal n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(ByVal fd As Integer, ByVal buf As Byte(), ByVal n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function tcgetattr(ByVal fd As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Shared Sub cfmakeraw(ByVal termios As Byte())
    End Sub
    <DllImport("libc")> Private Shared Function tcsetattr(ByVal fd As Integer, ByVal act As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Shared Function poll(ByRef fds As PollFd, ByVal n As UInteger, ByVal timeout As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function symlink(ByVal target As String, ByVal link As String) As Integer
    End Function

    Public Sub New(ByVal com As Integer, ByVal dir As String, ByVal mode As Byte, ByVal version As Integer, ByVal modelType As String, ByVal sn As String)
        Me.Mode = mode
        Me.Version = version
        Me.ModelType = modelType
        SerialNumber = sn
        If version = 301 Then
            Config = {1, 1, 1, 1, 1, 2, 2, 2, 1, 1, 1, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, &HAA, &H55}
        Else
            Config = New Byte(127) {}
            Config(31) = 1
            Config(32) = &H23 : Config(33) = 1 : Config(35) = &H40
            Config(36) = &HFF : Config(37) = 1 : Config(39) = &H40
        End If
        mMaster = posix_openpt(2 Or &H100)
        grantpt(mMaster)
        unlockpt(mMaster)
        Dim slavePath As String = Marshal.PtrToStringAnsi(ptsname(mMaster))
        mSlave = open(slavePath, 2 Or &H100)
        Dim termios(127) As Byte
        tcgetattr(mSlave, termios)
        cfmakeraw(termios)
        tcsetattr(mSlave, 0, termios)
        mLink = Path.Combine(dir, "COM" & com)
        File.Delete(mLink)
        symlink(slavePath, mLink)
        Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Clock As DateTime
        Get
            Return DateTime.Now + mClockOffset
        End Get
    End Property

    Public Shared Function Crc16(ByVal data As IList(Of Byte), ByVal count As Integer) As Integer
        Dim crc As Integer = &HFFFF
        For i As Integer = 0 To count - 1
            crc = crc Xor data(i)
            For b As Integer = 1 To 8
                crc = If((crc And 1) = 1, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function

    ''' <summary>
    ''' 01 fn payload crcHi crcLo 1B.
    ''' </summary>
    Private Shared Function Page(ByVal fn As Byte, ByVal payload As IEnumerable(Of Byte)) As Byte()
        Dim f As New List(Of Byte) From {1, fn}
        f.AddRange(payload)
        Dim crc As Integer = Crc16(f, f.Count)
        f.AddRange({CByte(crc >> 8), CByte(crc And 255), &H1B})
        Return f.ToArray()
    End Function

    Private Function FrameLength(ByVal buf As List(Of Byte)) As Integer
        Select Case buf(0)
            Case &HA, 1
                If buf.Count < 2 Then Return 0
                If buf(0) = &HA Then Return If(buf(1) = 2, 133, 10)
                Return If(buf(1) = 6, Config.Length + 5, 7)
            Case &H10
                Return 13
            Case AscW("N"c)
                Return buf.IndexOf(&HA) + 1
        End Select
        Return -1
    End Function

    Private Function Answer(ByVal f As Byte()) As Byte()
        Select Case f(0)
            Case &H10
                Dim r(12) As Byte
                Array.Copy(f, r, 6)
                r(6) = If(f(5) = &H14, Mode, If(f(5) = &H15, Kind, CByte(0)))
                Return r
            Case &HA
                Return FirmwareAnswer(f)
            Case 1
                If Crc16(f, f.Length - 3) <> f(f.Length - 3) * 256 + f(f.Length - 2) Then Return Nothing
                Select Case f(1)
                    Case 2
                        Dim t As DateTime = Clock
                        Dim info As New List(Of Byte) From {CByte(Version >> 8), CByte(Version And 255)}
                        info.AddRange(ModelType.PadRight(7).Take(7).Select(Function(c) CByte(AscW(c))))
                        info.AddRange(SerialNumber.PadRight(9).Take(9).Select(Function(c) CByte(AscW(c))))
                        info.AddRange({CByte(t.Year Mod 100), CByte(t.Month), CByte(t.Day), CByte(t.Hour), CByte(t.Minute), CByte(t.Second)})
                        Return Page(&H12, info)
                    Case 3
                        Return Page(&H13, Config)
                    Case 6
                        Config = f.Skip(2).Take(Config.Length).ToArray()
                        Return Page(&H16, Config)
                End Select
            Case AscW("N"c)
                Dim text As String = New String(f.Select(Function(b) ChrW(b)).ToArray())
                Dim t As DateTime
                If text.StartsWith("NT=") AndAlso DateTime.TryParseExact(text.Substring(3, 14), "yyyyMMddHHmmss", Nothing, Globalization.DateTimeStyles.None, t) Then
                    mClockOffset = t - DateTime.Now
                    Return {AscW("N"c), AscW("T"c), AscW("O"c), AscW("K"c), 0, &HD, &HA}
                End If
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' A firmware chunk 0A 02 addrLo addrHi n + 128 bytes is answered with itself.
    ''' </summary>
    Private Function FirmwareAnswer(ByVal f As Byte()) As Byte()
        If f(1) = 4 Then Return FirmwareImage.SerialNumberAnswer("GC" & SerialNumber)
        Dim r As Byte() = Firmware.Answer(f)
        Return If(f(1) = 2, f, r)
    End Function

    Private Sub Serve()
        Dim buf As New List(Of Byte)
        Dim chunk(4095) As Byte
        Dim p As New PollFd With {.fd = mMaster, .events = 1}
        While Not mStop
            If poll(p, 1, 100) <= 0 Then Continue While
            Dim n As Integer = read(mMaster, chunk, New IntPtr(chunk.Length)).ToInt32()
            If n <= 0 Then
                Thread.Sleep(10)
                Continue While
            End If
            buf.AddRange(chunk.Take(n))
            While buf.Count > 0
                Dim len As Integer = FrameLength(buf)
                If len = 0 OrElse buf.Count < len Then Exit While
                If len < 0 Then
                    buf.RemoveAt(0)
                    Continue While
                End If
                Dim frame As Byte() = buf.Take(len).ToArray()
                buf.RemoveRange(0, len)
                Dim reply As Byte() = If(Mute, Nothing, Answer(frame))
                If reply IsNot Nothing Then
                    Thread.Sleep(10)
                    write(mMaster, reply, New IntPtr(reply.Length))
                End If
            End While
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mStop = True
        Thread.Sleep(150)
        File.Delete(mLink)
        close(mSlave)
        close(mMaster)
    End Sub
End Class
