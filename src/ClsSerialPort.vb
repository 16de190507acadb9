Imports System.IO.Ports
''' <summary>
''' The serial port that ZwaveAPI's COM path opens: COM port numbers and read timeouts over
''' System.IO.Ports.SerialPort, reading into RBuffer without blocking.
''' </summary>
Public Class ClsSerialPort
    ''' <summary>
    ''' This enum and StopBitsValues take their values from IO.Ports, so the Parity and StopBits
    ''' properties pass values across unchanged.
    ''' </summary>
    Public Enum DataParity
        Parity_None = IO.Ports.Parity.None
    End Enum
    Public Enum StopBitsValues
        OneStopBit = IO.Ports.StopBits.One
    End Enum

    Private sp As New SerialPort
    ''' <summary>
    ''' Only the number is kept here: Open turns 3 into the port name "COM3".
    ''' </summary>
    Public Port As Integer
    Public ReadIntervalTimeout As Integer
    ''' <summary>
    ''' Open copies this into the port's ReadTimeout in milliseconds, so it must be set before Open;
    ''' a later change does not reach an open port.
    ''' </summary>
    Public ReadTotalTimeoutConstant As Integer
    Public ReadTotalTimeoutMultiplier As Integer
    ' Mono's SerialPort throws from these two setters, so they are kept here.
    Public ReceivedBytesThreshold As Integer
    Public DiscardNull As Boolean
    ''' <summary>
    ''' Each ReadData that finds bytes replaces this with a new array exactly as long as the bytes
    ''' asked for; a call that returns 0 leaves the last one in place.
    ''' </summary>
    Public RBuffer() As Byte

    Public Property BaudRate As Integer
        Get
            Return sp.BaudRate
        End Get
        Set(value As Integer)
            sp.BaudRate = value
        End Set
    End Property
    Public Property Parity As DataParity
        Get
            Return sp.Parity
        End Get
        Set(value As DataParity)
            sp.Parity = value
        End Set
    End Property
    Public Property DataBits As Integer
        Get
            Return sp.DataBits
        End Get
        Set(value As Integer)
            sp.DataBits = value
        End Set
    End Property
    Public Property StopBits As StopBitsValues
        Get
            Return sp.StopBits
        End Get
        Set(value As StopBitsValues)
            sp.StopBits = value
        End Set
    End Property
    Public Property Encoding As System.Text.Encoding
        Get
            Return sp.Encoding
        End Get
        Set(value As System.Text.Encoding)
            sp.Encoding = value
        End Set
    End Property
    Public Property RtsEnable As Boolean
        Get
            Return sp.RtsEnable
        End Get
        Set(value As Boolean)
            sp.RtsEnable = value
        End Set
    End Property
    Public Property DtrEnable As Boolean
        Get
            Return sp.DtrEnable
        End Get
        Set(value As Boolean)
            sp.DtrEnable = value
        End Set
    End Property
    Public Property Handshake As Handshake
        Get
            Return sp.Handshake
        End Get
        Set(value As Handshake)
            sp.Handshake = value
        End Set
    End Property
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return sp.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' Setting PortName on an open SerialPort throws, so calling this while IsOpen is true fails.
    ''' </summary>
    Public Sub Open()
        sp.PortName = "COM" & Port
        sp.ReadTimeout = ReadTotalTimeoutConstant
        sp.Open()
    End Sub
    Public Sub Close()
        sp.Close()
    End Sub
    Public Sub Write(ByVal buf() As Byte, ByVal offset As Integer, ByVal count As Integer)
        sp.Write(buf, offset, count)
    End Sub

    ''' <summary>
    ''' Reads what has arrived, at most max bytes, into RBuffer and returns the count; 0 when
    ''' nothing is waiting.
    ''' </summary>
    Public Function ReadData(ByVal max As Integer) As Integer
        ' With 10 bytes waiting and max 4, n is 4 and the other 6 stay for the next call; max 0
        ' returns 0 at once.
        Dim n As Integer = Math.Min(sp.BytesToRead, max)
        If n = 0 Then Return 0
        ReDim RBuffer(n - 1)
        ' Read can return fewer than n, so the returned count, not RBuffer.Length, tells how many
        ' bytes are valid.
        Return sp.Read(RBuffer, 0, n)
    End Function
End Class
