Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit
Imports ZWaveStandIn

''' <summary>
''' The program as it runs: FrmMain on its own UI thread (licence check, util.gZwave, the log),
''' connected through its Connect button to a controller stand-in over Ethernet.
''' </summary>
Public Class Network
    Public Shared ReadOnly DataHome As String = IO.Path.Combine(IO.Path.GetTempPath(), "ztool-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly Form As FrmMain
    Public ReadOnly Main As Controller

    Public Sub New()
        ' The licence file lives under LocalApplicationData: a machine of its own.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", DataHome)
        Dim port As Integer
        Main = StartStandIn(5, port)
        Dim created As New ManualResetEvent(False)
        Dim f As FrmMain = Nothing
        Dim ui As New Thread(Sub()
                                 f = New FrmMain
                                 AddHandler f.Shown, Sub() created.Set()
                                 Application.Run(f)
                             End Sub) With {.IsBackground = True}
        ui.Start()
        created.WaitOne(30000)
        Form = f
        OnUI(Sub()
                 Form.txtPort.Text = port.ToString
                 Form.btnConnect.PerformClick()
             End Sub)
        Background(zwave1)
    End Sub

    Public Sub OnUI(ByVal a As Action)
        Form.Invoke(a)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Shared Function StartStandIn(ByVal version As Byte, ByRef port As Integer) As Controller
        port = FreePort()
        Return New Controller(port, version)
    End Function

    ''' <summary>
    ''' A ZwaveAPI of its own on a stand-in of its own, for jobs that change the network.
    ''' </summary>
    Public Shared Function Connect(ByVal version As Byte, ByRef standIn As Controller) As ZwaveAPI
        Dim port As Integer
        standIn = StartStandIn(version, port)
        Return Open(New ZwaveAPI, port)
    End Function

    ''' <summary>
    ''' Connects z over Ethernet to the port, as the Connect button does.
    ''' </summary>
    Public Shared Function Open(ByVal z As ZwaveAPI, ByVal port As Integer) As ZwaveAPI
        Assert.Equal("", z.Init(port, "127.0.0.1", ZwaveAPI.ZwaveInterfaceType.BOCA_ETHERNET))
        Background(z)
        Return z
    End Function

    ''' <summary>
    ''' The receive thread never ends by itself; this lets the test run end.
    ''' </summary>
    Public Shared Sub Background(ByVal z As ZwaveAPI)
        CType(GetType(ZwaveAPI).GetField("RThread", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(z), Thread).IsBackground = True
    End Sub

    Public Function Log() As String
        Dim s As String = ""
        OnUI(Sub() s = Form.txtLog.Text)
        Return s
    End Function

    ''' <summary>
    ''' Waits up to the given seconds for the log to hold the text.
    ''' </summary>
    Public Function LogShows(ByVal text As String, Optional ByVal seconds As Integer = 10) As Boolean
        Dim dt As DateTime = Now.AddSeconds(seconds)
        Do Until Log().Contains(text) OrElse Now > dt
            Thread.Sleep(100)
        Loop
        Return Log().Contains(text)
    End Function

    Public Shared Sub WaitUntil(ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 30)
        Dim dt As DateTime = Now.AddSeconds(seconds)
        Do Until done() OrElse Now > dt
            util.wait(0.1)
        Loop
        Assert.True(done())
    End Sub
End Class

''' <summary>
''' A loopback link between ZwaveAPI and a stand-in of its own. While Refuse is set it answers the
''' host's frames with NAK itself; while Hold is set it keeps the stand-in's bytes, and Release
''' hands them on in one write.
''' </summary>
Public Class Link
    Public Refuse, Hold As Boolean
    Public ReadOnly Port As Integer
    Private host, device As NetworkStream
    Private ReadOnly held As New IO.MemoryStream

    Public Sub New()
        Dim standInPort As Integer
        Network.StartStandIn(5, standInPort)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(Sub()
                                host = l.AcceptTcpClient().GetStream()
                                l.Stop()
                                device = New TcpClient("127.0.0.1", standInPort).GetStream()
                                Dim t2 As New Thread(AddressOf FromDevice) With {.IsBackground = True}
                                t2.Start()
                                FromHost()
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub FromHost()
        Try
            Do
                Dim b As Byte = CByte(host.ReadByte())
                If b = &H1 AndAlso Refuse Then
                    For i = 1 To host.ReadByte()
                        host.ReadByte()
                    Next
                    ToHost({&H15}, 1)
                Else
                    device.WriteByte(b)
                End If
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FromDevice()
        Dim buf(1023) As Byte
        Try
            Do
                Dim n As Integer = device.Read(buf, 0, buf.Length)
                If n = 0 Then Return
                ToHost(buf, n)
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ToHost(ByVal buf() As Byte, ByVal n As Integer)
        SyncLock held
            If Hold Then held.Write(buf, 0, n) Else host.Write(buf, 0, n)
        End SyncLock
    End Sub

    Public Sub Release()
        SyncLock held
            Hold = False
            host.Write(held.ToArray(), 0, CInt(held.Length))
        End SyncLock
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of Network)
End Class
