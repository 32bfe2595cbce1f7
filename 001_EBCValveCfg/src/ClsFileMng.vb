''' <summary>
''' Loads the configured parameters and monitor names from ParMon.cfg beside the program, and reads
''' and writes parameter files whose rows give a name, an area and a value. LoadConfig has to run
''' first, because LoadParMon hands out copies of what it read and LoadByFileName, outside demo
''' mode, accepts only names it read. Problems found in the configuration are appended to
''' Errors.log, and ShowErrMessage shows that log once and then deletes it. ParseParameter and
''' FormatParameter share Areas and the invariant culture, so a file that is written reads back the
''' same.
''' </summary>
Public Class ClsFileMng

    Public Enum eFileResult
        OK
        FILENOTFOUND
        FILENOTCOMPATIBLE
    End Enum

    'parameter areas as the files name them, in the order of ClsHwCom.en_Store
    Friend Shared ReadOnly Areas As String() = {"PAR", "USER", "CALIB"}

    ''' <summary>
    ''' The program's base directory, so the configuration and the log are found beside the program
    ''' whatever the current directory is.
    ''' </summary>
    Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Filled by LoadConfig; outside demo mode it is also the list of names that LoadByFileName
    ''' accepts.
    ''' </summary>
    Private ReadOnly CfgPar As New List(Of ClsHwCom.Parameter)
    Private ReadOnly CfgMon As New List(Of String)

    Private ReadOnly Property ErrorsLog() As String
        Get
            Return IO.Path.Combine(Folder, "Errors.log")
        End Get
    End Property

    Private Sub LogError(ByVal text As String)
        IO.File.AppendAllText(ErrorsLog, text + vbNewLine)
    End Sub

    'a parameter as the files write it: name;area;value, or Nothing when the fields are not one
    Private Shared Function ParseParameter(ByVal f As String()) As ClsHwCom.Parameter
        Dim value As Double
        ' The area must match exactly, so "par" is rejected; the invariant culture makes "0.1"
        ' read the same on every locale, and Float also accepts exponents.
        If f.Length <> 3 OrElse Array.IndexOf(Areas, f(1)) < 0 OrElse
           Not Double.TryParse(f(2), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return Nothing
        ' Store is the area's position in Areas, so "CALIB" gives 2.
        Return New ClsHwCom.Parameter With {.Name = f(0), .Store = Array.IndexOf(Areas, f(1)), .Value = value}
    End Function

    Friend Shared Function FormatParameter(ByVal p As ClsHwCom.Parameter) As String
        ' A Store outside the bounds of Areas throws when it is used as an index.
        Return String.Join(";", p.Name, Areas(p.Store), p.Value.ToString(CultureInfo.InvariantCulture))
    End Function

    Public Sub ShowErrMessage()
        If IO.File.Exists(ErrorsLog) Then
            MsgBox(IO.File.ReadAllText(ErrorsLog), MsgBoxStyle.Exclamation, "Errors")
            ' Deleting after showing means each error is shown once, and later errors start a new
            ' log.
            IO.File.Delete(ErrorsLog)
        End If
    End Sub

    'reads ParMon.cfg: lines PAR;name;area;value and MON;name
    Public Sub LoadConfig()
        ' Clearing first makes a reload replace the lists rather than add to them.
        CfgPar.Clear()
        CfgMon.Clear()
        Dim file As String = IO.Path.Combine(Folder, "ParMon.cfg")
        If Not IO.File.Exists(file) Then
            LogError("Configuration file not found: " + file)
            ' With no file both lists stay empty, and LoadByFileName then rejects every row unless
            ' it runs in demo mode.
            Return
        End If
        For Each line As String In IO.File.ReadAllLines(file)
            Dim f As String() = line.Split(";"c)
            ' A PAR line has four fields, and the last three are parsed as a parameter, so
            ' "PAR;KpPos;PAR;2" gives KpPos in area PAR with the value 2.
            Dim par As ClsHwCom.Parameter = If(f(0) = "PAR", ParseParameter(f.Skip(1).ToArray()), Nothing)
            If par IsNot Nothing Then
                CfgPar.Add(par)
            ElseIf f.Length = 2 AndAlso f(0) = "MON" Then
                CfgMon.Add(f(1))
            ElseIf line.Trim() <> "" Then
                LogError("ParMon.cfg: bad line: " + line)
            End If
        Next
    End Sub

    'fresh copies of the configured parameters and monitors
    Public Sub LoadParMon(ByRef ParmList As ClsHwCom.Parameter(), ByRef MonAR As ClsHwCom.MonitorSubscription())
        ' New objects are built, so edits made to them leave CfgPar unchanged and every call
        ' starts again from the configured values.
        ParmList = CfgPar.Select(Function(p) New ClsHwCom.Parameter With {.Name = p.Name, .Store = p.Store, .Value = p.Value}).ToArray()
        MonAR = CfgMon.Select(Function(n) New ClsHwCom.MonitorSubscription With {.Name = n}).ToArray()
    End Sub

    'parameter file: first line AMT;<version>, then name;area;value
    Public Function LoadByFileName(ByVal file As String, ByRef StoreSet As ClsStoreSet, ByVal demo As Boolean, ByVal version As Integer,
                                   ByVal loadCal As Boolean, ByVal loadCfg As Boolean) As eFileResult
        If Not IO.File.Exists(file) Then Return eFileResult.FILENOTFOUND
        ' Blank lines are dropped before the header check, so the header may follow blank lines.
        Dim lines As String() = IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "").ToArray()
        ' The first line must equal "AMT;" plus the version, so version 1 needs "AMT;1", while
        ' "AMT;2" or a missing header gives FILENOTCOMPATIBLE.
        If lines.Length = 0 OrElse lines(0) <> "AMT;" + version.ToString() Then Return eFileResult.FILENOTCOMPATIBLE
        Dim rows As New List(Of ClsHwCom.Parameter)
        For Each line As String In lines.Skip(1)
            Dim row As ClsHwCom.Parameter = ParseParameter(line.Split(";"c))
            ' Every row is checked before any is applied, so an incompatible file leaves StoreSet
            ' unchanged; outside demo mode each name must also appear in CfgPar.
            If row Is Nothing OrElse Not demo AndAlso Not CfgPar.Exists(Function(p) p.Name = row.Name) Then Return eFileResult.FILENOTCOMPATIBLE
            rows.Add(row)
        Next
        ' The new list holds the same parameter objects, so a matched row updates the existing
        ' object in place, while the array is replaced at the end.
        Dim list As New List(Of ClsHwCom.Parameter)(StoreSet.Param.ParmList)
        For Each row As ClsHwCom.Parameter In rows
            ' USER rows always load, CALIB rows only with loadCal and PAR rows only with loadCfg.
            If row.Store = ClsHwCom.en_Store.enSTORE_CALIB And Not loadCal Then Continue For
            If row.Store = ClsHwCom.en_Store.enSTORE_PAR And Not loadCfg Then Continue For
            Dim par As ClsHwCom.Parameter = list.Find(Function(p) p.Name = row.Name)
            ' Names not yet in the set are appended, so an empty set gains every row that passes
            ' the filters.
            If par Is Nothing Then
                list.Add(row)
            Else
                par.Value = row.Value
            End If
        Next
        StoreSet.Param.ParmList = list.ToArray()
        Return eFileResult.OK
    End Function

    Public Function StoreByFileName(ByVal file As String, ByVal StoreSet As ClsStoreSet) As Boolean
        Try
            ' The header is always "AMT;1", so the file reads back only through LoadByFileName
            ' called with version 1.
            IO.File.WriteAllLines(file, {"AMT;1"}.Concat(StoreSet.Param.ParmList.Select(AddressOf FormatParameter)))
            Return True
        Catch ex As Exception
            ' Any write error is reported only as False.
            Return False
        End Try
    End Function
End Class
