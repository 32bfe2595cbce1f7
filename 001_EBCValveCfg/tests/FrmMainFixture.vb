'One FrmMain for the whole run, started as "/remote /com=COM3 /ip=127.0.0.1:5077 /conf=Startup.amt /inst=3",
'running on its own UI thread. It is never closed: its FormClosing ends the process.
Public Class FrmMainFixture
    Public Const Port As Integer = 5077
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ebc-tests-" + Guid.NewGuid().ToString("N"))
    Public Form As FrmMain
    'seen at start, before any client connected
    Public StartupGridMaxStroke As Object
    Public StartupBoardMaxStroke As Double

    Public Sub New()
        IO.Directory.CreateDirectory(Dir)
        File.WriteAllLines(Path.Combine(Dir, "Startup.amt"), {"AMT;1", "MaxStroke;USER;9.5"})
        Dim shown As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 'My.Application is one per thread
                                 With EBC_ValveCfg.My.MyProject.Application
                                     .Run_mode = EBC_ValveCfg.My.MyApplication.En_AppRunMode.REMOTE_USED
                                     .Run_COM = "COM3"
                                     .Run_IP = "127.0.0.1:" & Port
                                     .Run_ConfFile = Path.Combine(Dir, "Startup.amt")
                                     .Run_MultiInst = 3
                                 End With
                                 Form = New FrmMain()
                                 AddHandler Form.Shown, Sub() shown.Set()
                                 Application.Run(Form)
                             End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        shown.WaitOne()
        StartupGridMaxStroke = OnUi(Function() Form.CrlParam_All.ValueParam("MaxStroke"))
        StartupBoardMaxStroke = Board("MaxStroke")
    End Sub

    Public Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    'what the simulated board holds or monitors under that name
    Public Function Board(ByVal name As String) As Double
        Dim m As New ClsHwCom.MonitorSubscription With {.Name = name}
        OnUi(Function() Form.CrlComm.vCom.Cmd_GetMon(m))
        Return m.Value
    End Function

    'the value that the monitor grid shows for that name
    Public Function Monitored(ByVal name As String) As Object
        Return OnUi(Function() Form.CrlMonitor.Grid.Rows.Cast(Of DataGridViewRow)().
                        Where(Function(r) r.Cells(0).Value = name).Select(Function(r) r.Cells(1).Value).FirstOrDefault())
    End Function

    'one request as a remote client, on its own connection; the server may still be starting
    Public Function Ask(ByVal request As String) As String
        For attempt As Integer = 1 To 50
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Dim stream As NetworkStream = client.GetStream()
                    Dim writer As New StreamWriter(stream) With {.AutoFlush = True}
                    writer.WriteLine(request)
                    Return New StreamReader(stream).ReadLine()
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("no server on port " & Port)
    End Function

    'asks while a message box is expected: closes it and returns its title with the reply
    Public Function AskPastMessage(ByVal request As String) As String()
        Dim reply As Task(Of String) = Task.Run(Function() Ask(request))
        Dim title As String = Nothing
        Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
        While title Is Nothing AndAlso DateTime.Now < deadline
            Thread.Sleep(100)
            title = OnUi(Function()
                             Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                             If box IsNot Nothing Then box.Close()
                             Return box?.Text
                         End Function)
        End While
        Return {title, reply.Result}
    End Function

    'waits until the condition holds
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function
End Class
