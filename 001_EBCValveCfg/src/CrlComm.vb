''' <summary>
''' Wraps one ClsHwCom in a bar with a demo checkbox, a port box, an open/close button and a status
''' label. CommOpCl opens the link on the port box's text or closes it, then refreshes the status
''' text. The same refresh runs on each tick of the comm check timer. CommFixComm called before
''' AutoStart pins the port choice, and CommChk_push and CommChk_pop save and restore the timer's
''' state around other work.
''' </summary>
Public Class CrlComm
    Inherits UserControl

    ''' <summary>
    ''' Public, so the forms and the tests reach the link through this control.
    ''' </summary>
    Public vCom As New ClsHwCom
    Public Cbk_Demo As New CheckBox With {.Text = "Demo", .AutoSize = True}
    Friend Cmb_Port As New ComboBox With {.Width = 100}
    Friend WithEvents Btn_OpCl As New Button With {.Text = "Open"}
    Friend Lbl_Status As New Label With {.Text = "Closed", .AutoSize = True}
    'comm check: shows whether the link is open
    Private WithEvents Tmr_CommChk As New Timer With {.Interval = 500}
    ''' <summary>
    ''' Empty means no fixed port, so AutoStart selects the first port found.
    ''' </summary>
    Private FixedPort As String = ""
    ''' <summary>
    ''' Holds one saved state only, so a second push before a pop overwrites the first.
    ''' </summary>
    Private SavedCommChk As Boolean

    Public Sub New()
        Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        flow.Controls.AddRange(New Control() {Cbk_Demo, Cmb_Port, Btn_OpCl, Lbl_Status})
        Me.Controls.Add(flow)
    End Sub

    Public Sub CommFixComm(ByVal port As String)
        FixedPort = port
        Cmb_Port.Text = port
    End Sub

    'fills the list with the machine's serial ports and selects the fixed port, else the first
    Public Sub AutoStart()
        Cmb_Port.Items.Clear()
        ' A fixed port is set as text even when it is not among the ports found.
        Cmb_Port.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
        If FixedPort <> "" Then
            Cmb_Port.Text = FixedPort
        ElseIf Cmb_Port.Items.Count > 0 Then
            Cmb_Port.SelectedIndex = 0
        End If
    End Sub

    Public Sub CommOpCl(ByVal open As Boolean)
        If open Then
            vCom.Open(Cmb_Port.Text)
            ' FindForm gives Nothing until the control sits on a form, and then the timer is left
            ' as it was.
            Dim main As FrmMain = TryCast(Me.FindForm(), FrmMain)
            'complete sequence: the comm check goes on with the link
            If main IsNot Nothing AndAlso main.Ckb_CmdCompleteSequence.Checked Then Tmr_CommChk.Enabled = True
        Else
            vCom.Close()
        End If
        ShowStatus()
    End Sub

    Public Sub CommChk_push(ByVal enable As Boolean)
        SavedCommChk = Tmr_CommChk.Enabled
        Tmr_CommChk.Enabled = enable
    End Sub

    Public Sub CommChk_pop()
        Tmr_CommChk.Enabled = SavedCommChk
    End Sub

    ''' <summary>
    ''' Also called directly after opening or closing, so the status shows without waiting for a
    ''' tick.
    ''' </summary>
    Private Sub ShowStatus() Handles Tmr_CommChk.Tick
        Lbl_Status.Text = If(vCom.IsOpen, "Open " + Cmb_Port.Text, "Closed")
        Btn_OpCl.Text = If(vCom.IsOpen, "Close", "Open")
    End Sub

    Private Sub Btn_OpCl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Btn_OpCl.Click
        ' The button toggles the link: open when closed, closed when open.
        CommOpCl(Not vCom.IsOpen)
    End Sub
End Class
