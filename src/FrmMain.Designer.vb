<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboType = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtIP = New System.Windows.Forms.TextBox
        Me.btnConnect = New System.Windows.Forms.Button
        Me.btnDisconnect = New System.Windows.Forms.Button
        Me.btnRegister = New System.Windows.Forms.Button
        Me.lblStatus = New System.Windows.Forms.Label
        Me.lstNodes = New System.Windows.Forms.ListBox
        Me.btnReload = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtNode = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtValue = New System.Windows.Forms.TextBox
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.btnNodeInfo = New System.Windows.Forms.Button
        Me.btnNeighbor = New System.Windows.Forms.Button
        Me.btnRemoveFailed = New System.Windows.Forms.Button
        Me.btnAddRoute = New System.Windows.Forms.Button
        Me.btnDeleteRoute = New System.Windows.Forms.Button
        Me.btnRoutingTable = New System.Windows.Forms.Button
        Me.btnSetLevel = New System.Windows.Forms.Button
        Me.btnGetLevel = New System.Windows.Forms.Button
        Me.btnSendRaw = New System.Windows.Forms.Button
        Me.btnSendFrame = New System.Windows.Forms.Button
        Me.btnPing = New System.Windows.Forms.Button
        Me.btnSendNIF = New System.Windows.Forms.Button
        Me.btnReplSend = New System.Windows.Forms.Button
        Me.btnMakePrimary = New System.Windows.Forms.Button
        Me.btnReplReceive = New System.Windows.Forms.Button
        Me.btnReplAbort = New System.Windows.Forms.Button
        Me.btnReset = New System.Windows.Forms.Button
        Me.btnRestart = New System.Windows.Forms.Button
        Me.btnSaveNodes = New System.Windows.Forms.Button
        Me.btnRestoreNodes = New System.Windows.Forms.Button
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Interface"
        '
        'cboType
        '
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.Items.AddRange(New Object() {"COM or USB", "Ethernet", "USB HID"})
        Me.cboType.Location = New System.Drawing.Point(68, 12)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(110, 21)
        Me.cboType.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(186, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(26, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Port"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(218, 12)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(50, 20)
        Me.txtPort.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(276, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(17, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "IP"
        '
        'txtIP
        '
        Me.txtIP.Text = "127.0.0.1"
        Me.txtIP.Location = New System.Drawing.Point(299, 12)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(110, 20)
        Me.txtIP.TabIndex = 5
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(417, 10)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(80, 23)
        Me.btnConnect.TabIndex = 6
        Me.btnConnect.Text = "Connect"
        '
        'btnDisconnect
        '
        Me.btnDisconnect.Location = New System.Drawing.Point(503, 10)
        Me.btnDisconnect.Name = "btnDisconnect"
        Me.btnDisconnect.Size = New System.Drawing.Size(80, 23)
        Me.btnDisconnect.TabIndex = 7
        Me.btnDisconnect.Text = "Disconnect"
        '
        'btnRegister
        '
        Me.btnRegister.Location = New System.Drawing.Point(589, 10)
        Me.btnRegister.Name = "btnRegister"
        Me.btnRegister.Size = New System.Drawing.Size(80, 23)
        Me.btnRegister.TabIndex = 8
        Me.btnRegister.Text = "Register"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 42)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(740, 13)
        Me.lblStatus.TabIndex = 9
        Me.lblStatus.Text = "Not connected"
        '
        'lstNodes
        '
        Me.lstNodes.Location = New System.Drawing.Point(12, 66)
        Me.lstNodes.Name = "lstNodes"
        Me.lstNodes.Size = New System.Drawing.Size(260, 212)
        Me.lstNodes.TabIndex = 10
        '
        'btnReload
        '
        Me.btnReload.Location = New System.Drawing.Point(12, 284)
        Me.btnReload.Name = "btnReload"
        Me.btnReload.Size = New System.Drawing.Size(80, 23)
        Me.btnReload.TabIndex = 11
        Me.btnReload.Text = "Reload"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(290, 69)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(33, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Node"
        '
        'txtNode
        '
        Me.txtNode.Location = New System.Drawing.Point(329, 66)
        Me.txtNode.Name = "txtNode"
        Me.txtNode.Size = New System.Drawing.Size(90, 20)
        Me.txtNode.TabIndex = 13
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(430, 69)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(34, 13)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Value"
        '
        'txtValue
        '
        Me.txtValue.Location = New System.Drawing.Point(470, 66)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(200, 20)
        Me.txtValue.TabIndex = 15
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(290, 96)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(110, 23)
        Me.btnAdd.TabIndex = 16
        Me.btnAdd.Text = "Add node"
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(406, 96)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(110, 23)
        Me.btnRemove.TabIndex = 17
        Me.btnRemove.Text = "Remove node"
        '
        'btnNodeInfo
        '
        Me.btnNodeInfo.Location = New System.Drawing.Point(522, 96)
        Me.btnNodeInfo.Name = "btnNodeInfo"
        Me.btnNodeInfo.Size = New System.Drawing.Size(110, 23)
        Me.btnNodeInfo.TabIndex = 18
        Me.btnNodeInfo.Text = "Node info"
        '
        'btnNeighbor
        '
        Me.btnNeighbor.Location = New System.Drawing.Point(638, 96)
        Me.btnNeighbor.Name = "btnNeighbor"
        Me.btnNeighbor.Size = New System.Drawing.Size(110, 23)
        Me.btnNeighbor.TabIndex = 19
        Me.btnNeighbor.Text = "Neighbour update"
        '
        'btnRemoveFailed
        '
        Me.btnRemoveFailed.Location = New System.Drawing.Point(290, 126)
        Me.btnRemoveFailed.Name = "btnRemoveFailed"
        Me.btnRemoveFailed.Size = New System.Drawing.Size(110, 23)
        Me.btnRemoveFailed.TabIndex = 20
        Me.btnRemoveFailed.Text = "Remove failed"
        '
        'btnAddRoute
        '
        Me.btnAddRoute.Location = New System.Drawing.Point(406, 126)
        Me.btnAddRoute.Name = "btnAddRoute"
        Me.btnAddRoute.Size = New System.Drawing.Size(110, 23)
        Me.btnAddRoute.TabIndex = 21
        Me.btnAddRoute.Text = "Add route"
        '
        'btnDeleteRoute
        '
        Me.btnDeleteRoute.Location = New System.Drawing.Point(522, 126)
        Me.btnDeleteRoute.Name = "btnDeleteRoute"
        Me.btnDeleteRoute.Size = New System.Drawing.Size(110, 23)
        Me.btnDeleteRoute.TabIndex = 22
        Me.btnDeleteRoute.Text = "Delete route"
        '
        'btnRoutingTable
        '
        Me.btnRoutingTable.Location = New System.Drawing.Point(638, 126)
        Me.btnRoutingTable.Name = "btnRoutingTable"
        Me.btnRoutingTable.Size = New System.Drawing.Size(110, 23)
        Me.btnRoutingTable.TabIndex = 23
        Me.btnRoutingTable.Text = "Routing table"
        '
        'btnSetLevel
        '
        Me.btnSetLevel.Location = New System.Drawing.Point(290, 156)
        Me.btnSetLevel.Name = "btnSetLevel"
        Me.btnSetLevel.Size = New System.Drawing.Size(110, 23)
        Me.btnSetLevel.TabIndex = 24
        Me.btnSetLevel.Text = "Set level"
        '
        'btnGetLevel
        '
        Me.btnGetLevel.Location = New System.Drawing.Point(406, 156)
        Me.btnGetLevel.Name = "btnGetLevel"
        Me.btnGetLevel.Size = New System.Drawing.Size(110, 23)
        Me.btnGetLevel.TabIndex = 25
        Me.btnGetLevel.Text = "Get level"
        '
        'btnSendRaw
        '
        Me.btnSendRaw.Location = New System.Drawing.Point(522, 156)
        Me.btnSendRaw.Name = "btnSendRaw"
        Me.btnSendRaw.Size = New System.Drawing.Size(110, 23)
        Me.btnSendRaw.TabIndex = 26
        Me.btnSendRaw.Text = "Send raw"
        '
        'btnSendFrame
        '
        Me.btnSendFrame.Location = New System.Drawing.Point(638, 156)
        Me.btnSendFrame.Name = "btnSendFrame"
        Me.btnSendFrame.Size = New System.Drawing.Size(110, 23)
        Me.btnSendFrame.TabIndex = 27
        Me.btnSendFrame.Text = "Send frame"
        '
        'btnPing
        '
        Me.btnPing.Location = New System.Drawing.Point(290, 186)
        Me.btnPing.Name = "btnPing"
        Me.btnPing.Size = New System.Drawing.Size(110, 23)
        Me.btnPing.TabIndex = 28
        Me.btnPing.Text = "Ping"
        '
        'btnSendNIF
        '
        Me.btnSendNIF.Location = New System.Drawing.Point(406, 186)
        Me.btnSendNIF.Name = "btnSendNIF"
        Me.btnSendNIF.Size = New System.Drawing.Size(110, 23)
        Me.btnSendNIF.TabIndex = 29
        Me.btnSendNIF.Text = "Send node info"
        '
        'btnReplSend
        '
        Me.btnReplSend.Location = New System.Drawing.Point(522, 186)
        Me.btnReplSend.Name = "btnReplSend"
        Me.btnReplSend.Size = New System.Drawing.Size(110, 23)
        Me.btnReplSend.TabIndex = 30
        Me.btnReplSend.Text = "Replication send"
        '
        'btnMakePrimary
        '
        Me.btnMakePrimary.Location = New System.Drawing.Point(638, 186)
        Me.btnMakePrimary.Name = "btnMakePrimary"
        Me.btnMakePrimary.Size = New System.Drawing.Size(110, 23)
        Me.btnMakePrimary.TabIndex = 31
        Me.btnMakePrimary.Text = "Make primary"
        '
        'btnReplReceive
        '
        Me.btnReplReceive.Location = New System.Drawing.Point(290, 216)
        Me.btnReplReceive.Name = "btnReplReceive"
        Me.btnReplReceive.Size = New System.Drawing.Size(110, 23)
        Me.btnReplReceive.TabIndex = 32
        Me.btnReplReceive.Text = "Replication receive"
        '
        'btnReplAbort
        '
        Me.btnReplAbort.Location = New System.Drawing.Point(406, 216)
        Me.btnReplAbort.Name = "btnReplAbort"
        Me.btnReplAbort.Size = New System.Drawing.Size(110, 23)
        Me.btnReplAbort.TabIndex = 33
        Me.btnReplAbort.Text = "Replication abort"
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(522, 216)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(110, 23)
        Me.btnReset.TabIndex = 34
        Me.btnReset.Text = "Reset"
        '
        'btnRestart
        '
        Me.btnRestart.Location = New System.Drawing.Point(638, 216)
        Me.btnRestart.Name = "btnRestart"
        Me.btnRestart.Size = New System.Drawing.Size(110, 23)
        Me.btnRestart.TabIndex = 35
        Me.btnRestart.Text = "Restart"
        '
        'btnSaveNodes
        '
        Me.btnSaveNodes.Location = New System.Drawing.Point(290, 246)
        Me.btnSaveNodes.Name = "btnSaveNodes"
        Me.btnSaveNodes.Size = New System.Drawing.Size(110, 23)
        Me.btnSaveNodes.TabIndex = 36
        Me.btnSaveNodes.Text = "Save nodes"
        '
        'btnRestoreNodes
        '
        Me.btnRestoreNodes.Location = New System.Drawing.Point(406, 246)
        Me.btnRestoreNodes.Name = "btnRestoreNodes"
        Me.btnRestoreNodes.Size = New System.Drawing.Size(110, 23)
        Me.btnRestoreNodes.TabIndex = 37
        Me.btnRestoreNodes.Text = "Restore nodes"
        '
        'txtLog
        '
        Me.txtLog.Multiline = True
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Location = New System.Drawing.Point(12, 316)
        Me.txtLog.Name = "txtLog"
        Me.txtLog.Size = New System.Drawing.Size(760, 240)
        Me.txtLog.TabIndex = 38
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 568)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtIP)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.btnDisconnect)
        Me.Controls.Add(Me.btnRegister)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lstNodes)
        Me.Controls.Add(Me.btnReload)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtNode)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtValue)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnRemove)
        Me.Controls.Add(Me.btnNodeInfo)
        Me.Controls.Add(Me.btnNeighbor)
        Me.Controls.Add(Me.btnRemoveFailed)
        Me.Controls.Add(Me.btnAddRoute)
        Me.Controls.Add(Me.btnDeleteRoute)
        Me.Controls.Add(Me.btnRoutingTable)
        Me.Controls.Add(Me.btnSetLevel)
        Me.Controls.Add(Me.btnGetLevel)
        Me.Controls.Add(Me.btnSendRaw)
        Me.Controls.Add(Me.btnSendFrame)
        Me.Controls.Add(Me.btnPing)
        Me.Controls.Add(Me.btnSendNIF)
        Me.Controls.Add(Me.btnReplSend)
        Me.Controls.Add(Me.btnMakePrimary)
        Me.Controls.Add(Me.btnReplReceive)
        Me.Controls.Add(Me.btnReplAbort)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.btnRestart)
        Me.Controls.Add(Me.btnSaveNodes)
        Me.Controls.Add(Me.btnRestoreNodes)
        Me.Controls.Add(Me.txtLog)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZTool"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents btnDisconnect As System.Windows.Forms.Button
    Friend WithEvents btnRegister As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lstNodes As System.Windows.Forms.ListBox
    Friend WithEvents btnReload As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtNode As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents btnNodeInfo As System.Windows.Forms.Button
    Friend WithEvents btnNeighbor As System.Windows.Forms.Button
    Friend WithEvents btnRemoveFailed As System.Windows.Forms.Button
    Friend WithEvents btnAddRoute As System.Windows.Forms.Button
    Friend WithEvents btnDeleteRoute As System.Windows.Forms.Button
    Friend WithEvents btnRoutingTable As System.Windows.Forms.Button
    Friend WithEvents btnSetLevel As System.Windows.Forms.Button
    Friend WithEvents btnGetLevel As System.Windows.Forms.Button
    Friend WithEvents btnSendRaw As System.Windows.Forms.Button
    Friend WithEvents btnSendFrame As System.Windows.Forms.Button
    Friend WithEvents btnPing As System.Windows.Forms.Button
    Friend WithEvents btnSendNIF As System.Windows.Forms.Button
    Friend WithEvents btnReplSend As System.Windows.Forms.Button
    Friend WithEvents btnMakePrimary As System.Windows.Forms.Button
    Friend WithEvents btnReplReceive As System.Windows.Forms.Button
    Friend WithEvents btnReplAbort As System.Windows.Forms.Button
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents btnRestart As System.Windows.Forms.Button
    Friend WithEvents btnSaveNodes As System.Windows.Forms.Button
    Friend WithEvents btnRestoreNodes As System.Windows.Forms.Button
    Friend WithEvents txtLog As System.Windows.Forms.TextBox

End Class
