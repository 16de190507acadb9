Imports Xunit
Imports ZWaveStandIn

<Collection("program")>
Public Class StartTests
    Private ReadOnly net As Network

    Public Sub New(ByVal net As Network)
        Me.net = net
    End Sub

    <Fact>
    Public Sub trial_starts_at_first_start_and_its_licence_is_kept()
        Assert.Equal("ZTool - trial, 30 days left", net.Form.Text)
        Assert.True(IO.File.Exists(IO.Path.Combine(Network.DataHome, "ZTool", "licenses.bin")))
        ' Reloading the licences before the checks shows that the trial state and day count come
        ' from the stored file, not only from what the window displayed.
        clsRegister.InitLicenses()
        Assert.Equal(clsRegister.REGISTRATION_MODES.REG_TRIAL, clsRegister.GetRegistrationStatus("ZTool"))
        Assert.Equal(30, clsRegister.DaysLeftOnTrial("ZTool"))
    End Sub

    <Fact>
    Public Sub online_registration_is_refused_and_the_trial_stays()
        ' A nonzero return means the registration failed, and LastErrorString must then carry a
        ' message.
        Assert.NotEqual(0, clsRegister.DoRegisterInternet("ZTool", "12345", "secret", "1.0.0.0"))
        Assert.NotEqual("", clsRegister.LastErrorString)
        Assert.Equal(clsRegister.REGISTRATION_MODES.REG_TRIAL, clsRegister.GetRegistrationStatus("ZTool"))
    End Sub

    <Fact>
    Public Sub a_registration_code_that_does_not_validate_changes_nothing()
        clsRegister.DoRegisterManual("ZTool", "00112233445566778899AABBCCDDEEFF00112233445566778899AABBCCDDEEFF", "12345", "secret")
        Assert.Equal(clsRegister.REGISTRATION_MODES.REG_TRIAL, clsRegister.GetRegistrationStatus("ZTool"))
    End Sub

    <Fact>
    Public Sub connect_from_the_window_shows_the_controller_and_its_nodes()
        Dim status As String = ""
        Dim items As New List(Of String)
        ' The form's controls are read inside the delegate given to net.OnUI and copied into
        ' locals, so the assertions that follow never touch the controls.
        net.OnUI(Sub()
                     status = net.Form.lblStatus.Text
                     items.AddRange(net.Form.lstNodes.Items.Cast(Of String))
                 End Sub)
        Assert.Contains("Nodes: 2", status)
        ' The expected Home ID is the hex of the controller's bytes with the dashes removed, e.g.
        ' bytes 01 02 0A 0B give "01-02-0A-0B", then "01020A0B".
        Assert.Contains("Home ID: " & BitConverter.ToString(net.Main.HomeID).Replace("-", ""), status)
        Assert.Contains("Node ID: 1", status)
        Assert.Contains("Interface version: 5", status)
        Assert.Equal({"Node 2: NODE_TYPE_SWITCH_BINARY, listening", "Node 3: NODE_TYPE_SENSOR_BINARY, not listening"}, items)
    End Sub

    <Fact>
    Public Sub USB_FTDI_and_HID_reach_the_controller()
        For Each type In {ZwaveAPI.ZwaveInterfaceType.COMPORT_USB, ZwaveAPI.ZwaveInterfaceType.USB_HID}
            Dim port As Integer
            Dim standIn As Controller = Network.StartStandIn(5, port)
            Environment.SetEnvironmentVariable("ZWAVE_STANDIN", "127.0.0.1:" & port)
            Dim z As New ZwaveAPI
            Assert.Equal("", z.Init(0, "", type))
            Network.Background(z)
            Assert.Equal(2, z.NumberOfNodes)
            Assert.True(z.IsListening(2))
            Assert.False(z.IsListening(3))
            Assert.Equal(BitConverter.ToString(standIn.HomeID).Replace("-", ""), z.HomeID)
            Assert.Equal(5, z.InterfaceVersion)
            z.ShutDown() ' the FTDI stand-in has one link for the whole process
        Next
        ' The FTDI description ends in a NUL; the lines before it still show.
        Assert.True(net.LogShows("Z-Wave Ethernet, connected to interface ok."))
    End Sub

    <Fact>
    Public Sub Init_reports_an_interface_it_cannot_open()
        ' The port is expected to have no listener, so the Ethernet connection must fail and Init
        ' must return the error text rather than throw.
        Dim port As Integer = Network.FreePort()
        Assert.StartsWith("Cannot connect to Z-Wave Ethernet", New ZwaveAPI().Init(port, "127.0.0.1", ZwaveAPI.ZwaveInterfaceType.BOCA_ETHERNET))
        Assert.StartsWith("Cannot open COM port 5", New ZwaveAPI().Init(5, "", ZwaveAPI.ZwaveInterfaceType.COMPORT_USB))
    End Sub

    ''' <summary>
    ''' The stand-in serves one host at a time, so connecting again works only once the first link
    ''' is closed.
    ''' </summary>
    <Fact>
    Public Sub connecting_again_replaces_the_first_link()
        Dim port As Integer
        Network.StartStandIn(5, port)
        Dim z As ZwaveAPI = Network.Open(New ZwaveAPI, port)
        ' Opening the same object again on the same port must still leave a working link, which
        ' the node count then confirms.
        Network.Open(z, port)
        Assert.Equal(2, z.NumberOfNodes)
    End Sub

    ''' <summary>
    ''' The program itself, under the same display: connected, then Disconnect clicked, and the
    ''' process must end although the receive thread runs on.
    ''' </summary>
    <Fact>
    Public Sub disconnect_ends_the_program()
        Dim port As Integer
        Network.StartStandIn(5, port)
        ' The path is quoted so a base directory with spaces still reaches mono as one argument;
        ' UseShellExecute must be False for EnvironmentVariables to apply.
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZTool.exe") & """") With {.UseShellExecute = False}
        ' The child uses the same data home as the fixture, so it finds the licence file the tests
        ' above checked.
        psi.EnvironmentVariables("XDG_DATA_HOME") = Network.DataHome
        ' Windows already open are recorded first, so the child's window is the one that appears
        ' only afterwards.
        Dim others() As String = Windows()
        Using p As Process = Process.Start(psi)
            Dim wid As String = Nothing
            Dim dt As DateTime = Now.AddSeconds(30)
            ' The window list is polled every half second for up to 30 seconds.
            Do Until wid IsNot Nothing OrElse Now > dt
                Threading.Thread.Sleep(500)
                wid = Windows().Except(others).FirstOrDefault
            Loop
            Xdo("mousemove --window " & wid & " 282 23 click 1 sleep 0.5 type " & port)
            Xdo("mousemove --window " & wid & " 534 23 click 1")
            ' The pause leaves time for the connection to complete before the last click.
            Threading.Thread.Sleep(5000)
            Xdo("mousemove --window " & wid & " 634 23 click 1")
            ' WaitForExit returns False if the process is still running after 20 seconds, which
            ' fails the test.
            Assert.True(p.WaitForExit(20000))
        End Using
    End Sub

    Private Shared Function Windows() As String()
        ' xdotool prints one window ID per line for visible windows whose title matches the
        ' pattern ^ZTool; RemoveEmptyEntries drops the empty entry left by the trailing newline.
        Return Xdo("search --onlyvisible --name ^ZTool").Split(New Char() {CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Xdo(ByVal args As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' All output is read before WaitForExit, so a full output pipe cannot block the child
            ' while this side waits for it to exit.
            Dim s As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return s
        End Using
    End Function
End Class
