<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmMain

    Private components As System.ComponentModel.IContainer
    Friend WithEvents Btn_Cmd_DownLoadPar As System.Windows.Forms.ToolStripButton

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.Btn_Cmd_DownLoadPar = New System.Windows.Forms.ToolStripButton()
        Me.CrlComm = New EBC_ValveCfg.CrlComm()
        Me.Ckb_CmdCompleteSequence = New System.Windows.Forms.CheckBox()
        Me.Ctlr_Userlevel_Main = New EBC_ValveCfg.Ctlr_Userlevel()
        Me.PictureBox_Main = New System.Windows.Forms.PictureBox()
        Me.CrlDiagnostic_Bar = New EBC_ValveCfg.CrlDiagnostic()
        Me.Ctr_ForceValue1 = New EBC_ValveCfg.Ctr_ForceValue()
        Me.TabCtrl_Pages = New System.Windows.Forms.TabControl()
        Me.TabPg_Empty = New System.Windows.Forms.TabPage()
        Me.PictureBox_TabPages = New System.Windows.Forms.PictureBox()
        Me.CrlParam_All = New EBC_ValveCfg.CrlParam()
        Me.CrlMonitor = New EBC_ValveCfg.CrlMonitor()
        Me.PrintParameters = New System.Drawing.Printing.PrintDocument()
        Me.Timer_OnTime_Start = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Items.Add(Me.Btn_Cmd_DownLoadPar)
        Me.Btn_Cmd_DownLoadPar.Text = "Download parameters"
        '
        Me.CrlComm.Location = New System.Drawing.Point(5, 30)
        Me.CrlComm.Size = New System.Drawing.Size(420, 32)
        Me.Ckb_CmdCompleteSequence.Text = "Complete sequence"
        Me.Ckb_CmdCompleteSequence.Location = New System.Drawing.Point(430, 34)
        Me.Ckb_CmdCompleteSequence.AutoSize = True
        Me.Ctlr_Userlevel_Main.Location = New System.Drawing.Point(600, 38)
        Me.Ctlr_Userlevel_Main.AutoSize = True
        Me.PictureBox_Main.Location = New System.Drawing.Point(780, 30)
        Me.PictureBox_Main.Size = New System.Drawing.Size(100, 60)
        Me.CrlDiagnostic_Bar.Size = New System.Drawing.Size(200, 24)
        Me.Ctr_ForceValue1.Location = New System.Drawing.Point(5, 64)
        Me.Ctr_ForceValue1.Size = New System.Drawing.Size(300, 32)
        '
        'TabCtrl_Pages
        '
        Me.TabPg_Empty.Name = "TabPg_Empty"
        Me.TabPg_Empty.Text = "Pages"
        Me.PictureBox_TabPages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabPg_Empty.Controls.Add(Me.PictureBox_TabPages)
        Me.TabCtrl_Pages.Controls.Add(Me.TabPg_Empty)
        Me.TabCtrl_Pages.Location = New System.Drawing.Point(5, 100)
        Me.TabCtrl_Pages.Size = New System.Drawing.Size(300, 450)
        '
        Me.CrlParam_All.Location = New System.Drawing.Point(310, 100)
        Me.CrlParam_All.Size = New System.Drawing.Size(570, 260)
        Me.CrlMonitor.Location = New System.Drawing.Point(310, 365)
        Me.CrlMonitor.Size = New System.Drawing.Size(570, 185)
        '
        Me.Timer_OnTime_Start.Interval = 500
        Me.Timer_OnTime_Start.Enabled = True
        '
        'FrmMain
        '
        Me.ClientSize = New System.Drawing.Size(890, 560)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.ToolStrip1, Me.CrlComm, Me.Ckb_CmdCompleteSequence,
            Me.Ctlr_Userlevel_Main, Me.PictureBox_Main, Me.CrlDiagnostic_Bar, Me.Ctr_ForceValue1, Me.TabCtrl_Pages,
            Me.CrlParam_All, Me.CrlMonitor})
        Me.Name = "FrmMain"
        Me.Text = "EBC Valve Configuration"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
