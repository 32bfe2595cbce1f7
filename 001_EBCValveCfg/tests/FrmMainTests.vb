'Drives the shown FrmMain as a remote client does.
Public Class FrmMainTests
    Implements IClassFixture(Of FrmMainFixture)

    ''' <summary>
    ''' The fixture instance xUnit shares across all tests in this class, so values set by one test
    ''' (such as a SET) can still be present in the next; tests that need the link open send COMM
    ''' themselves first.
    ''' </summary>
    Private ReadOnly F As FrmMainFixture

    Public Sub New(ByVal fixture As FrmMainFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' Writes the lines into the fixture's directory, replacing any file of that name, and returns
    ''' the full path so it can be spliced into a LOAD command.
    ''' </summary>
    Private Function WriteFile(ByVal name As String, ParamArray lines As String()) As String
        Dim file As String = Path.Combine(F.Dir, name)
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    <Fact>
    Public Sub StartShowsModeAndArgumentsInTitle()
        Dim title As String = F.OnUi(Function() F.Form.Text)
        ' The title must hold the mode, port, address:port and startup file followed by "->3",
        ' joined by " : "; the revision may be any run of digits and dots.
        Assert.Matches("^EBC Valve Configuration Rev\. [\d.]+ : Remote : COM3 : 127\.0\.0\.1:5077 : .*Startup\.amt ->3$", title)
        Assert.Equal(Color.Coral, F.OnUi(Function() F.Form.BackColor))
        Assert.Equal("Level: USER", F.OnUi(Function() F.Form.Ctlr_Userlevel_Main.Text))
    End Sub

    <Fact>
    Public Sub RemoteStartLoadsConfFileAndDownloadsIt()
        ' Finding 9.5 both in the grid and on the board shows the startup file was loaded and then
        ' downloaded.
        Assert.Equal(9.5, F.StartupGridMaxStroke)
        Assert.Equal(9.5, F.StartupBoardMaxStroke)
    End Sub

    <Fact>
    Public Sub ClientOpensServerWindowWithConfiguredLists()
        ' The reply is ignored; only the side effect of showing the server window and filling its
        ' lists is checked.
        F.Ask("GET;KpPos")
        Assert.True(F.OnUi(Function() F.Form.frmServer.Visible))
        Assert.Equal({"KpPos", "KiPos", "OffsetZero", "MaxStroke", "RampTime"},
                     F.OnUi(Function() F.Form.CrlParam_All.Grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(0).Value).ToArray()))
        Assert.Equal({"ForceRef", "DrvEnable", "MaxStroke"},
                     F.OnUi(Function() F.Form.CrlMonitor.Grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(0).Value).ToArray()))
    End Sub

    <Fact>
    Public Sub CommOpensAndClosesTheLink()
        ' The fields read as open flag 1, then 7 and 3, which the checks below find in BoardType
        ' and BoardTBootType, then port COM9 and a last flag.
        Assert.Equal("OK", F.Ask("COMM;1;7;3;COM9;1"))
        Dim com As ClsHwCom = F.Form.CrlComm.vCom
        Assert.True(com.IsOpen)
        Assert.Equal({7, 3}, {com.BoardType, com.BoardTBootType})
        Assert.Equal("COM9", F.OnUi(Function() F.Form.CrlComm.Cmb_Port.Text))
        ' A lowercase verb is accepted, and open flag 0 closes the link.
        Assert.Equal("OK", F.Ask("comm;0;0;0;;0"))
        Assert.False(com.IsOpen)
    End Sub

    <Fact>
    Public Sub LoadSetsTheAskedAreasAndDownloads()
        F.Ask("COMM;1;0;0;COM3;0")
        F.Ask("SET;KpPos;1.5")
        ' The file is a header line "AMT;1" followed by name;area;value lines.
        Dim file As String = WriteFile("Load.amt", "AMT;1", "KpPos;PAR;2.5", "MaxStroke;USER;7")
        ' With ;0;0 the PAR value KpPos stays 1.5 while the USER value MaxStroke becomes 7 and
        ' reaches the board; with ;0;1 below, KpPos becomes 2.5.
        Assert.Equal("OK", F.Ask("LOAD;" + file + ";0;0"))
        Assert.Equal({"1.5", "7"}, {F.Ask("GET;KpPos"), F.Ask("GET;MaxStroke")})
        Assert.Equal(7, F.Board("MaxStroke"))
        Assert.Equal("OK", F.Ask("LOAD;" + file + ";0;1"))
        Assert.Equal("2.5", F.Ask("GET;KpPos"))
        ' FILENOTFOUD is the exact reply text expected, and a file naming an unknown parameter is
        ' refused as incompatible.
        Assert.Equal("FILENOTFOUD", F.Ask("LOAD;" + file + ".missing;1;1"))
        Assert.Equal("FILENOTCOMPATIBLE", F.Ask("LOAD;" + WriteFile("Other.amt", "AMT;1", "Unknown;USER;1") + ";1;1"))
    End Sub

    <Fact>
    Public Sub SaveWritesParameterFileAndPdf()
        F.Ask("SET;KpPos;4")
        Dim file As String = Path.Combine(F.Dir, "Saved.amt")
        ' With the last field 1, a PDF with the same base name is expected next to the .amt file.
        Assert.Equal("OK", F.Ask("SAVE;" + file + ";1"))
        Assert.Equal("AMT;1", IO.File.ReadAllLines(file)(0))
        Assert.Contains("KpPos;PAR;4", IO.File.ReadAllLines(file))
        Dim pdf As String = IO.File.ReadAllText(Path.ChangeExtension(file, ".pdf"))
        Assert.StartsWith("%PDF-1.4", pdf)
        Assert.Contains("(KpPos = 4) Tj", pdf)
        ' A missing directory gives the same FILENOTFOUD reply as a missing file on LOAD.
        Assert.Equal("FILENOTFOUD", F.Ask("SAVE;" + Path.Combine(F.Dir, "no", "such.amt") + ";0"))
    End Sub

    <Fact>
    Public Sub EEWriteSendsAndStoresAreas()
        F.Ask("COMM;1;0;0;COM3;0")
        F.Ask("SET;RampTime;0.8")
        ' Writing the USER area pushes RampTime 0.8 to the board; NONE is not an accepted area.
        Assert.Equal("OK", F.Ask("EEWRITE;USER"))
        Assert.Equal(0.8, F.Board("RampTime"))
        Assert.Equal("OK", F.Ask("EEWRITE;ALL"))
        Assert.Equal("NOTOK", F.Ask("EEWRITE;NONE"))
    End Sub

    <Fact>
    Public Sub EEWriteFailuresAreNotOk()
        F.Ask("COMM;0;0;0;;0")
        ' Element 0 is checked for a shown message and element 1 is the reply.
        Dim shown As String() = F.AskPastMessage("EEWRITE;PAR")
        Assert.NotNull(shown(0))
        Assert.Equal("NOTOK", shown(1))

        F.Ask("COMM;1;0;0;COM3;0")
        ' The Finally block restores the flag, since the shared fixture would otherwise keep
        ' refusing in later tests.
        F.Form.CrlComm.vCom.RefusesUpdateAll = True
        Try
            shown = F.AskPastMessage("EEWRITE;PAR")
            Assert.NotNull(shown(0))
            Assert.Equal("NOTOK", shown(1))
        Finally
            F.Form.CrlComm.vCom.RefusesUpdateAll = False
        End Try
    End Sub

    <Fact>
    Public Sub SetSearchAndGetAParameter()
        Assert.Equal("OK", F.Ask("SET;KiPos;0.75"))
        Assert.Equal("0.75", F.Ask("get;KiPos"))
        ' SEARCH answers with the same name;area;value line used in the files.
        Assert.Equal("KiPos;PAR;0.75", F.Ask("SEARCH;KiPos"))
        Assert.Equal("NOTOK", F.Ask("SET;Nope;1"))
        ' An unparsable value is refused and leaves the earlier 0.75 in place.
        Assert.Equal("NOTOK", F.Ask("SET;KiPos;abc"))
        Assert.Equal("0.75", F.Ask("GET;KiPos"))
        Assert.Equal({"NOTOK", "NOTOK", "NOTOK"}, {F.Ask("GET;Nope"), F.Ask("SEARCH;Nope"), F.Ask("HELLO")})
    End Sub

    <Fact>
    Public Sub ForceRefAndDrvEnableShowInMonitor()
        F.Ask("COMM;1;0;0;COM3;0")
        Assert.Equal("OK", F.Ask("FORCEREF;1;0;4.5;0"))
        Assert.Equal("OK", F.Ask("DRVENABLE;1"))
        ' Monitor values are polled with WaitFor because they are not asserted as available at
        ' once.
        Assert.True(FrmMainFixture.WaitFor(Function() F.Monitored("ForceRef") = 4.5 AndAlso F.Monitored("DrvEnable") = 1))
        ' Resets force and drive so later tests on the shared fixture start with both off.
        F.Ask("FORCEREF;0;0;0;0")
        F.Ask("DRVENABLE;0")
    End Sub

    <Fact>
    Public Sub ProgramSuspendsMonitoringAndDownloadsFirmware()
        F.Ask("COMM;1;0;0;COM3;0")
        F.Ask("DRVENABLE;0")
        Assert.True(FrmMainFixture.WaitFor(Function() F.Monitored("DrvEnable") = 0))
        ' PROGRAM without a file opens the boot window and suspends monitoring, so DrvEnable still
        ' reads 0 after 800 ms.
        Assert.Equal("OK", F.Ask("PROGRAM"))
        Assert.True(F.OnUi(Function() F.Form.frmBoot.Visible))
        F.Ask("DRVENABLE;1")
        Threading.Thread.Sleep(800)
        Assert.Equal(0.0, F.Monitored("DrvEnable"))

        Dim firmware As String = Path.Combine(F.Dir, "fw.bin")
        IO.File.WriteAllBytes(firmware, {1, 2, 3})
        ' With a firmware file the boot window is released, the link is open again, and monitoring
        ' resumes and picks up the earlier DRVENABLE;1.
        Assert.Equal("OK", F.Ask("PROGRAM;" + firmware))
        Assert.Null(F.Form.frmBoot)
        Assert.True(F.Form.CrlComm.vCom.IsOpen)
        Assert.True(FrmMainFixture.WaitFor(Function() F.Monitored("DrvEnable") = 1))
        Assert.Equal("NOTOK", F.Ask("PROGRAM;" + firmware + ".missing"))
        F.Ask("DRVENABLE;0")
    End Sub

    <Fact>
    Public Sub DownloadButtonAndForceControlReachTheBoard()
        F.Ask("COMM;1;0;0;COM3;0")
        F.Ask("SET;MaxStroke;11")
        ' The clicks run through Invoke on the form's thread: the download sends MaxStroke 11, and
        ' checking the force box sends the 3.5 from Num_Value as ForceRef.
        F.Form.Invoke(Sub()
                          F.Form.Btn_Cmd_DownLoadPar.PerformClick()
                          F.Form.Ctr_ForceValue1.Num_Value.Value = 3.5D
                          F.Form.Ctr_ForceValue1.Ckb_Force.Checked = True
                      End Sub)
        Assert.Equal(11, F.Board("MaxStroke"))
        Assert.Equal(3.5, F.Board("ForceRef"))
        F.Form.Invoke(Sub() F.Form.Ctr_ForceValue1.Ckb_Force.Checked = False)
        ' Unchecking the force box brings ForceRef on the board back to 0.
        Assert.Equal(0, F.Board("ForceRef"))
    End Sub
End Class
