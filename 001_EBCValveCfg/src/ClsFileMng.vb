Public Class ClsFileMng

    Public Enum eFileResult
        OK
        FILENOTFOUND
        FILENOTCOMPATIBLE
    End Enum

    'parameter areas as the files name them, in the order of ClsHwCom.en_Store
    Friend Shared ReadOnly Areas As String() = {"PAR", "USER", "CALIB"}

    Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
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

    'a value as the files write it
    Private Shared Function ParseValue(ByVal text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value)
    End Function

    Public Sub ShowErrMessage()
        If IO.File.Exists(ErrorsLog) Then
            MsgBox(IO.File.ReadAllText(ErrorsLog), MsgBoxStyle.Exclamation, "Errors")
            IO.File.Delete(ErrorsLog)
        End If
    End Sub

    'reads ParMon.cfg: lines PAR;name;area;value and MON;name
    Public Sub LoadConfig()
        CfgPar.Clear()
        CfgMon.Clear()
        Dim file As String = IO.Path.Combine(Folder, "ParMon.cfg")
        If Not IO.File.Exists(file) Then
            LogError("Configuration file not found: " + file)
            Return
        End If
        For Each line As String In IO.File.ReadAllLines(file)
            Dim f As String() = line.Split(";"c)
            Dim value As Double
            If f.Length = 4 AndAlso f(0) = "PAR" AndAlso Array.IndexOf(Areas, f(2)) >= 0 AndAlso ParseValue(f(3), value) Then
                CfgPar.Add(New ClsHwCom.Parameter With {.Name = f(1), .Store = Array.IndexOf(Areas, f(2)), .Value = value})
            ElseIf f.Length = 2 AndAlso f(0) = "MON" Then
                CfgMon.Add(f(1))
            ElseIf line.Trim() <> "" Then
                LogError("ParMon.cfg: bad line: " + line)
            End If
        Next
    End Sub

    'fresh copies of the configured parameters and monitors
    Public Sub LoadParMon(ByRef ParmList As ClsHwCom.Parameter(), ByRef MonAR As ClsHwCom.MonitorSubscription())
        ParmList = CfgPar.Select(Function(p) New ClsHwCom.Parameter With {.Name = p.Name, .Store = p.Store, .Value = p.Value}).ToArray()
        MonAR = CfgMon.Select(Function(n) New ClsHwCom.MonitorSubscription With {.Name = n}).ToArray()
    End Sub

    'parameter file: first line AMT;<version>, then name;area;value
    Public Function LoadByFileName(ByVal file As String, ByRef StoreSet As ClsStoreSet, ByVal demo As Boolean, ByVal version As Integer,
                                   ByVal loadCal As Boolean, ByVal loadCfg As Boolean) As eFileResult
        If Not IO.File.Exists(file) Then Return eFileResult.FILENOTFOUND
        Dim lines As String() = IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "").ToArray()
        If lines.Length = 0 OrElse lines(0) <> "AMT;" + version.ToString() Then Return eFileResult.FILENOTCOMPATIBLE
        Dim rows As New List(Of ClsHwCom.Parameter)
        For Each line As String In lines.Skip(1)
            Dim f As String() = line.Split(";"c)
            Dim value As Double
            If f.Length <> 3 OrElse Array.IndexOf(Areas, f(1)) < 0 OrElse Not ParseValue(f(2), value) Then Return eFileResult.FILENOTCOMPATIBLE
            If Not demo AndAlso Not CfgPar.Exists(Function(p) p.Name = f(0)) Then Return eFileResult.FILENOTCOMPATIBLE
            rows.Add(New ClsHwCom.Parameter With {.Name = f(0), .Store = Array.IndexOf(Areas, f(1)), .Value = value})
        Next
        Dim list As New List(Of ClsHwCom.Parameter)(StoreSet.Param.ParmList)
        For Each row As ClsHwCom.Parameter In rows
            If row.Store = ClsHwCom.en_Store.enSTORE_CALIB And Not loadCal Then Continue For
            If row.Store = ClsHwCom.en_Store.enSTORE_PAR And Not loadCfg Then Continue For
            Dim par As ClsHwCom.Parameter = list.Find(Function(p) p.Name = row.Name)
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
            IO.File.WriteAllLines(file, {"AMT;1"}.Concat(StoreSet.Param.ParmList.Select(
                Function(p) String.Join(";", p.Name, Areas(p.Store), p.Value.ToString(CultureInfo.InvariantCulture)))))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
