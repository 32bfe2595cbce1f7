''' <summary>
''' Shows monitor subscriptions in a read-only grid and polls them every 200 ms through the ClsHwCom
''' given to ListAddMon. Each tick calls Cmd_GetMon for each subscription and then repaints the
''' grid. A tick does nothing while monitoring is off, while suspended, or while the link is missing
''' or closed. After the list changes, update_datasource has to be called before the grid shows the
''' change.
''' </summary>
Public Class CrlMonitor
    Inherits UserControl

    Public Property SetForAutomatedTest As Boolean

    Private vCom As ClsHwCom
    Private ReadOnly MonList As New List(Of ClsHwCom.MonitorSubscription)
    Friend Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
    ''' <summary>
    ''' Enabled from construction; ticks return early until ListAddMon supplies a communicator.
    ''' </summary>
    Private WithEvents Tmr_Monitor As New Timer With {.Interval = 200, .Enabled = True}
    Private Monitoring As Boolean = True
    ''' <summary>
    ''' Holds one saved state only, as in CrlComm.
    ''' </summary>
    Private SavedMonitoring As Boolean
    Private Suspended As Boolean

    Public Sub New()
        Me.Controls.Add(Grid)
    End Sub

    Public Sub ListClear()
        MonList.Clear()
    End Sub

    Public Sub ListAddMon(ByVal com As ClsHwCom, ByVal arr As ClsHwCom.MonitorSubscription())
        ' The last call's communicator serves every subscription in the list.
        vCom = com
        MonList.AddRange(arr)
    End Sub

    Public Sub update_datasource()
        ' Unbinding first forces the grid to rebind to the new snapshot array, whose elements are
        ' the same subscription objects as in MonList.
        Grid.DataSource = Nothing
        Grid.DataSource = MonList.ToArray()
    End Sub

    Public Sub Monitor_Suspend(ByVal suspend As Boolean)
        Suspended = suspend
    End Sub

    Public Sub Monitor_push(ByVal enable As Boolean)
        SavedMonitoring = Monitoring
        Monitoring = enable
    End Sub

    Public Sub Monitor_pop()
        Monitoring = SavedMonitoring
    End Sub

    Private Sub Tmr_Monitor_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tmr_Monitor.Tick
        If Not Monitoring OrElse Suspended OrElse vCom Is Nothing OrElse Not vCom.IsOpen Then Return
        For Each mon As ClsHwCom.MonitorSubscription In MonList
            vCom.Cmd_GetMon(mon)
        Next
        ' Repaints from the bound objects, so changes made to them during the tick appear.
        Grid.Refresh()
    End Sub
End Class
