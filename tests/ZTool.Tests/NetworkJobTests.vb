Imports Xunit
Imports ZWaveStandIn

''' <summary>
''' The network jobs, each through zwave1 as the window calls it. Jobs that change the network run
''' on a stand-in and a ZwaveAPI of their own.
''' </summary>
<Collection("program")>
Public Class NetworkJobTests
    Private ReadOnly net As Network

    Public Sub New(ByVal net As Network)
        Me.net = net
    End Sub

    ''' <summary>
    ''' DlgStatus as the window shows it: it closes itself when the add or remove is done.
    ''' </summary>
    Private Function ShowStatusDialog() As DialogResult
        ' OnUI goes through Form.Invoke, so the dialog is created and shown on the window's own
        ' thread, and r is set before Invoke returns.
        Dim r As DialogResult
        net.OnUI(Sub()
                     Using dlg As New DlgStatus
                         r = dlg.ShowDialog()
                     End Using
                 End Sub)
        Return r
    End Function

    ''' <summary>
    ''' Inclusion is asynchronous: the dialog blocks until the add is done, and only after the node
    ''' list is reloaded from the interface do zwave1.nodes and LastNodeIDAdded hold the new node.
    ''' </summary>
    Private Function AddNode() As Integer
        Assert.True(zwave1.AddNodeToNetwork())
        Assert.Equal(DialogResult.OK, ShowStatusDialog())
        zwave1.ReloadNodesFromInterface()
        Return zwave1.LastNodeIDAdded
    End Function

    <Fact>
    Public Sub a_node_is_added_then_removed()
        Dim id As Integer = AddNode()
        Assert.True(net.Main.Nodes.ContainsKey(id))
        Assert.True(zwave1.nodes(id).exists)
        Assert.True(zwave1.IsListening(id))

        Assert.True(zwave1.RemoveNodeFromNetwork())
        Assert.Equal(DialogResult.OK, ShowStatusDialog())
        ' The dialog only waits for the remove to finish; RemoveNodeStop then leaves remove mode
        ' before NodeRemoved is read.
        zwave1.RemoveNodeStop()
        Assert.Equal(id, zwave1.NodeRemoved)
        zwave1.ReloadNodesFromInterface()
        Assert.False(zwave1.nodes(id).exists)
    End Sub

    <Fact>
    Public Sub node_information_gives_the_classes_and_fails_for_an_unknown_node()
        Assert.True(zwave1.GetNodeDetails(2))
        Assert.Equal({ZwaveAPI.command_classes.COMMAND_CLASS_BASIC, ZwaveAPI.command_classes.COMMAND_CLASS_SWITCH_BINARY,
                      ZwaveAPI.command_classes.COMMAND_CLASS_SWITCH_ALL, ZwaveAPI.command_classes.COMMAND_CLASS_MANUFACTURER_SPECIFIC,
                      ZwaveAPI.command_classes.COMMAND_CLASS_VERSION}, zwave1.nodes(2).supported_classes)
        Assert.False(zwave1.GetNodeDetails(9))
    End Sub

    <Fact>
    Public Sub neighbour_update_is_done_or_failed()
        Assert.True(zwave1.RequestNodeNeighborUpdate(2))
        Assert.False(zwave1.RequestNodeNeighborUpdate(9))
    End Sub

    <Fact>
    Public Sub a_failed_node_is_removed_but_never_the_controller()
        Dim id As Integer = AddNode()
        Assert.True(zwave1.RemoveFailedNode(id))
        Assert.False(net.Main.Nodes.ContainsKey(id))
        ' Node 1 is the controller itself; the request is refused.
        Assert.False(zwave1.RemoveFailedNode(1))
    End Sub

    <Fact>
    Public Sub return_routes_are_assigned_and_deleted()
        Assert.True(zwave1.AddReturnRoutes(3, 2))
        Assert.True(zwave1.DeleteReturnRoutes(3, 2))
    End Sub

    <Fact>
    Public Sub the_routing_table_holds_the_neighbours()
        Assert.True(zwave1.GetRoutingInfo(2, False))
        ' 29 bytes is the 232-bit node mask, one bit per node id.
        Assert.Equal(29, zwave1.m_reportBufferLen)
        ' Bit n-1 stands for node n, so &H5 sets bits 0 and 2.
        Assert.Equal(&H5, zwave1.m_reportBuffer(0)) ' nodes 1 and 3
    End Sub

    <Fact>
    Public Sub levels_are_set_on_several_nodes_and_an_empty_list_is_refused()
        ' The node list is a comma-separated string; 0 means every listed node was sent the level.
        Assert.Equal(0, zwave1.SendBasicCommand(255, "2,3", ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
        Assert.Equal(255, net.Main.Nodes(2).Level)
        Assert.Equal(255, net.Main.Nodes(3).Level)
        ' The return codes differ by case: 1 for an empty list, -1 when a listed node (9) is not
        ' in the network.
        Assert.Equal(1, zwave1.SendBasicCommand(0, "", ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
        Assert.Equal(-1, zwave1.SendBasicCommand(0, "9", ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
    End Sub

    <Fact>
    Public Sub the_level_read_back_is_logged()
        Assert.Equal(0, zwave1.SendBasicCommand(42, "3", ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
        ' GetLevel returns 0 once the Get is sent; the level itself comes back later as a report,
        ' so the log is polled for up to 10 seconds.
        Assert.Equal(0, zwave1.GetLevel(3))
        Assert.True(net.LogShows("Node 3 COMMAND_CLASS_BASIC level 42"))
    End Sub

    <Fact>
    Public Sub a_raw_command_and_a_raw_frame_are_sent()
        Assert.Equal(0, zwave1.SendRaw(2, {&H25, &H1, &H0}, 3))
        Assert.Equal(0, net.Main.Nodes(2).Level)
        Dim r() As Byte = zwave1.SendProtocolRaw({&H7, &H0, &H80, &H3, &H0, &H0, &H3}, 7, True, 0)
        ' The first byte of the reply is a node mask like the routing report's: &H3 sets bits 0
        ' and 1.
        Assert.Equal(&H3, r(0)) ' nodes 1 and 2 are node 3's neighbours
    End Sub

    <Fact>
    Public Sub a_ping_is_answered_by_a_node_in_the_network_only()
        Assert.True(zwave1.NullCommand(2, ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
        Assert.False(zwave1.NullCommand(9, ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
    End Sub

    ''' <summary>
    ''' The answer and the callback of a ping can arrive in one read, over Ethernet or the FTDI stick;
    ''' a controller that answers every try with NAK has refused it.
    ''' </summary>
    <Fact>
    Public Sub a_ping_answered_in_one_read_passes_and_a_refused_one_fails()
        For Each type In {ZwaveAPI.ZwaveInterfaceType.BOCA_ETHERNET, ZwaveAPI.ZwaveInterfaceType.COMPORT_USB}
            Dim link As New Link
            Environment.SetEnvironmentVariable("ZWAVE_STANDIN", "127.0.0.1:" & link.Port)
            Dim z As New ZwaveAPI
            Assert.Equal("", z.Init(If(type = ZwaveAPI.ZwaveInterfaceType.COMPORT_USB, 0, link.Port), "127.0.0.1", type))
            Network.Background(z)
            link.Hold = True
            ' NullCommand blocks until the callback or a failure, so it runs on a pool thread
            ' while the link holds the bytes.
            Dim ping As Task(Of Boolean) = Task.Run(Function() z.NullCommand(2, ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
            Threading.Thread.Sleep(3000) ' the stand-in sends the callback after 2 s without an ACK
            link.Release()
            ' The type name is the assertion message, so a failure says which round broke.
            Assert.True(ping.Wait(10000), type.ToString)
            Assert.True(ping.Result)

            link.Refuse = True
            Assert.False(z.NullCommand(2, ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS))
            z.ShutDown()
        Next
    End Sub

    <Fact>
    Public Sub the_node_information_broadcast_is_answered()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        zwave1.SendNodeInformationFrame()
        Assert.True(sw.Elapsed.TotalSeconds < 10)
        Assert.False(zwave1.NotGettingAcks)
    End Sub

    <Fact>
    Public Sub replication_send_make_primary_and_receive_run_to_done()
        Dim standIn As Controller = Nothing
        Dim z As ZwaveAPI = Network.Connect(5, standIn)
        z.ReplicationSend(False)
        ' WaitUntil polls every 0.1 s for up to 30 s and then asserts the condition once more.
        Network.WaitUntil(Function() z.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_DONE)
        z.ReplicationReceive()
        Network.WaitUntil(Function() z.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_DONE)
        z.ReplicationSend(True)
        Network.WaitUntil(Function() z.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_DONE)
        Assert.Equal(ZwaveAPI.controller_mode_values.CONTROLLER_SECONDARY, z.m_ControllerMode)
        Assert.Equal(4, z.NumberOfNodes)
        Assert.True(net.LogShows("Replication done"))
    End Sub

    <Fact>
    Public Sub replication_receive_on_an_interface_of_version_2()
        Dim standIn As Controller = Nothing
        Dim z As ZwaveAPI = Network.Connect(2, standIn)
        z.ReplicationReceive()
        Network.WaitUntil(Function() z.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_DONE)
        Assert.Equal(2, z.NumberOfNodes)
    End Sub

    <Fact>
    Public Sub reset_leaves_an_empty_network()
        Dim standIn As Controller = Nothing
        Dim z As ZwaveAPI = Network.Connect(5, standIn)
        z.ResetController()
        Network.WaitUntil(Function() z.m_resetstatus = ZwaveAPI.reset_status_values.RESET_COMPLETE)
        Assert.Equal(0, z.NumberOfNodes)
        ' BitConverter.ToString gives dash-separated pairs such as "C0-1A", so the dashes are
        ' removed to compare with HomeID as "C01A".
        Assert.Equal(BitConverter.ToString(standIn.HomeID).Replace("-", ""), z.HomeID)
    End Sub

    <Fact>
    Public Sub the_node_table_is_saved_and_restored_into_a_reset_controller()
        Dim standIn As Controller = Nothing
        Dim z As ZwaveAPI = Network.Connect(5, standIn)
        ' HomeID and the file are taken before the reset, so the restore can be checked against
        ' the network as it was.
        Dim homeID As String = z.HomeID
        Dim file As String = IO.Path.GetTempFileName()
        Assert.True(z.SaveNodeInfoToFile(file))
        z.ResetController()
        Network.WaitUntil(Function() z.m_resetstatus = ZwaveAPI.reset_status_values.RESET_COMPLETE)

        Assert.True(z.RestoreNodeInfoFromFile(file))
        z.ReloadNodesFromInterface()
        Assert.Equal(homeID, z.HomeID)
        ' The restored table has nodes 1 and 2; node 2 is listening and node 3 is not.
        Assert.Equal(2, z.NumberOfNodes)
        Assert.True(z.IsListening(2))
        Assert.False(z.IsListening(3))

        ' A missing file makes the restore return False, and RestoreNodeInfoError starts with
        ' "File error".
        Assert.False(z.RestoreNodeInfoFromFile(file & ".missing"))
        Assert.StartsWith("File error", z.RestoreNodeInfoError)
    End Sub
End Class
