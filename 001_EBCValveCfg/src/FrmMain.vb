Imports EBCLib.Communication.EBCProtocol

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared file manager used here to show logged errors, load the configuration, and load or
    ''' store parameter sets. It fills RecParAR when a set is loaded.
    ''' </summary>
    Public FileMan As New ClsFileMng
    ''' <summary>
    ''' Recorder for parameter changes. It is created at the end of FrmMain_Load, after the window
    ''' title is final, so it is Nothing during earlier startup steps.
    ''' </summary>
    Public Logs_ParametersChanges As Cls_Recorder
    ''' <summary>
    ''' Request to start the TCP service. FrmMain_Load sets it unless the run mode is USE_REMOTE.
    ''' The first Timer_OnTime_Start tick consumes it once and clears it, so the service is created
    ''' only after the form has loaded.
    ''' </summary>
    Private _TcpStartReq As Boolean

    ''' <summary>
    ''' Declared WithEvents so its StartConnection, StartProgram, CommOpCl and other events reach
    ''' the Clients* handlers below. It stays Nothing until the timer tick creates it, which is why
    ''' FrmMain_FormClosing checks it before calling OnStop.
    ''' </summary>
    Private WithEvents SrvService As clsTCPservice

    Public frmServer As New FrmServerCon
    ''' <summary>
    ''' Boot update window. It is non-Nothing only while an update session started by StartProgram
    ''' is open, and it is set back to Nothing once a named automated download has finished.
    ''' </summary>
    Public frmBoot As FrmBootUpdate
    ''' <summary>
    ''' Set only when a configuration file was given and the run mode is REMOTE_USED. It is cleared
    ''' after the startup attempt, except when that attempt throws, in which case it stays True.
    ''' </summary>
    Public ConnectAndDownloadAtStartup As Boolean
    Public ConnectAndDownloadAtStartupFile As String
    Public Arg_Comm As String
    Public Arg_IPaddr As String

    ''' <summary>
    ''' Snapshot of the finished window title, taken in FrmMain_Load. It is reused as the header
    ''' text of the printed parameter listing.
    ''' </summary>
    Public FormMainText As String

    ''' <summary>
    ''' Current parameter set. File loads fill it, the download paths send its ParmList to the board
    ''' in order, and save and print read it.
    ''' </summary>
    Friend RecParAR As New ClsStoreSet
    ''' <summary>
    ''' Monitor subscriptions. They are filled together with the parameter list by
    ''' FileMan.LoadParMon on the first client connection, then handed to CrlMonitor.
    ''' </summary>
    Private MonAR As ClsHwCom.MonitorSubscription()

    'simplified print flag
    Dim simplified As Boolean

    'server implementaion for remote clients
    Private WithEvents vCom As ClsHwCom

    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents CrlMonitor As EBC_ValveCfg.CrlMonitor
    Friend WithEvents CrlComm As EBC_ValveCfg.CrlComm
    Friend WithEvents PictureBox_Main As System.Windows.Forms.PictureBox
    Friend WithEvents Ckb_CmdCompleteSequence As System.Windows.Forms.CheckBox
    Friend WithEvents CrlDiagnostic_Bar As EBC_ValveCfg.CrlDiagnostic
    ''' <summary>
    ''' Printing goes through this document's PrintPage handler, which draws the lines returned by
    ''' PdfPrint.PrintLines for RecParAR.
    ''' </summary>
    Friend WithEvents PrintParameters As System.Drawing.Printing.PrintDocument
    Friend WithEvents Ctlr_Userlevel_Main As EBC_ValveCfg.Ctlr_Userlevel
    Friend WithEvents Timer_OnTime_Start As System.Windows.Forms.Timer
    Friend WithEvents Ctr_ForceValue1 As EBC_ValveCfg.Ctr_ForceValue
    Friend WithEvents TabCtrl_Pages As System.Windows.Forms.TabControl
    Friend WithEvents TabPg_Empty As System.Windows.Forms.TabPage
    Friend WithEvents PictureBox_TabPages As System.Windows.Forms.PictureBox
    Friend WithEvents CrlParam_All As EBC_ValveCfg.CrlParam

    ''' <summary>
    ''' Each delegate matches one handler's exact signature, so the handler can pass itself to
    ''' Me.Invoke and be re-entered on the UI thread.
    ''' </summary>
    Private Delegate Sub ClientsShowWindow_CallBack(ByVal sender As Object, ByVal e As System.EventArgs)
    Private Delegate Sub ClientsShowProgUpd_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Private Delegate Sub ClientsCommOpCl_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd)
    Private Delegate Sub ClientsParameterFileLoad_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Private Delegate Sub ClientsParameterFileSave_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Private Delegate Sub ClientsParameterPrint_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Private Delegate Sub ClientsBoardParEEWrite_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Private Delegate Sub ClientsValueParamSet_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Private Delegate Sub ClientsValueParamSearch_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Private Delegate Sub ClientsValueParam_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Private Delegate Sub ClientsCmd_ForceRef_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd)
    Private Delegate Sub ClientsCmd_DrvEnable_CallBack(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd)

    'server implementaion for remote clients
    Private Sub ClientsShowWindow(ByVal sender As Object, ByVal e As EventArgs) Handles SrvService.StartConnection
        ' SrvService raises its events off the UI thread. Control.Invoke runs the handler again on
        ' the UI thread and blocks the caller until it finishes, so anything written into e is
        ' already set when Invoke returns.
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsShowWindow_CallBack(AddressOf ClientsShowWindow)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If

        frmServer.Show()
        ' The parameter and monitor setup below runs only while frmServer reports its first call;
        ' later connections just show the window again.
        If frmServer.IsFirstCall = True Then
            'force ParCheck for automated test
            Me.CrlMonitor.SetForAutomatedTest = True
            ' force the automated start
            Me.CrlComm.AutoStart()

            ' Parameter list and monitor array are loaded together. Both controls are cleared
            ' before they are refilled, so repeated loads do not accumulate duplicate entries.
            FileMan.LoadParMon(RecParAR.Param.ParmList, MonAR)

            ' reset existing lists and load again
            ' from list into parameter controller
            Me.CrlParam_All.ListClear()
            With Me.CrlComm
                Me.CrlParam_All.ListAddPar(.vCom, RecParAR.Param.ParmList)
            End With
            ' from list into monitor controller
            Me.CrlMonitor.ListClear()
            With Me.CrlComm
                Me.CrlMonitor.ListAddMon(.vCom, MonAR)
            End With
            ' The monitor's data source is refreshed only after ListAddMon, so the view shows the
            ' newly added subscriptions.
            Me.CrlMonitor.update_datasource()
        End If
    End Sub
    Private Sub ClientsShowProgUpd(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm) Handles SrvService.StartProgram
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsShowProgUpd_CallBack(AddressOf ClientsShowProgUpd)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If

        'enter updating procedure

        If IsNothing(frmBoot) Then
            ' Monitoring is suspended, and monitor and comm-check polling are pushed as off,
            ' before the boot window receives the same vCom. The matching pops after the download
            ' restore the earlier states.
            Me.CrlMonitor.Monitor_Suspend(True)
            Me.CrlMonitor.Monitor_push(False)
            Me.CrlComm.CommChk_push(False)
            System.Threading.Thread.Sleep(1000)
            frmBoot = New FrmBootUpdate
            frmBoot.vCom = Me.CrlComm.vCom
            frmBoot.Show()
        End If
        ' An empty NameParm only opens the boot window and leaves it open. A non-empty name runs
        ' the automated download and then tears the session down.
        If e.NameParm <> "" Then
            If frmBoot.AutomatedDownload(e.NameParm) = True Then
                ' The download outcome is written to the sending service's _EventResult, not into
                ' e.
                DirectCast(sender, clsTCPservice)._EventResult = SendEventArgsClsSrv.enResult.OK
            Else
                DirectCast(sender, clsTCPservice)._EventResult = SendEventArgsClsSrv.enResult.NOTOK
            End If
            'close procedure
            frmBoot.Close()
            frmBoot.Dispose()
            frmBoot = Nothing
            Me.CrlComm.CommOpCl(True)
            Me.CrlMonitor.Monitor_pop()
            Me.CrlComm.CommChk_pop()
            Me.CrlMonitor.Monitor_Suspend(False)
        End If
    End Sub
    Public Sub ClientsCommOpCl(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd) Handles SrvService.CommOpCl
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsCommOpCl_CallBack(AddressOf ClientsCommOpCl)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If

        ' Enb True opens communication and False closes it. A zero board type or EE size leaves
        ' the current vCom setting unchanged.
        If e.Enb = True Then
            If e._board_tp <> 0 Then Me.CrlComm.vCom.BoardType = e._board_tp
            If e._EE_Size <> 0 Then Me.CrlComm.vCom.BoardTBootType = e._EE_Size
            'if Comm is equal to "" do auto
            If e.Comm <> "" Then Me.CrlComm.CommFixComm(e.Comm)
            ' Quick open runs CommOpCl with the complete-sequence box unchecked, then restores the
            ' box. For example, a checked box is unchecked for the open and checked again
            ' afterwards.
            If e.Quichly = True Then
                Dim currentstatus As Boolean
                currentstatus = Me.Ckb_CmdCompleteSequence.Checked
                Me.Ckb_CmdCompleteSequence.Checked = False
                Me.CrlComm.CommOpCl(True)
                Me.Ckb_CmdCompleteSequence.Checked = currentstatus
            Else
                Me.CrlComm.CommOpCl(True)
            End If
        Else
            Me.CrlComm.CommOpCl(False)
        End If
    End Sub

    Public Sub ClientsParameterFileLoad(ByVal sender As Object, ByVal e As SendEventArgsClsSrv) Handles SrvService.ClientsParameterFileLoad
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsParameterFileLoad_CallBack(AddressOf ClientsParameterFileLoad)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If
        ' A successful load rebuilds the parameter list and then sends the set to the board
        ' through the same routine as the download button. The client chooses whether calibration
        ' and configuration data are loaded.
        Select Case FileMan.LoadByFileName(e.NameFile, Me.RecParAR, Me.CrlComm.Cbk_Demo.Checked, 1, e.Par_LD_Cal, e.Par_LD_Cfg)
            Case ClsFileMng.eFileResult.OK
                e.Res = SendEventArgsClsSrv.enResult.OK
                Me.CrlParam_All.ListClear()
                With Me.CrlComm
                    Me.CrlParam_All.ListAddPar(.vCom, RecParAR.Param.ParmList)
                End With
                Call Me.Btn_Cmd_DownLoadPar_Click(Me, New EventArgs())
            Case ClsFileMng.eFileResult.FILENOTCOMPATIBLE
                e.Res = SendEventArgsClsSrv.enResult.FILENOTCOMPATIBLE
            ' Every result other than OK or FILENOTCOMPATIBLE is reported to the client as
            ' FILENOTFOUD.
            Case Else
                e.Res = SendEventArgsClsSrv.enResult.FILENOTFOUD
        End Select
    End Sub

    Public Sub ClientsParameterFileSave(ByVal sender As Object, ByVal e As SendEventArgsClsSrv) Handles SrvService.ClientsParameterFileSave
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsParameterFileSave_CallBack(AddressOf ClientsParameterFileSave)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If
        ' The PDF is written only when the store succeeds. It reuses the stored file's name with a
        ' .pdf extension, so "set.cfg" produces "set.pdf".
        If FileMan.StoreByFileName(e.NameFile, Me.RecParAR) = True Then
            'pdf generation - parameter values only
            If e.Create_PDF = True Then
                Dim pdfprt As PdfPrint = New PdfPrint(Me)
                Call pdfprt.PrintPdf(Me.RecParAR, True, IO.Path.ChangeExtension(e.NameFile, ".pdf"))
            End If
            e.Res = SendEventArgsClsSrv.enResult.OK

        Else
            ' A failed store is also reported as FILENOTFOUD.
            e.Res = SendEventArgsClsSrv.enResult.FILENOTFOUD
        End If
    End Sub

    Public Sub ClientsParameterPrint(ByVal sender As Object, ByVal e As SendEventArgsClsSrv) Handles SrvService.ClientsParameterPrint
        'XPS generation
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsParameterPrint_CallBack(AddressOf ClientsParameterPrint)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If
        ' This is the only place in the file that sets simplified, so every print after a client
        ' request draws the simplified listing. The client's file name becomes both the print file
        ' and the document name.
        simplified = True
        Me.PrintParameters.PrinterSettings.PrintFileName = e.NameFile
        Me.PrintParameters.DocumentName = e.NameFile
        ' Print raises PrintParameters_PrintPage, which draws the lines. The client always
        ' receives OK from this handler.
        Me.PrintParameters.Print()
        e.Res = SendEventArgsClsSrv.enResult.OK
    End Sub

    Public Sub ClientsBoardParEEWrite(ByVal sender As Object, ByVal e As SendEventArgsClsSrv) Handles SrvService.ClientsBoardParEEWrite
        'access parameters
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsBoardParEEWrite_CallBack(AddressOf ClientsBoardParEEWrite)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If
        'update current values from param list
        Dim res As Boolean = True
        Dim cnt As Integer = 0
        ' Parameters are sent in list order, and the loop stops at the first failure. With 10
        ' parameters and the third failing, the loop exits with cnt = 3, and the message reads
        ' "2/10 sent".
        While res = True And cnt < RecParAR.Param.ParmList.Length
            res = res And Me.CrlComm.vCom.Cmd_SetPar(RecParAR.Param.ParmList(cnt))
            cnt = cnt + 1
        End While
        If res = False Then
            MsgBox(String.Format("Unable to send all parameters, {0}/{1} sent", cnt - 1, RecParAR.Param.ParmList.Length))
            e.Res = SendEventArgsClsSrv.enResult.NOTOK
            Return
        End If
        ' There is a short pause after the last Cmd_SetPar before Cmd_UpdateParAll is sent. A
        ' failure at either step ends the handler with NOTOK and stores nothing.
        System.Threading.Thread.Sleep(100)
        res = res And Me.CrlComm.vCom.Cmd_UpdateParAll()
        If res = False Then
            MsgBox("Cmd_UpdateParAll failed")
            e.Res = SendEventArgsClsSrv.enResult.NOTOK
            Return
        End If
        'store and exit
        Select Case e.StoreType
            ' A single PAR, USER or CALIB store issues one Cmd_EEStore, and its result becomes
            ' e.Res.
            Case ClsHwCom.en_Store.enSTORE_PAR, ClsHwCom.en_Store.enSTORE_USER, ClsHwCom.en_Store.enSTORE_CALIB
                Dim res1 As Boolean = True
                res1 = Me.CrlComm.vCom.Cmd_EEStore(e.StoreType)
                e.Res = IIf(res1, SendEventArgsClsSrv.enResult.OK, SendEventArgsClsSrv.enResult.NOTOK)
            Case ClsHwCom.en_Store.enSTORE_ALL
                ' Store-all writes PAR, USER and CALIB in that order, with 300 ms between them.
                ' Because VB And does not short-circuit, all three stores are attempted even after
                ' one fails, and OK is returned only if all three succeeded.
                Dim res1 As Boolean = True
                res1 = res1 And Me.CrlComm.vCom.Cmd_EEStore(ClsHwCom.en_Store.enSTORE_PAR)
                System.Threading.Thread.Sleep(300)
                res1 = res1 And Me.CrlComm.vCom.Cmd_EEStore(ClsHwCom.en_Store.enSTORE_USER)
                System.Threading.Thread.Sleep(300)
                res1 = res1 And Me.CrlComm.vCom.Cmd_EEStore(ClsHwCom.en_Store.enSTORE_CALIB)
                System.Threading.Thread.Sleep(300)
                e.Res = IIf(res1, SendEventArgsClsSrv.enResult.OK, SendEventArgsClsSrv.enResult.NOTOK)
            Case Else
                ' Any other StoreType returns NOTOK without sending a store command.
                e.Res = SendEventArgsClsSrv.enResult.NOTOK
        End Select
    End Sub

    Public Sub ClientsValueParamSet(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm) Handles SrvService.ValueParamSet
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsValueParamSet_CallBack(AddressOf ClientsValueParamSet)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If

        ' The parameter control's result is passed straight back to the client.
        e.Res = Me.CrlParam_All.ValueParamSet(e.NameParm, e.Obj)
    End Sub

    Public Sub ClientsValueParamSearch(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm) Handles SrvService.SearchParam
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsValueParamSearch_CallBack(AddressOf ClientsValueParamSearch)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If

        ' Both the parameter descriptor and its value are looked up by name. ClientsValueParam
        ' does exactly the same for the ValueParam event.
        e.cPar = Me.CrlParam_All.SearchParam(e.NameParm)
        e.Obj = Me.CrlParam_All.ValueParam(e.NameParm)
    End Sub

    Public Sub ClientsValueParam(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm) Handles SrvService.ValueParam
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsValueParam_CallBack(AddressOf ClientsValueParam)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If

        e.cPar = Me.CrlParam_All.SearchParam(e.NameParm)
        e.Obj = Me.CrlParam_All.ValueParam(e.NameParm)
    End Sub

    Public Sub ClientsCmd_ForceRef(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd) Handles SrvService.ClientsCmd_ForceRef
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsCmd_ForceRef_CallBack(AddressOf ClientsCmd_ForceRef)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If
        ' The force-reference request is forwarded to the communicator unchanged, and nothing is
        ' written back into e.
        Me.CrlComm.vCom.Cmd_ForceRef(e.Enb, e.sel, e.val, e.time)
    End Sub

    Public Sub ClientsCmd_DrvEnable(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd) Handles SrvService.ClientsCmd_DrvEnable
        If Me.InvokeRequired Then
            ' This is a worker thread so delegate the task.
            Dim d As New ClientsCmd_DrvEnable_CallBack(AddressOf ClientsCmd_DrvEnable)
            Me.Invoke(d, New Object() {sender, e})
            Return
        End If
        ' Drive enable is forwarded as is, with no result reported to the client.
        Me.CrlComm.vCom.Cmd_DrvEnable(e.Enb)
    End Sub

    Private Sub FrmMain_Load(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles MyBase.Load


        ' Invariant culture makes number formatting and parsing on this thread independent of the
        ' system locale, so decimals always use "." rather than ",".
        System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = Globalization.CultureInfo.InvariantCulture

        ' The title is built step by step: version, run mode, a key marker, COM port, IP,
        ' configuration file and instance number, each appended only when present.
        Me.Text = Me.Text + " Rev. " + My.Application.Info.Version.ToString

        With My.Application
            Select Case .Run_mode
                Case My.MyApplication.En_AppRunMode.REMOTE_USED
                    ' In REMOTE_USED mode a tray icon is added to components, so it is released
                    ' together with them when the form closes.
                    Dim nfi As New NotifyIcon(Me.components)
                    Me.Icon = My.Resources.Remote
                    nfi.Icon = My.Resources.Remote
                    nfi.Visible = True
                    Me.Text = Me.Text + " : Remote"
                    Me.BackColor = Color.Aquamarine
                Case My.MyApplication.En_AppRunMode.USE_REMOTE
                    Me.Text = Me.Text + " : Master"
            End Select
            ''ACTIVATIONCODE
            If .Run_ACode <> "" Then
                ' Only a marker is added to the title; the activation code itself is never shown.
                Me.Text = Me.Text + " : Key"
            End If

            If .Run_COM <> "" Then
                Me.Text = Me.Text + " : " + .Run_COM
            End If
            If .Run_IP <> "" Then
                Me.Text = Me.Text + " : " + .Run_IP
            End If
            If .Run_ConfFile <> "" Then
                Me.Text = Me.Text + " : " + .Run_ConfFile
            End If
            ' Instance numbers 1 to 4 pick a background colour, and other values keep the current
            ' one. In the Else branch the value is 0, so no case matches and the title ends with "
            ' ->0".
            If .Run_MultiInst <> 0 Then
                Me.Text = Me.Text + " ->" + .Run_MultiInst.ToString
                Select Case .Run_MultiInst
                    Case 1
                        Me.BackColor = Color.Aquamarine
                    Case 2
                        Me.BackColor = Color.Beige
                    Case 3
                        Me.BackColor = Color.Coral
                    Case 4
                        Me.BackColor = Color.Green
                End Select
            Else
                Me.Text = Me.Text + " ->" + .Run_MultiInst.ToString
                Select Case .Run_MultiInst
                    Case 1
                        Me.BackColor = Color.Aquamarine
                    Case 2
                        Me.BackColor = Color.Beige
                    Case 3
                        Me.BackColor = Color.Coral
                    Case 4
                        Me.BackColor = Color.Green
                End Select
            End If
        End With

        ' Captured after every title suffix has been appended.
        FormMainText = Me.Text
        'show error messages from log and messages
        FileMan.ShowErrMessage()
        FileMan.LoadConfig()

        'NEW FRIENDLY CONFIGURATION
        Me.vCom = Me.CrlComm.vCom

        ' The force value control shares the same communicator as CrlComm and the TCP service.
        Me.Ctr_ForceValue1.SetCommunicator(Me.CrlComm.vCom)
        ''ACTIVATIONCODE
        If My.Application.Run_ACode = "A55A49" Then
            ' Two specific activation codes select the DEVELOPER and PROD levels. Any other code
            ' falls back to USER.
            Me.Ctlr_Userlevel_Main.setlevel(Ctlr_Userlevel.enUI_Level.DEVELOPER)
        ElseIf My.Application.Run_ACode = "AA4955" Then
            Me.Ctlr_Userlevel_Main.setlevel(Ctlr_Userlevel.enUI_Level.PROD)
        Else
            If My.Application.Run_ACode = "Dol125" Then
                ' One further code adds the parameter read/write special right before the USER
                ' level is applied.
                Me.Ctlr_Userlevel_Main.setlevel_SpecialRight_Set(Ctlr_Userlevel.enUI_SpecRight.PARM_RDWR)
            End If
            Me.Ctlr_Userlevel_Main.setlevel(Ctlr_Userlevel.enUI_Level.USER)
        End If

        'acquire startup parameters
        If My.Application.Run_ConfFile <> "" And My.Application.Run_mode = My.MyApplication.En_AppRunMode.REMOTE_USED Then
            ' Autoconnect at startup needs both a configuration file and the REMOTE_USED run mode.
            Me.ConnectAndDownloadAtStartupFile = My.Application.Run_ConfFile
            Me.ConnectAndDownloadAtStartup = True
        End If
        Me.Arg_Comm = My.Application.Run_COM
        Me.Arg_IPaddr = My.Application.Run_IP

        ' The diagnostic bar is placed 100 pixels to the right of the toolstrip, on the same row.
        Me.CrlDiagnostic_Bar.Location = New Point(Me.ToolStrip1.Location.X + Me.ToolStrip1.Width + 100,
                                                   Me.ToolStrip1.Location.Y)

        ' In USE_REMOTE mode no TCP server is started. Otherwise the start is deferred to
        ' Timer_OnTime_Start.
        If My.Application.Run_mode <> My.MyApplication.En_AppRunMode.USE_REMOTE Then
            'avvia server TCP
            Me._TcpStartReq = True
        End If

        Me.Icon = My.Resources.Dratemex
        ' An image that cannot be loaded leaves the picture boxes empty without stopping startup.
        Try
            Me.PictureBox_Main.Image = My.Resources.Pict_Dratemex
            Me.PictureBox_TabPages.Image = My.Resources.Pict_Dratemex
        Catch
        End Try

        ' A fixed port is applied before any autoconnect, so the CommOpCl below opens that port.
        If Arg_Comm <> "" Then Me.CrlComm.CommFixComm(Arg_Comm)
        ' The startup sequence is: prepare communication, open it, load the file with both
        ' calibration and configuration data, rebuild the parameter list, and download it to the
        ' board. Any exception is only reported.
        If ConnectAndDownloadAtStartup = True Then
            Try
                'prepare new communication set
                Me.CrlComm.AutoStart()
                Me.CrlComm.CommOpCl(True)
                ' call file load event routine
                Select Case FileMan.LoadByFileName(ConnectAndDownloadAtStartupFile, RecParAR, Me.CrlComm.Cbk_Demo.Checked, 1, True, True)
                    Case ClsFileMng.eFileResult.OK
                        Me.CrlParam_All.ListClear()
                        With Me.CrlComm
                            Me.CrlParam_All.ListAddPar(.vCom, RecParAR.Param.ParmList)
                        End With
                        Call Me.Btn_Cmd_DownLoadPar_Click(Me, e)
                    Case Else
                        MsgBox("file " + ConnectAndDownloadAtStartupFile, MsgBoxStyle.Information, "Autoconnect Message : Error File Not Found")
                End Select
                Me.ConnectAndDownloadAtStartup = False
            Catch ex As Exception
                MsgBox("Warning! Autoconnect and download failed." + vbLf +
                       "Try to connect manually, save configuration and restart EBC." + vbLf +
                       "Error: " + ex.Message)
            End Try
        End If
        Me.Logs_ParametersChanges = New Cls_Recorder("ParametersChanges", "ParametersChanges", Me.Text)

        'remove deafult pages
        For Each locPage In Me.TabCtrl_Pages.TabPages
            ' Every tab page except TabPg_Empty is removed.
            If DirectCast(locPage, TabPage).Name <> "TabPg_Empty" Then
                Me.TabCtrl_Pages.TabPages.RemoveByKey(DirectCast(locPage, TabPage).Name)
            End If
        Next
    End Sub

    Private Sub Timer_OnTime_Start_Tick(ByVal sender As System.Object, _
                                        ByVal e As System.EventArgs) Handles Timer_OnTime_Start.Tick
        ' The timer acts only once, because it disables itself on the first tick whether or not a
        ' start was requested. The server receives the IP argument and shares vCom, the monitor
        ' and the parameter control.
        If Me._TcpStartReq Then
            'start server
            Me.SrvService = New clsTCPservice(Me.Arg_IPaddr)
            Me.SrvService.OnStart(Me.CrlComm.vCom, Me.CrlMonitor, Me.CrlParam_All)
            ' resetta flag
            Me._TcpStartReq = False
        End If
        Me.Timer_OnTime_Start.Enabled = False
    End Sub


    Private Sub FrmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'close connection
        Try
            ' Errors from OnStop are swallowed so closing continues.
            If Not Me.SrvService Is Nothing Then Me.SrvService.OnStop()
        Catch ex As Exception

        End Try
        'the tray icon goes with the components
        Me.components.Dispose()
        'closes only if mandatory
        System.Diagnostics.Process.GetCurrentProcess.Kill()
    End Sub

    ''' <summary>
    ''' Also called directly by the file-load paths. It sends each parameter in order, stops at the
    ''' first failure, and calls Cmd_UpdateParAll only if every send succeeded. Unlike
    ''' ClientsBoardParEEWrite, it has no pause and stores nothing.
    ''' </summary>
    Private Sub Btn_Cmd_DownLoadPar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Cmd_DownLoadPar.Click
        'send every parameter, then update them all
        Dim res As Boolean = True
        Dim cnt As Integer = 0
        While res = True And cnt < RecParAR.Param.ParmList.Length
            res = res And Me.CrlComm.vCom.Cmd_SetPar(RecParAR.Param.ParmList(cnt))
            cnt = cnt + 1
        End While
        If res = False Then
            MsgBox(String.Format("Unable to send all parameters, {0}/{1} sent", cnt - 1, RecParAR.Param.ParmList.Length))
            Return
        End If
        If Me.CrlComm.vCom.Cmd_UpdateParAll() = False Then MsgBox("Cmd_UpdateParAll failed")
    End Sub

    Private Sub PrintParameters_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintParameters.PrintPage
        ' Drawing starts at the top margin. Each line is drawn at the left margin, and y advances
        ' by the form font's height per line.
        Dim y As Single = e.MarginBounds.Top
        For Each line As String In PdfPrint.PrintLines(FormMainText, Me.RecParAR, simplified)
            e.Graphics.DrawString(line, Me.Font, Brushes.Black, e.MarginBounds.Left, y)
            y += Me.Font.GetHeight(e.Graphics)
        Next
    End Sub

    'ends Form segment
End Class
