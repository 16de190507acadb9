' Stand-in for the USB HID driver library (USBHID.HIDAccess) that ZwaveAPI's USB HID path uses.
' There is no USB stick here: it reaches the Z-Wave controller stand-in over loopback TCP at the
' host:port given in the environment variable ZWAVE_STANDIN.
Imports System.Net.Sockets
Namespace USBHID
    Public Class HIDAccess
        Public RcvBuffer(63) As Byte
        Private client As TcpClient

        ''' <summary>
        ''' Opens the link to the controller stand-in; throws when ZWAVE_STANDIN is unset or
        ''' nothing answers there. Also used by the FTDI stand-in.
        ''' </summary>
        Friend Shared Function ConnectStandIn() As TcpClient
            Dim addr() As String = Environment.GetEnvironmentVariable("ZWAVE_STANDIN").Split(":"c)
            Return New TcpClient(addr(0), CInt(addr(1)))
        End Function

        Public Sub Connect()
            client = ConnectStandIn()
        End Sub

        ''' <summary>
        ''' Puts the bytes that have arrived, at most 62, in RcvBuffer from offset 2 and returns
        ''' their count; 0 when nothing is waiting.
        ''' </summary>
        Public Function ReadData() As Integer
            If client.Available = 0 Then Return 0
            Return client.GetStream().Read(RcvBuffer, 2, Math.Min(client.Available, 62))
        End Function

        Public Sub WriteData(ByVal buf() As Byte, ByVal count As Integer)
            client.GetStream().Write(buf, 0, count)
        End Sub
    End Class
End Namespace
