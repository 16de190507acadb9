''' <summary>
''' Modal dialog that shows zwave1's add-node status as it changes. Load writes the current status
''' to the text box and starts a 500 ms timer, and each tick refreshes that text. The dialog closes
''' with OK once the status equals ADD_NODE_STATUS_DONE. Cancel stops the timer before closing with
''' Cancel; otherwise the timer stops only when the done status is seen.
''' </summary>
Public Class DlgStatus
    Private WithEvents tmr As New Timer

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        tmr.Stop()
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub status_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Txtstatus.Text = zwave1.AddNodeStatus.ToString
        tmr.Interval = 500
        tmr.Start()
    End Sub

    Private Sub tmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr.Tick
        Txtstatus.Text = zwave1.AddNodeStatus.ToString
        If zwave1.AddNodeStatus = ZwaveAPI.new_node_status_values.ADD_NODE_STATUS_DONE Then
            tmr.Stop()
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
End Class
