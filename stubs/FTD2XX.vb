' Stand-in for FTDI's D2XX driver (the FT_ functions that ZwaveAPI's USB path for port 0 calls).
' There is no USB stick here: it shows one device, "Z-Wave stand-in", while the environment
' variable ZWAVE_STANDIN names the host:port of the Z-Wave controller stand-in, and none when it
' is unset; that device's bytes travel over loopback TCP to the stand-in.
Imports System.Net.Sockets
Module FTD2XX
    Public Const FT_OK As Integer = 0
    Public Const FT_DEVICE_NOT_OPENED As Integer = 3
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2

    Public FT_Status As Integer
    Public FT_Handle As Integer = -1
    Public FT_Device_Count As Integer
    Public FT_Description As String
    Public FT_RxQ_Bytes As Integer
    Public FT_In_Buffer(1023) As Byte

    Private ftClient As TcpClient

    Public Function FT_GetNumberOfDevices(ByRef count As Integer, ByVal buf As String, ByVal flags As Integer) As Integer
        count = If(Environment.GetEnvironmentVariable("ZWAVE_STANDIN") Is Nothing, 0, 1)
        Return FT_OK
    End Function

    Public Function FT_GetDeviceString(ByVal index As Integer, ByRef description As String, ByVal flags As Integer) As Integer
        If index <> 0 Then Return FT_DEVICE_NOT_OPENED
        description = "Z-Wave stand-in" & vbNullChar
        Return FT_OK
    End Function

    Public Function FT_OpenByIndex(ByVal index As Integer, ByRef handle As Integer) As Integer
        Try
            If index <> 0 Then Return FT_DEVICE_NOT_OPENED
            ftClient = USBHID.HIDAccess.ConnectStandIn()
            handle = 1
            Return FT_OK
        Catch ex As Exception
            Return FT_DEVICE_NOT_OPENED
        End Try
    End Function

    Public Function FT_Close(ByVal handle As Integer) As Integer
        If ftClient Is Nothing Then Return FT_DEVICE_NOT_OPENED
        ftClient.Close()
        ftClient = Nothing
        Return FT_OK
    End Function

    ' The line settings mean nothing on the loopback link.
    Public Function FT_ResetDevice(ByVal handle As Integer) As Integer
        Return FT_OK
    End Function
    ''' <summary>
    ''' Does nothing with the mask; the D2XX FT_Purge empties the receive and transmit buffers that
    ''' the mask names.
    ''' </summary>
    Public Function FT_Purge(ByVal handle As Integer, ByVal mask As Integer) As Integer
        Return FT_OK
    End Function
    Public Function FT_SetBaudRate(ByVal handle As Integer, ByVal baud As Integer) As Integer
        Return FT_OK
    End Function
    Public Function FT_SetDataCharacteristics(ByVal handle As Integer, ByVal wordLength As Byte, ByVal stopBits As Byte, ByVal parity As Byte) As Integer
        Return FT_OK
    End Function
    Public Function FT_SetFlowControl(ByVal handle As Integer, ByVal flow As Short, ByVal xon As Byte, ByVal xoff As Byte) As Integer
        Return FT_OK
    End Function
    Public Function FT_SetRts(ByVal handle As Integer) As Integer
        Return FT_OK
    End Function
    Public Function FT_SetDtr(ByVal handle As Integer) As Integer
        Return FT_OK
    End Function
    Public Function FT_SetTimeouts(ByVal handle As Integer, ByVal readTimeout As Integer, ByVal writeTimeout As Integer) As Integer
        Return FT_OK
    End Function

    Public Function FT_GetQueueStatus(ByVal handle As Integer, ByRef rxBytes As Integer) As Integer
        ' The count is capped at 1024, the length of FT_In_Buffer, while the D2XX call reports the
        ' whole receive queue.
        rxBytes = Math.Min(ftClient.Available, FT_In_Buffer.Length)
        Return FT_OK
    End Function

    Public Function FT_Read_Bytes(ByVal handle As Integer, ByVal buf() As Byte, ByVal count As Integer, ByRef read As Integer) As Integer
        read = ftClient.GetStream().Read(buf, 0, count)
        Return FT_OK
    End Function

    Public Function FT_Write_Bytes(ByVal handle As Integer, ByVal buf() As Byte, ByVal count As Integer, ByRef written As Integer) As Integer
        ftClient.GetStream().Write(buf, 0, count)
        written = count
        Return FT_OK
    End Function
End Module
