Imports Xunit
Imports ZWaveStandIn

''' <summary>
''' Reports that nodes send, typed into the stand-in as "NODE HEX ...", reach FrmMain as
''' util.gZwave and show in the window's log.
''' </summary>
<Collection("program")>
Public Class ReportTests
    Private ReadOnly net As Network

    Public Sub New(ByVal net As Network)
        Me.net = net
    End Sub

    <Fact>
    Public Sub reports_from_nodes_are_logged_and_answered()
        ' Each key is the sending node, then the command class, the command and its parameters in
        ' hex; for example 63 gives level 99 and 5A gives 90. The last key is a multi-command
        ' frame that carries two commands, a battery report of 11 and a binary sensor report of
        ' 00.
        Dim reports As New Dictionary(Of String, String) From {
            {"2 20 01 63", "Node 2 COMMAND_CLASS_BASIC level 99"},
            {"2 25 03 FF", "Node 2 COMMAND_CLASS_BASIC level 255"},
            {"3 30 03 FF", "Node 3 COMMAND_CLASS_SENSOR_BINARY level 255"},
            {"3 80 03 5A", "Node 3 COMMAND_CLASS_BATTERY level 90"},
            {"3 71 05 07", "Node 3 COMMAND_CLASS_ALARM level 7"},
            {"3 84 07", "Node 3 woke up"},
            {"2 2B 01 05", "Node 2 COMMAND_CLASS_SCENE_ACTIVATION level 0 instance 5"},
            {"2 2C 01 04 30", "Node 2 COMMAND_CLASS_SCENE_ACTUATOR_CONF level 48 instance 4"},
            {"2 2C 02 04", "Node 2 asks for scene 4, level 48"},
            {"3 8F 01 02 03 80 03 11 03 30 03 00", "Node 3 COMMAND_CLASS_SENSOR_BINARY level 0"}}
        ' The reports go one at a time, each waited for before the next, with the expected text as
        ' the failure message.
        For Each r In reports
            net.Main.Report(r.Key)
            Assert.True(net.LogShows(r.Value), r.Value)
        Next
        ' 17 is the battery level from the first command inside the multi-command frame, which the
        ' loop never checks.
        Assert.True(net.LogShows("Node 3 COMMAND_CLASS_BATTERY level 17"))

        ' A hail asks the node for its level.
        net.Main.Nodes(2).Level = 33
        net.Main.Report("2 82 01")
        Assert.True(net.LogShows("Node 2 COMMAND_CLASS_HAIL asks to be polled"))
        Assert.True(net.LogShows("Node 2 COMMAND_CLASS_BASIC level 33"))
    End Sub

    <Fact>
    Public Sub manufacturer_reports_are_logged_from_an_interface_of_version_2()
        Dim standIn As Controller = Nothing
        Network.Connect(2, standIn)
        standIn.Report("2 72 05 00 1E 00 02 00 03")
        ' Each two-byte field is printed as four hex digits: 00 1E becomes 001E.
        Assert.True(net.LogShows("Node 2 manufacturer 001E, product type 0002, product ID 0003"))
    End Sub

    ''' <summary>
    ''' A Basic Get is answered from a pool thread: the receive thread goes on with the next
    ''' report at once instead of waiting out its own send.
    ''' </summary>
    <Fact>
    Public Sub a_basic_get_is_answered_without_holding_the_receive_thread()
        net.Main.Report("2 20 02")
        ' The sensor report (77 = 119) follows the Get at once and must be logged within 5
        ' seconds.
        net.Main.Report("2 30 03 77")
        Assert.True(net.LogShows("Node 2 COMMAND_CLASS_SENSOR_BINARY level 119", 5))
        Threading.Thread.Sleep(1000) ' lets the answer finish before the next test sends
    End Sub

    <Fact>
    Public Sub remote_replication_records_are_collected_and_the_setting_saved()
        Try
            ' DeleteSetting throws ArgumentException when the key does not exist; the setting is
            ' cleared so that the last assertion shows this run wrote it.
            DeleteSetting("AutoHome", "Settings", "CooperRemotePresent")
        Catch ex As ArgumentException
        End Try
        ' The padded 16-character name as space-separated hex pairs, to be spliced into the
        ' reports below.
        Dim name As String = String.Join(" ", Text.Encoding.ASCII.GetBytes("Kitchen light   ").Select(Function(b) b.ToString("X2")))
        ' The records come between two frames that start A5 C7 06. They give a device on node 2,
        ' scene 5, a scene device with value 01 2C (300) and one event.
        net.Main.Report("2 91 00 1A A5 C7 06 01 01 01")
        net.Main.Report("2 91 00 1A 01 07 02 " & name & " 04 10 01 25 00 00 00 00 00 00 01")
        net.Main.Report("2 91 00 1A 03 08 05 00 " & name)
        net.Main.Report("2 91 00 1A 04 08 07 00 00 01 2C")
        net.Main.Report("2 91 00 1A 02 09 08 01 02 03 04 01 " & name)
        net.Main.Report("2 91 00 1A A5 C7 06")
        Assert.True(net.LogShows("Cooper replication completed successfully."))
        Assert.True(net.LogShows("found device: Kitchen light"))
        Assert.True(net.LogShows("found scene: Kitchen light"))
        Assert.True(zwave1.CooperReplicationDataValid)
        Assert.Equal(2, CType(zwave1.Cdevices(1), ZwaveAPI.CDeviceInfo).Node_ID)
        Assert.Equal(5, CType(zwave1.CScenes(1), ZwaveAPI.CSceneInfo).Scene_ID)
        Assert.Equal(300, CType(zwave1.CSceneDevices(1), ZwaveAPI.CSceneDevice).Device_Value)
        Assert.Equal(1, zwave1.CEvents.Count)
        ' Finished replication stores the setting as the string "True".
        Assert.Equal("True", GetSetting("AutoHome", "Settings", "CooperRemotePresent"))
    End Sub
End Class
