' Stand-in for a Z-Wave controller: the Serial API device (an Ethernet, COM, FTDI USB or USB HID
' interface) that ZwaveAPI drives. There is no Z-Wave hardware here, so this console program plays
' one on 127.0.0.1, from its own state: a node table, a home ID, its own node ID and the levels
' that were set. Frame layouts follow ZwaveAPI's own code. Run: mono ZWaveStandIn.exe PORT
' [VERSION]; a line "NODE HEX HEX ..." on standard input sends those command bytes to the host as
' a report from that node.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class Controller
    Public Class Node
        Public Capability, Basic, Generic, Specific, Level As Byte
        Public Classes() As Byte
    End Class

    Private Class Outgoing
        Public Delay As Integer
        Public Bytes() As Byte
    End Class

    Public Version As Byte
    Public OwnID As Byte = 1
    Public HomeID(3) As Byte
    Public Secondary As Boolean
    Public Nodes As New SortedDictionary(Of Integer, Node)
    Private ReadOnly listener As TcpListener
    Private stream As NetworkStream
    Private ReadOnly outQ As New BlockingCollection(Of Outgoing)
    Private ReadOnly acked As New AutoResetEvent(False)
    Private ReadOnly writeLock As New Object
    Private ReadOnly rnd As New Random

    Shared Sub Main(ByVal args() As String)
        Dim c As New Controller(CInt(args(0)), If(args.Length > 1, CByte(args(1)), CByte(5)))
        Console.WriteLine("Z-Wave controller stand-in on 127.0.0.1:" & args(0) & ", version " & c.Version)
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            c.Report(line)
            line = Console.ReadLine()
        Loop
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(ByVal port As Integer, ByVal interfaceVersion As Byte)
        Version = interfaceVersion
        Reset()
        Nodes(2) = NewNode(&H80, 4, &H10, {&H20, &H25, &H27, &H72, &H86})
        Nodes(3) = NewNode(0, 4, &H20, {&H20, &H30, &H80, &H84, &H72})
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
        t = New Thread(AddressOf SendLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Shared Function NewNode(ByVal capability As Byte, ByVal basic As Byte, ByVal generic As Byte, ByVal classes() As Byte) As Node
        Return New Node With {.Capability = capability, .Basic = basic, .Generic = generic, .Specific = 1, .Classes = classes}
    End Function

    ''' <summary>
    ''' The network as after SET_DEFAULT: this controller alone, primary, with a new home ID.
    ''' </summary>
    Private Sub Reset()
        SyncLock Nodes
            Nodes.Clear()
            Nodes(OwnID) = NewNode(&H80, 2, 2, {})
        End SyncLock
        rnd.NextBytes(HomeID)
        Secondary = False
    End Sub

    Private Sub AcceptLoop()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                stream = client.GetStream()
                Console.WriteLine("Host connected")
                Try
                    ReadLoop()
                Catch ex As Exception
                End Try
                stream = Nothing
                Dim item As Outgoing = Nothing
                Do While outQ.TryTake(item)
                Loop
                Console.WriteLine("Host disconnected")
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Link layer: ACK, NAK and CAN bytes end the wait of SendLoop; a frame is SOF, length, then
    ''' length bytes of which the last is the checksum.
    ''' </summary>
    Private Sub ReadLoop()
        Do
            Dim b As Integer = stream.ReadByte()
            Select Case b
                Case -1
                    Return
                Case &H6, &H15, &H18
                    acked.Set()
                Case &H1
                    Dim len As Integer = stream.ReadByte()
                    Dim f(len) As Byte
                    f(0) = len
                    For i = 1 To len
                        f(i) = stream.ReadByte()
                    Next
                    If f(len) = Checksum(f, len - 1) Then
                        WriteRaw({&H6})
                        Handle(f)
                    Else
                        WriteRaw({&H15})
                    End If
            End Select
        Loop
    End Sub

    Private Shared Function Checksum(ByVal f() As Byte, ByVal last As Integer) As Byte
        Dim c As Byte = &HFF
        For i = 0 To last
            c = c Xor f(i)
        Next
        Return c
    End Function

    Private Sub WriteRaw(ByVal b() As Byte)
        SyncLock writeLock
            stream.Write(b, 0, b.Length)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends the queued frames one at a time, each after its delay, waiting for the host's ACK
    ''' before the next.
    ''' </summary>
    Private Sub SendLoop()
        Do
            Dim item As Outgoing = outQ.Take()
            Thread.Sleep(item.Delay)
            Try
                acked.Reset()
                WriteRaw(item.Bytes)
                acked.WaitOne(2000)
            Catch ex As Exception
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Queues a frame of the given type, function ID and data: SOF, length, bytes, checksum.
    ''' </summary>
    Private Sub Send(ByVal delay As Integer, ByVal type As Byte, ByVal func As Byte, ParamArray data() As Byte)
        Dim f(data.Length + 3) As Byte
        f(0) = data.Length + 3
        f(1) = type
        f(2) = func
        data.CopyTo(f, 3)
        f(f.Length - 1) = Checksum(f, f.Length - 2)
        outQ.Add(New Outgoing With {.Delay = delay, .Bytes = New Byte() {&H1}.Concat(f).ToArray})
    End Sub

    Private Sub Response(ByVal func As Byte, ParamArray data() As Byte)
        Send(0, 1, func, data)
    End Sub

    ''' <summary>
    ''' A callback or status frame: callback ID, status, and the node where one is given.
    ''' </summary>
    Private Sub Status(ByVal delay As Integer, ByVal func As Byte, ByVal status As Byte, Optional ByVal node As Integer = -1)
        If node < 0 Then
            Send(delay, 0, func, 0, status)
        Else
            Send(delay, 0, func, 0, status, CByte(node))
        End If
    End Sub

    ''' <summary>
    ''' Sends command bytes to the host as an APPLICATION_COMMAND_HANDLER from a node.
    ''' </summary>
    Private Sub FromNode(ByVal node As Integer, ByVal cmd() As Byte)
        Send(0, 0, &H4, New Byte() {0, CByte(node), CByte(cmd.Length)}.Concat(cmd).ToArray)
    End Sub

    ''' <summary>
    ''' A line typed on standard input: "NODE HEX HEX ...".
    ''' </summary>
    Public Sub Report(ByVal line As String)
        Try
            Dim p() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If stream Is Nothing OrElse p.Length < 2 Then Return
            FromNode(CInt(p(0)), p.Skip(1).Select(Function(h) Convert.ToByte(h, 16)).ToArray)
        Catch ex As Exception
            Console.WriteLine("Expected: NODE HEX HEX ...")
        End Try
    End Sub

    ''' <summary>
    ''' Bit k of byte i is node i*8+k+1, for every node in the table but the one left out.
    ''' </summary>
    Private Function Bitmap(Optional ByVal except As Integer = 0) As Byte()
        Dim bm(28) As Byte
        SyncLock Nodes
            For Each id In Nodes.Keys
                If id <> except Then bm((id - 1) \ 8) = bm((id - 1) \ 8) Or CByte(1 << ((id - 1) Mod 8))
            Next
        End SyncLock
        Return bm
    End Function

    Private Function NextFreeID() As Integer
        Dim id As Integer = 2
        Do While Nodes.ContainsKey(id)
            id += 1
        Loop
        Return id
    End Function

    ''' <summary>
    ''' A set of class BASIC, SWITCH_BINARY or SWITCH_MULTILEVEL stores the level; a get is
    ''' answered with that node's report.
    ''' </summary>
    Private Sub Apply(ByVal node As Integer, ByVal cmd() As Byte)
        If Not Nodes.ContainsKey(node) OrElse cmd.Length < 2 Then Return
        If cmd(0) <> &H20 AndAlso cmd(0) <> &H25 AndAlso cmd(0) <> &H26 Then Return
        If cmd(1) = 1 AndAlso cmd.Length > 2 Then Nodes(node).Level = cmd(2)
        If cmd(1) = 2 Then FromNode(node, {cmd(0), 3, Nodes(node).Level})
    End Sub

    ''' <summary>
    ''' Adds a node through the statuses of ADD_NODE_TO_NETWORK (a slave) or CONTROLLER_CHANGE and
    ''' a controller add: learn ready, node found, adding, protocol done with the new node.
    ''' </summary>
    Private Sub AddNode(ByVal func As Byte, ByVal controller As Boolean)
        Dim id As Integer = NextFreeID()
        SyncLock Nodes
            Nodes(id) = If(controller, NewNode(&H80, 2, 2, {}), NewNode(&H80, 4, &H10, {&H20, &H25, &H27, &H72, &H86}))
        End SyncLock
        If func = &H4D Then
            Status(300, func, 1)
            Status(300, func, 5, id)
            Secondary = True
            Return
        End If
        Status(300, func, 1)
        Status(300, func, 2)
        Status(300, func, If(controller, 4, 3))
        Status(300, func, 5, id)
    End Sub

    Private Sub Handle(ByVal f() As Byte)
        If f(1) <> 0 Then Return
        Console.WriteLine("Request " & Hex(f(2)))
        Dim node As Integer = If(f.Length > 4, f(3), 0)
        Dim known As Boolean = Nodes.ContainsKey(node)
        Select Case f(2)
            Case &H2 'GET_INIT_DATA
                Response(&H2, New Byte() {Version, If(Secondary, 4, 0), 29}.Concat(Bitmap()).ToArray)
            Case &H41 'GET_NODE_PROTOCOL_INFO
                If known Then
                    Dim n As Node = Nodes(node)
                    Response(&H41, n.Capability, 0, 0, n.Basic, n.Generic, n.Specific)
                Else
                    Response(&H41, 0, 0, 0, 0, 0, 0)
                End If
            Case &H20 'MEMORY_GET_ID
                Response(&H20, HomeID(0), HomeID(1), HomeID(2), HomeID(3), OwnID)
            Case &H7 'GET_CAPABILITIES: version 1.0, manufacturer 0000, product type 0001, ID 0001
                Response(&H7, 1, 0, 0, 0, 0, 1, 0, 1)
            Case &H15 'GET_VERSION: 12 bytes of text, then the library type (static controller)
                Response(&H15, Text.Encoding.ASCII.GetBytes("Z-Wave 2.78" & vbNullChar).Concat({CByte(1)}).ToArray)
            Case &H13 'SEND_DATA: node, length, command, options, callback ID
                Dim cmd() As Byte = f.Skip(5).Take(f(4)).ToArray
                Response(&H13, 1)
                Send(0, 0, &H13, f(6 + f(4)), If(known Or node = &HFF, 0, 1))
                Apply(node, cmd)
            Case &H14 'SEND_DATA_MULTI: count, nodes, length, command, options, callback ID
                Dim count As Integer = f(3)
                Dim targets() As Byte = f.Skip(4).Take(count).ToArray
                Dim len As Integer = f(4 + count)
                Dim cmd() As Byte = f.Skip(5 + count).Take(len).ToArray
                Response(&H14, 1)
                Send(0, 0, &H14, f(6 + count + len), If(targets.All(Function(t) Nodes.ContainsKey(t)), 0, 1))
                For Each t In targets
                    Apply(t, cmd)
                Next
            Case &H4A 'ADD_NODE_TO_NETWORK
                If node = 1 Or node = 2 Then AddNode(&H4A, node = 2)
                If node = 5 Then Status(0, &H4A, 6)
            Case &H4B 'REMOVE_NODE_FROM_NETWORK
                If node = 1 Then
                    Dim victim As Integer = Nodes.Keys.Where(Function(k) k <> OwnID).DefaultIfEmpty(0).Max
                    If victim = 0 Then
                        Status(300, &H4B, 7)
                    Else
                        SyncLock Nodes
                            Nodes.Remove(victim)
                        End SyncLock
                        Status(300, &H4B, 1)
                        Status(300, &H4B, 2)
                        Status(300, &H4B, 3, victim)
                        Status(300, &H4B, 6)
                    End If
                End If
            Case &H60 'REQUEST_NODE_INFO, answered by APPLICATION_CONTROLLER_UPDATE
                Response(&H60, 1)
                If known Then
                    Dim n As Node = Nodes(node)
                    Send(0, 0, &H49, New Byte() {&H84, node, 3 + n.Classes.Length, n.Basic, n.Generic, n.Specific}.Concat(n.Classes).ToArray)
                Else
                    Send(0, 0, &H49, &H81, node, 0)
                End If
            Case &H48 'REQUEST_NODE_NEIGHBOR_UPDATE: started, then done or failed
                Status(0, &H48, &H21)
                Status(300, &H48, If(known, &H22, &H23))
            Case &H61 'REMOVE_FAILED_NODE_ID
                Response(&H61, 0)
                If known And node <> OwnID Then
                    SyncLock Nodes
                        Nodes.Remove(node)
                    End SyncLock
                    Status(0, &H61, 1)
                Else
                    Status(0, &H61, 2)
                End If
            Case &H46 'ASSIGN_RETURN_ROUTE: source, destination
                Response(&H46, 1)
                Status(0, &H46, If(known And Nodes.ContainsKey(f(4)), 0, 1))
            Case &H47 'DELETE_RETURN_ROUTE: source
                Response(&H47, 1)
                Status(0, &H47, If(known, 0, 1))
            Case &H80 'GET_ROUTING_TABLE_LINE: every other node is a neighbour
                Response(&H80, Bitmap(node))
            Case &H42 'SET_DEFAULT
                Reset()
                Send(0, 0, &H42, node)
            Case &H50 'SET_LEARN_MODE: on gives started, then done
                If node <> 0 Then
                    Status(300, &H50, 1)
                    Status(300, &H50, 6)
                End If
            Case &H43 'NEW_CONTROLLER: send or receive gives started, then done
                If node = 1 Or node = 2 Then
                    Status(300, &H43, 2)
                    Status(300, &H43, 1)
                End If
            Case &H4D 'CONTROLLER_CHANGE: another controller becomes primary
                AddNode(&H4D, True)
            Case &H84 'STORE_HOME_ID: four bytes, own node ID
                Array.Copy(f, 3, HomeID, 0, 4)
                OwnID = f(7)
                SyncLock Nodes
                    If Not Nodes.ContainsKey(OwnID) Then Nodes(OwnID) = NewNode(&H80, 2, 2, {})
                End SyncLock
            Case &H83 'STORE_NODE_INFO: node, capability, security, reserved, basic, generic, specific
                SyncLock Nodes
                    Nodes(node) = NewNode(f(4), f(7), f(8), If(known, Nodes(node).Classes, {&H20}))
                    Nodes(node).Specific = f(9)
                End SyncLock
        End Select
    End Sub
End Class
