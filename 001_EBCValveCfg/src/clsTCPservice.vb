'TCP service for remote clients: one request a line, fields split by ';', one reply line
Public Class clsTCPservice

    ''' <summary>
    ''' All events are raised on the client's own thread, not the UI thread, so handlers that touch
    ''' controls must marshal to it.
    ''' </summary>
    Public Event StartConnection(ByVal sender As Object, ByVal e As EventArgs)
    Public Event StartProgram(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Public Event CommOpCl(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd)
    Public Event ClientsParameterFileLoad(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Public Event ClientsParameterFileSave(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Public Event ClientsParameterPrint(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Public Event ClientsBoardParEEWrite(ByVal sender As Object, ByVal e As SendEventArgsClsSrv)
    Public Event ValueParamSet(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Public Event SearchParam(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Public Event ValueParam(ByVal sender As Object, ByVal e As SendEventArgsClsSrvPrm)
    Public Event ClientsCmd_ForceRef(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd)
    Public Event ClientsCmd_DrvEnable(ByVal sender As Object, ByVal e As SendEventArgsClsSrvCmd)

    ''' <summary>
    ''' Set to OK before StartProgram and read afterwards, so a handler reports failure by changing
    ''' it; one value is shared by all connections.
    ''' </summary>
    Public _EventResult As SendEventArgsClsSrv.enResult
    ''' <summary>
    ''' Defaults to loopback and port 5000; the constructor may replace either value.
    ''' </summary>
    Private ReadOnly Address As IPAddress = IPAddress.Loopback
    Private ReadOnly Port As Integer = 5000
    Private Listener As TcpListener

    'address "ip" or "ip:port"; "" means 127.0.0.1
    Public Sub New(ByVal address As String)
        ' Nothing counts as "", so ":5077" keeps the default address with port 5077; a bad address
        ' or a non-numeric port throws here.
        Dim parts As String() = If(address, "").Split(":"c)
        If parts(0) <> "" Then Me.Address = IPAddress.Parse(parts(0))
        If parts.Length > 1 Then Me.Port = CInt(parts(1))
    End Sub

    Public Sub OnStart(ByVal vCom As ClsHwCom, ByVal monitor As CrlMonitor, ByVal param As CrlParam)
        Listener = New TcpListener(Address, Port)
        Listener.Start()
        ' A background thread, so it does not keep the process alive.
        Dim t As New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub OnStop()
        ' Stopping makes the blocked AcceptTcpClient throw SocketException, which ends Listen;
        ' open connections keep being served.
        Listener.Stop()
    End Sub

    Private Sub Listen()
        Try
            Do
                Dim client As TcpClient = Listener.AcceptTcpClient()
                ' Each client gets its own thread, so clients are served at the same time and
                ' events may fire from several threads at once.
                Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
            'stopped
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim reader As New IO.StreamReader(client.GetStream())
                ' AutoFlush sends each reply as soon as it is written.
                Dim writer As New IO.StreamWriter(client.GetStream()) With {.AutoFlush = True}
                ' Raised once per connection, before its first request.
                RaiseEvent StartConnection(Me, EventArgs.Empty)
                Dim line As String = reader.ReadLine()
                ' Requests are served until the client closes, when ReadLine returns Nothing.
                While line IsNot Nothing
                    Dim reply As String
                    Try
                        ' Too few fields or a bad number throws; the client then gets "NOTOK" and
                        ' the connection stays open.
                        reply = Request(line.Split(";"c))
                    Catch ex As Exception
                        reply = SendEventArgsClsSrv.enResult.NOTOK.ToString()
                    End Try
                    writer.WriteLine(reply)
                    line = reader.ReadLine()
                End While
            End Using
        Catch ex As Exception
            'client gone
        End Try
    End Sub

    Private Function Request(ByVal f As String()) As String
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Dim e As SendEventArgsClsSrv
        Dim p As SendEventArgsClsSrvPrm
        ' The keyword is case-insensitive; the other fields are taken as they are.
        Select Case f(0).ToUpperInvariant()
            Case "PROGRAM"
                _EventResult = SendEventArgsClsSrv.enResult.OK
                RaiseEvent StartProgram(Me, New SendEventArgsClsSrvPrm With {.NameParm = If(f.Length > 1, f(1), "")})
                Return _EventResult.ToString()
            Case "COMM"
                ' "COMM;1;2;256;COM3;0" gives enable on, board type 2, size 256, port COM3 and
                ' quick off; only "1" means true, and the reply is OK whatever the handler does.
                RaiseEvent CommOpCl(Me, New SendEventArgsClsSrvCmd With {.Enb = f(1) = "1", ._board_tp = CInt(f(2)), ._EE_Size = CInt(f(3)), .Comm = f(4), .Quichly = f(5) = "1"})
                Return "OK"
            Case "LOAD"
                ' LOAD, SAVE, PRINT and EEWRITE fall through to the final return, which replies
                ' with the handler's Res.
                e = New SendEventArgsClsSrv With {.NameFile = f(1), .Par_LD_Cal = f(2) = "1", .Par_LD_Cfg = f(3) = "1"}
                RaiseEvent ClientsParameterFileLoad(Me, e)
            Case "SAVE"
                e = New SendEventArgsClsSrv With {.NameFile = f(1), .Create_PDF = f(2) = "1"}
                RaiseEvent ClientsParameterFileSave(Me, e)
            Case "PRINT"
                e = New SendEventArgsClsSrv With {.NameFile = f(1)}
                RaiseEvent ClientsParameterPrint(Me, e)
            Case "EEWRITE"
                ' "EEWRITE;calib" gives enSTORE_CALIB; the upper-casing makes the area case-free
                ' for the case-sensitive Enum.Parse, and an unknown area throws, so the reply is
                ' NOTOK.
                e = New SendEventArgsClsSrv With {.StoreType = [Enum].Parse(GetType(ClsHwCom.en_Store), "enSTORE_" + f(1).ToUpperInvariant())}
                RaiseEvent ClientsBoardParEEWrite(Me, e)
            Case "SET"
                ' The value goes on as the raw request string.
                p = New SendEventArgsClsSrvPrm With {.NameParm = f(1), .Obj = f(2)}
                RaiseEvent ValueParamSet(Me, p)
                Return p.Res.ToString()
            Case "SEARCH"
                p = New SendEventArgsClsSrvPrm With {.NameParm = f(1)}
                RaiseEvent SearchParam(Me, p)
                If p.cPar Is Nothing Then Return "NOTOK"
                ' The reply has the file form name;area;value, e.g. "KpPos;PAR;2".
                Return ClsFileMng.FormatParameter(p.cPar)
            Case "GET"
                p = New SendEventArgsClsSrvPrm With {.NameParm = f(1)}
                RaiseEvent ValueParam(Me, p)
                If p.Obj Is Nothing Then Return "NOTOK"
                ' The invariant culture keeps '.' as the decimal point.
                Return Convert.ToString(p.Obj, inv)
            Case "FORCEREF"
                ' "FORCEREF;1;0;1.5;100" gives enable on, selector 0, value 1.5 and time 100.
                RaiseEvent ClientsCmd_ForceRef(Me, New SendEventArgsClsSrvCmd With {.Enb = f(1) = "1", .sel = CInt(f(2)), .val = Double.Parse(f(3), inv), .time = CInt(f(4))})
                Return "OK"
            Case "DRVENABLE"
                RaiseEvent ClientsCmd_DrvEnable(Me, New SendEventArgsClsSrvCmd With {.Enb = f(1) = "1"})
                Return "OK"
            Case Else
                ' An unknown keyword, and an empty line, get "NOTOK".
                Return "NOTOK"
        End Select
        ' Each branch that reaches this line has assigned e.
        Return e.Res.ToString()
    End Function
End Class
