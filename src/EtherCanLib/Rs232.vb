Imports System.IO.Ports

Namespace EtherCanLib

    ''' <summary>
    ''' Serial port COM&lt;Port&gt; with the settings frmModbusRtu uses, over System.IO.Ports.SerialPort.
    ''' </summary>
    Public Class Rs232

        ''' <summary>
        ''' Each member takes its value from the matching StopBits member, so Open can cast StopBit
        ''' straight to StopBits. Only one stop bit can be chosen.
        ''' </summary>
        Public Enum DataStopBit
            StopBit_1 = StopBits.One
        End Enum

        ''' <summary>
        ''' The members carry the System.IO.Ports.Parity values so that Open can cast across. Only
        ''' no parity and even parity are offered.
        ''' </summary>
        Public Enum DataParity
            Parity_None = System.IO.Ports.Parity.None
            Parity_Even = System.IO.Ports.Parity.Even
        End Enum

        ''' <summary>
        ''' PurgeBuffer clears the output buffer only for TxClear and the input buffer for any other
        ''' value.
        ''' </summary>
        Public Enum PurgeBuffers
            RXClear
            TxClear
        End Enum

        ''' <summary>
        ''' Holds Nothing until Open and again after Close. Dtr, Rts, Read, Write and PurgeBuffer
        ''' use it without a check, so Open must run before any of them.
        ''' </summary>
        Private mSerial As SerialPort

        Public Property Port As Integer = 1
        Public Property BaudRate As Integer = 9600
        Public Property DataBit As Integer = 8
        Public Property StopBit As DataStopBit = DataStopBit.StopBit_1
        Public Property Parity As DataParity = DataParity.Parity_None
        ''' <summary>
        ''' Milliseconds that Read waits for data.
        ''' </summary>
        Public Property Timeout As Integer = 50
        ''' <summary>
        ''' The bytes taken by the last Read.
        ''' </summary>
        Public Property InputStream As Byte() = New Byte() {}

        Public Sub Open()
            ' Closing first lets Open be called again after the settings change. The settings are
            ' read only here, so Port 3 gives "COM3" at the next Open and not before.
            Close()
            mSerial = New SerialPort("COM" & Port, BaudRate, CType(Parity, System.IO.Ports.Parity), DataBit, CType(StopBit, StopBits))
            mSerial.ReadTimeout = Timeout
            ' The write timeout is ten times the read timeout, so the default 50 gives 500 ms.
            mSerial.WriteTimeout = Timeout * 10
            mSerial.Open()
        End Sub

        Public Sub Close()
            If mSerial IsNot Nothing Then
                mSerial.Close()
                mSerial = Nothing
            End If
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return mSerial IsNot Nothing AndAlso mSerial.IsOpen
            End Get
        End Property

        Public WriteOnly Property Dtr As Boolean
            Set(ByVal value As Boolean)
                mSerial.DtrEnable = value
            End Set
        End Property

        Public WriteOnly Property Rts As Boolean
            Set(ByVal value As Boolean)
                mSerial.RtsEnable = value
            End Set
        End Property

        ''' <summary>
        ''' Waits up to Timeout for n bytes, leaves those that came in InputStream and returns their count.
        ''' </summary>
        Public Function Read(ByVal n As Integer) As Integer
            Dim buf(n - 1) As Byte
            Dim count As Integer = 0
            ' SerialPort.Read throws TimeoutException when nothing arrives within ReadTimeout, and
            ' the empty Catch turns that into a short count. The limit applies to each Read call,
            ' so bytes that trickle in can stretch the total wait past Timeout. For example, with
            ' n = 8, if 5 bytes arrive and then nothing, the function returns 5.
            Try
                While count < n
                    count += mSerial.Read(buf, count, n - count)
                End While
            Catch ex As Exception
            End Try
            ' When nothing arrived, count is 0 and buf(-1) leaves an empty array, so InputStream
            ' is never Nothing after a Read.
            ReDim Preserve buf(count - 1)
            InputStream = buf
            Return count
        End Function

        Public Sub Write(ByVal data As Byte())
            mSerial.Write(data, 0, data.Length)
        End Sub

        Public Sub PurgeBuffer(ByVal mode As PurgeBuffers)
            If mode = PurgeBuffers.TxClear Then
                mSerial.DiscardOutBuffer()
            Else
                mSerial.DiscardInBuffer()
            End If
        End Sub
    End Class
End Namespace
