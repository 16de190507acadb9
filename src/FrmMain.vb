''' <summary>
''' The main window: licence check at the start, connecting to the interface, the node list, the
''' network jobs, and the reports that ZwaveAPI hands to util.gZwave.
''' </summary>
Public Class FrmMain
    ' Levels from SCENE_ACTUATOR_CONF sets, by scene, answered by SendSceneConfiguration.
    Private sceneLevels As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Every SendLater work item holds this while it sends, so only one of those sends runs at a
    ''' time.
    ''' </summary>
    Private sendLock As New Object
    ''' <summary>
    ''' The whole log, newest line first; AddLog rebuilds txtLog from it on each line.
    ''' </summary>
    Private logText As String = ""

    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set first so that WriteMon calls from here on can reach this window's log once its
        ' handle exists.
        gZwave = Me
        ' The list's items must follow ZwaveInterfaceType from value 1 on, since btnConnect_Click
        ' adds 1 to the index to get the type back.
        cboType.SelectedIndex = ZwaveAPI.ZwaveInterfaceType.BOCA_ETHERNET - 1
        clsRegister.InitLicenses()
        ' A registered copy matches no case and loads as it is; an ended trial must register now
        ' or the window closes.
        Select Case clsRegister.GetRegistrationStatus("ZTool")
            Case clsRegister.REGISTRATION_MODES.REG_TRIAL
                Me.Text = "ZTool - trial, " & clsRegister.DaysLeftOnTrial("ZTool") & " days left"
            Case clsRegister.REGISTRATION_MODES.REG_UNREG
                MessageBox.Show("The ZTool trial has ended. Please register to go on using it.", "ZTool")
                If Not Register() Then Me.Close()
        End Select
    End Sub

    Private Sub FrmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Set before ShutDown so that any code checking gStartShutdown already sees the shutdown
        ' while ShutDown runs.
        gStartShutdown = True
        zwave1.ShutDown()
        ' ZwaveAPI's receive threads are foreground threads and would keep the process alive.
        End
    End Sub

    Private Sub btnDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisconnect.Click
        Me.Close()
    End Sub

    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click
        ' The result is not needed here: Register itself reports the outcome and resets the title
        ' on success.
        Register()
    End Sub

    ''' <summary>
    ''' Asks for the License ID and password, then for a registration code; without a code it
    ''' registers online. Returns whether ZTool is registered afterwards.
    ''' </summary>
    Private Function Register() As Boolean
        ' A cancelled InputBox returns an empty string, so cancelling this box ends the
        ' registration. In the later boxes a cancel gives an empty password or an empty code, and
        ' an empty code chooses online registration.
        Dim id As String = InputBox("License ID:", "Register ZTool")
        If id = "" Then Return False
        Dim pw As String = InputBox("Password:", "Register ZTool")
        Dim code As String = InputBox("Registration code (leave it empty to register online):", "Register ZTool")
        If code = "" Then
            If clsRegister.DoRegisterInternet("ZTool", id, pw, My.Application.Info.Version.ToString) <> 0 Then
                MessageBox.Show(clsRegister.LastErrorString, "ZTool")
                Return False
            End If
        Else
            ' Its result is not checked: the status read below decides the outcome for both paths.
            clsRegister.DoRegisterManual("ZTool", code, id, pw)
        End If
        If clsRegister.GetRegistrationStatus("ZTool") = clsRegister.REGISTRATION_MODES.REG_REGISTERED Then
            MessageBox.Show("ZTool is registered.", "ZTool")
            Me.Text = "ZTool"
            Return True
        End If
        MessageBox.Show("The registration did not take.", "ZTool")
        Return False
    End Function

    ''' <summary>
    ''' The newest line goes on top: scrolling the box can hang Mono's X11 driver while
    ''' ZwaveAPI's threads pump events too. A NUL, as in the FTDI device description, would end
    ''' the box's text there and hide every older line, so NULs are dropped.
    ''' </summary>
    Friend Sub AddLog(ByVal line As String)
        logText = line.Replace(vbNullChar, "") & vbCrLf & logText
        txtLog.Text = logText
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        lblStatus.Text = "Connecting..."
        ' Val turns a port text that is not a number into 0. Init returns an empty string on
        ' success and error text otherwise.
        Dim err As String = zwave1.Init(CInt(Val(txtPort.Text)), txtIP.Text, cboType.SelectedIndex + 1)
        If err <> "" Then
            lblStatus.Text = err
            Return
        End If
        ShowStatus()
        FillNodeList()
    End Sub

    Private Sub ShowStatus()
        lblStatus.Text = "Nodes: " & zwave1.NumberOfNodes & "   Home ID: " & zwave1.HomeID & "   Node ID: " & zwave1.NodeID & _
            "   Interface version: " & zwave1.InterfaceVersion & "   Firmware: " & zwave1.FWVersion & _
            "   Maker: " & zwave1.ManufacID & If(zwave1.IsZTroller, " (ZTroller)", "")
    End Sub

    ''' <summary>
    ''' One line a node: its ID, generic type and whether it listens.
    ''' </summary>
    Friend Sub FillNodeList()
        lstNodes.Items.Clear()
        ' GetNodeList is read as "ID,type" entries split by semicolons with empty entries dropped,
        ' so "2,16;3,32;" gives two lines. A type number with no name in GenericNodeTypes shows as
        ' the number, and an entry with no comma throws.
        For Each entry As String In zwave1.GetNodeList.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim p() As String = entry.Split(","c)
            lstNodes.Items.Add("Node " & p(0) & ": " & CType(CInt(p(1)), ZwaveAPI.GenericNodeTypes).ToString & _
                If(zwave1.IsListening(CInt(p(0))), ", listening", ", not listening"))
        Next
    End Sub

    ''' <summary>
    ''' Called after adding, removing or restoring nodes and after replication, so the list and
    ''' status line match the controller afterwards.
    ''' </summary>
    Private Sub ReloadNodes()
        zwave1.ReloadNodesFromInterface()
        FillNodeList()
        ShowStatus()
    End Sub

    Private Sub btnReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReload.Click
        ReloadNodes()
    End Sub

    Private ReadOnly Property NodeBox As Integer
        Get
            ' Val reads only the leading number: "5a" gives 5, and an empty box gives 0.
            Return CInt(Val(txtNode.Text))
        End Get
    End Property

    Private Function HexBytes() As Byte()
        ' Hex tokens are split by spaces or commas, so "20 01,FF" gives the bytes 20, 01 and FF. A
        ' token that is not hex or is above FF throws, and nothing here catches it.
        Return txtValue.Text.Split(New Char() {" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray
    End Function

    Private Sub Result(ByVal job As String, ByVal ok As Boolean)
        WriteMon("Info", job & If(ok, ": done", ": failed"))
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        If Not zwave1.AddNodeToNetwork() Then
            Result("Add node", False)
            Return
        End If
        ' The dialog stays up until it closes. OK is taken to mean the node was added; any other
        ' result leads to AddNodeStop, which ends the add.
        Using dlg As New DlgStatus
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                WriteMon("Info", "Node added: " & zwave1.LastNodeIDAdded)
                ReloadNodes()
            Else
                zwave1.AddNodeStop()
                WriteMon("Info", "Adding a node was cancelled")
            End If
        End Using
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        If Not zwave1.RemoveNodeFromNetwork() Then
            Result("Remove node", False)
            Return
        End If
        Using dlg As New DlgStatus
            dlg.ShowDialog(Me)
        End Using
        ' RemoveNodeStop is called whatever the dialog returned, and NodeRemoved is logged in both
        ' cases.
        zwave1.RemoveNodeStop()
        WriteMon("Info", "Node removed: " & zwave1.NodeRemoved)
        ReloadNodes()
    End Sub

    Private Sub btnNodeInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNodeInfo.Click
        If Not zwave1.GetNodeDetails(NodeBox) Then
            Result("Node info of node " & NodeBox, False)
            Return
        End If
        ' GetNodeDetails fills nodes(NodeBox).supported_classes, which is read only after it
        ' succeeds.
        WriteMon("Info", "Node " & NodeBox & " classes: " & _
            String.Join(", ", zwave1.nodes(NodeBox).supported_classes.Select(Function(c) c.ToString)))
    End Sub

    Private Sub btnNeighbor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNeighbor.Click
        Result("Neighbour update of node " & NodeBox, zwave1.RequestNodeNeighborUpdate(NodeBox))
    End Sub

    Private Sub btnRemoveFailed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveFailed.Click
        WriteMon("Info", "Failed node " & NodeBox & If(zwave1.RemoveFailedNode(NodeBox), " removed", " not removed"))
        ReloadNodes()
    End Sub

    Private Sub btnAddRoute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRoute.Click
        ' Here txtValue holds the destination node, read through Val like NodeBox.
        Result("Return route from node " & NodeBox & " to node " & txtValue.Text, zwave1.AddReturnRoutes(NodeBox, CInt(Val(txtValue.Text))))
    End Sub

    Private Sub btnDeleteRoute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteRoute.Click
        Result("Delete return routes of node " & NodeBox, zwave1.DeleteReturnRoutes(NodeBox, CInt(Val(txtValue.Text))))
    End Sub

    Private Sub btnRoutingTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRoutingTable.Click
        ' On success GetRoutingInfo leaves the neighbour bitmap in m_reportBuffer,
        ' m_reportBufferLen bytes long.
        If Not zwave1.GetRoutingInfo(NodeBox, False) Then
            Result("Routing table of node " & NodeBox, False)
            Return
        End If
        ' Bit k of byte i is node i*8+k+1.
        Dim neighbours As New List(Of Integer)
        For i = 0 To zwave1.m_reportBufferLen - 1
            For k = 0 To 7
                ' A byte 0 of 06 gives nodes 2 and 3; bit 0 of byte 1 gives node 9.
                If (zwave1.m_reportBuffer(i) And (1 << k)) <> 0 Then neighbours.Add(i * 8 + k + 1)
            Next
        Next
        WriteMon("Info", "Neighbours of node " & NodeBox & ": " & String.Join(", ", neighbours))
    End Sub

    Private Sub btnSetLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetLevel.Click
        ' txtNode's text is passed as typed, not through NodeBox. A return of 1 is shown as no
        ' nodes, -1 as a failure and any other value as success.
        Select Case zwave1.SendBasicCommand(CInt(Val(txtValue.Text)), txtNode.Text, ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS)
            Case 1
                WriteMon("Info", "Set level: no nodes")
            Case -1
                Result("Set level", False)
            Case Else
                Result("Set level " & Val(txtValue.Text) & " on nodes " & txtNode.Text, True)
        End Select
    End Sub

    Private Sub btnGetLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetLevel.Click
        ' Only a failure is written here; a success logs nothing in this handler.
        If zwave1.GetLevel(NodeBox) = -1 Then Result("Get level of node " & NodeBox, False)
    End Sub

    Private Sub btnSendRaw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendRaw.Click
        Dim b() As Byte = HexBytes()
        ' A return of 0 from SendRaw counts as success.
        Result("Raw command to node " & NodeBox, zwave1.SendRaw(NodeBox, b, b.Length) = 0)
    End Sub

    Private Sub btnSendFrame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendFrame.Click
        Dim b() As Byte = HexBytes()
        Dim r() As Byte = zwave1.SendProtocolRaw(b, b.Length, True, NodeBox)
        If r Is Nothing Then
            Result("Send frame", False)
        Else
            ' BitConverter.ToString writes the bytes as hex joined by hyphens, such as 01-13-00.
            WriteMon("Info", "Send frame: done, report buffer: " & BitConverter.ToString(r))
        End If
    End Sub

    Private Sub btnPing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPing.Click
        WriteMon("Info", "Node " & NodeBox & If(zwave1.NullCommand(NodeBox, ZwaveAPI.transmit_options_values.DEFAULT_SEND_OPTIONS), " answered", " did not answer"))
    End Sub

    Private Sub btnSendNIF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendNIF.Click
        zwave1.SendNodeInformationFrame()
        WriteMon("Info", "Node information sent")
    End Sub

    Private Sub btnReplSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReplSend.Click
        ' This call passes False and btnMakePrimary_Click passes True; that argument is the only
        ' difference between the two jobs.
        zwave1.ReplicationSend(False)
        WatchReplication()
    End Sub

    Private Sub btnMakePrimary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMakePrimary.Click
        zwave1.ReplicationSend(True)
        WatchReplication()
    End Sub

    Private Sub btnReplReceive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReplReceive.Click
        zwave1.ReplicationReceive()
        WatchReplication()
    End Sub

    Private Sub btnReplAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReplAbort.Click
        zwave1.ReplicationRecieveAbort()
        WriteMon("Info", "Replication aborted")
    End Sub

    ''' <summary>
    ''' Shows the replication status in the status line as it changes, until it ends (or a minute
    ''' has passed), then lists the nodes again.
    ''' </summary>
    Private Sub WatchReplication()
        ' The loop polls every half second, so at most about 120 times in the 60 seconds.
        ' util.wait pumps window events, so the window keeps taking clicks and another job can
        ' start while this loop runs.
        Dim dt As DateTime = Now.AddSeconds(60)
        Dim st As ZwaveAPI.replication_status_values
        Do
            st = zwave1.m_replicationStatus
            lblStatus.Text = "Replication: " & st.ToString
            util.wait(0.5)
        Loop Until (st <> ZwaveAPI.replication_status_values.REPLICATION_STARTED AndAlso _
                    st <> ZwaveAPI.replication_status_values.REPLICATION_LEARNED) OrElse Now > dt
        ' The last status read is logged, whether the loop ended on it or on the time limit.
        WriteMon("Info", "Replication: " & st.ToString)
        ReloadNodes()
    End Sub

    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        If MessageBox.Show("Reset the controller to its defaults? Its network is lost.", "ZTool", MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        zwave1.ResetController()
        Dim dt As DateTime = Now.AddSeconds(60)
        ' The status is read before the first wait. The loop ends at RESET_COMPLETE or after 60
        ' seconds, and running out of time is not reported.
        Do Until zwave1.m_resetstatus = ZwaveAPI.reset_status_values.RESET_COMPLETE OrElse Now > dt
            util.wait(0.5)
        Loop
        FillNodeList()
        ShowStatus()
    End Sub

    Private Sub btnRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestart.Click
        zwave1.RestartController()
        WriteMon("Info", "Controller restarted")
    End Sub

    Private Sub btnSaveNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveNodes.Click
        Using dlg As New SaveFileDialog
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            If zwave1.SaveNodeInfoToFile(dlg.FileName) Then
                WriteMon("Info", "Nodes saved to " & dlg.FileName)
            Else
                WriteMon("Error", "Saving nodes: " & zwave1.SaveNodeInfoError)
            End If
        End Using
    End Sub

    Private Sub btnRestoreNodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestoreNodes.Click
        Using dlg As New OpenFileDialog
            ' A file that does not exist can be chosen, so it is handed on to
            ' RestoreNodeInfoFromFile rather than refused by the dialog.
            dlg.CheckFileExists = False
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            If zwave1.RestoreNodeInfoFromFile(dlg.FileName) Then
                WriteMon("Info", "Nodes restored from " & dlg.FileName)
                ReloadNodes()
            Else
                WriteMon("Error", "Restoring nodes: " & zwave1.RestoreNodeInfoError)
            End If
        End Using
    End Sub

    '----------------------------------------------------------------------------
    ' Reports from nodes, called by ZwaveAPI on its receive thread: whatever sends goes out from a
    ' pool thread, and the log is reached through WriteMon.
    '----------------------------------------------------------------------------
    Public Sub NodeLevelChange(ByVal node As Integer, ByVal level As Integer, ByVal instance As Integer, ByVal cmdclass As ZwaveAPI.command_classes)
        ' POLL_FOR_LEVEL is not a level but a request to be polled; an instance of 0 is left out
        ' of the line.
        WriteMon("Report", "Node " & node & " " & cmdclass.ToString & _
            If(level = ZwaveAPI.POLL_FOR_LEVEL, " asks to be polled", " level " & level) & If(instance <> 0, " instance " & instance, ""))
        If level = ZwaveAPI.POLL_FOR_LEVEL Then
            ' The lambda captures node, so the later GetLevel runs with this report's node.
            SendLater(Sub() zwave1.GetLevel(node))
        End If
        ' The instance serves as the scene number; a later set for the same scene overwrites the
        ' earlier level.
        If cmdclass = ZwaveAPI.command_classes.COMMAND_CLASS_SCENE_ACTUATOR_CONF Then sceneLevels(instance) = level
    End Sub

    Public Sub SendSceneConfiguration(ByVal node As Integer, ByVal scene As Integer)
        Dim level As Integer
        ' A scene that was never set leaves level at 0, so it is answered with level 0.
        sceneLevels.TryGetValue(scene, level)
        WriteMon("Report", "Node " & node & " asks for scene " & scene & ", level " & level)
        ' Command 3 of SCENE_ACTUATOR_CONF is the report, carrying the scene, the level and then a
        ' duration of 0. A scene or level above 255 throws on the conversion to Byte.
        SendRawBytes(node, New Byte() {ZwaveAPI.command_classes.COMMAND_CLASS_SCENE_ACTUATOR_CONF, 3, scene, level, 0}, 5, False)
    End Sub

    Public Sub WakeUpNotificationQueued(ByVal node As Integer)
        WriteMon("Report", "Node " & node & " woke up")
    End Sub

    ''' <summary>
    ''' frame(8) to frame(13): manufacturer ID, product type and product ID, two bytes each.
    ''' </summary>
    Public Sub ManufacturerReport(ByVal frame() As Byte)
        ' frame(4) is the node ID, and the frame needs at least 14 bytes. A frame(8) of 00 and a
        ' frame(9) of 86 give 0*256+134 = 134, shown as "0086".
        WriteMon("Report", "Node " & frame(4) & " manufacturer " & Hex(frame(8) * 256 + frame(9)).PadLeft(4, "0"c) & _
            ", product type " & Hex(frame(10) * 256 + frame(11)).PadLeft(4, "0"c) & _
            ", product ID " & Hex(frame(12) * 256 + frame(13)).PadLeft(4, "0"c))
    End Sub

    Public Sub SendRawBytes(ByVal node As Integer, ByVal bytes() As Byte, ByVal length As Integer, ByVal wait As Boolean)
        ' bytes is read later on a pool thread, so the caller must not change the array after this
        ' call.
        SendLater(Sub() zwave1.SendRaw(node, bytes, length))
    End Sub

    ''' <summary>
    ''' Sends from a pool thread, one send at a time, since ZwaveAPI waits for one answer at a time.
    ''' </summary>
    Private Sub SendLater(ByVal send As Action)
        ' Work items wait on sendLock in no set order, so two sends queued close together can go
        ' out in either order.
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   SyncLock sendLock
                                                       send()
                                                   End SyncLock
                                               End Sub)
    End Sub

    Public Sub ReplicationDone()
        WriteMon("Info", "Replication done")
        ' This is called off the UI thread, so FillNodeList, which changes controls, is posted
        ' with BeginInvoke, and this method returns without waiting for it.
        BeginInvoke(New MethodInvoker(AddressOf FillNodeList))
    End Sub
End Class
