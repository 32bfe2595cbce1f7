'The rules of LoadByFileName, against the ParMon.cfg that ships with the program.
Public Class ClsFileMngTests

    ''' <summary>
    ''' Each call loads the real ParMon.cfg, writes the lines to a temporary file and reads them
    ''' back as version 1.
    ''' </summary>
    Private Shared Function Load(ByVal demo As Boolean, ByVal loadCal As Boolean, ByVal loadCfg As Boolean, ByRef StoreSet As ClsStoreSet,
                                 ParamArray lines As String()) As ClsFileMng.eFileResult
        Dim fm As New ClsFileMng
        fm.LoadConfig()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, lines)
        Return fm.LoadByFileName(file, StoreSet, demo, 1, loadCal, loadCfg)
    End Function

    ''' <summary>
    ''' Covers a wrong version, a missing header (the blank second line is dropped), and demo mode
    ''' accepting a name that is not configured.
    ''' </summary>
    <Theory>
    <InlineData(False, "AMT;2", "KpPos;PAR;1", ClsFileMng.eFileResult.FILENOTCOMPATIBLE)>
    <InlineData(False, "KpPos;PAR;1", "", ClsFileMng.eFileResult.FILENOTCOMPATIBLE)>
    <InlineData(True, "AMT;1", "Unknown;USER;1", ClsFileMng.eFileResult.OK)>
    Public Sub FileMustFitVersionAndConfiguration(ByVal demo As Boolean, ByVal first As String, ByVal second As String, ByVal expected As ClsFileMng.eFileResult)
        Assert.Equal(expected, Load(demo, True, True, New ClsStoreSet, first, second))
    End Sub

    ''' <summary>
    ''' One file has a row per area, read into an empty set: the USER row always loads, the CALIB
    ''' row only with loadCal and the PAR row only with loadCfg.
    ''' </summary>
    <Theory>
    <InlineData(False, False, "MaxStroke")>
    <InlineData(True, False, "MaxStroke,OffsetZero")>
    <InlineData(False, True, "MaxStroke,KpPos")>
    Public Sub UserAreaAlwaysLoadsCalibAndParOnRequest(ByVal loadCal As Boolean, ByVal loadCfg As Boolean, ByVal names As String)
        Dim StoreSet As New ClsStoreSet
        ' Outside demo mode, so OK requires KpPos, OffsetZero and MaxStroke to be configured in
        ' ParMon.cfg.
        Assert.Equal(ClsFileMng.eFileResult.OK, Load(False, loadCal, loadCfg, StoreSet, "AMT;1", "KpPos;PAR;2", "OffsetZero;CALIB;0.1", "MaxStroke;USER;8"))
        ' Both sides are sorted, so the order of the rows does not matter.
        Assert.Equal(names.Split(","c).OrderBy(Function(n) n), StoreSet.Param.ParmList.Select(Function(p) p.Name).OrderBy(Function(n) n))
        ' The file's "8" is parsed as 8.0.
        Assert.Equal(8.0, StoreSet.Param.ParmList.First(Function(p) p.Name = "MaxStroke").Value)
    End Sub
End Class
