''' <summary>
''' Sends a force-reference command on every change of the number box or the Force checkbox, with
''' the checkbox state and the box value. The box allows -1000 to 1000 with two decimals. Changes
''' are ignored until SetCommunicator supplies a link.
''' </summary>
Public Class Ctr_ForceValue
    Inherits UserControl

    Private vCom As ClsHwCom
    Friend WithEvents Num_Value As New NumericUpDown With {.DecimalPlaces = 2, .Minimum = -1000, .Maximum = 1000, .Width = 80}
    Friend WithEvents Ckb_Force As New CheckBox With {.Text = "Force", .AutoSize = True}

    Public Sub New()
        Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        flow.Controls.AddRange(New Control() {Num_Value, Ckb_Force})
        Me.Controls.Add(flow)
    End Sub

    Public Sub SetCommunicator(ByVal com As ClsHwCom)
        vCom = com
    End Sub

    Private Sub Force_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles Ckb_Force.CheckedChanged, Num_Value.ValueChanged
        If vCom IsNot Nothing Then vCom.Cmd_ForceRef(Ckb_Force.Checked, 0, CDbl(Num_Value.Value), 0)
    End Sub
End Class
