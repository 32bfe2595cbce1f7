''' <summary>
''' Carries one remote file request to its handler and carries the result back; Res starts as NOTOK,
''' so a request that no handler answers reports NOTOK.
''' </summary>
Public Class SendEventArgsClsSrv
    Inherits EventArgs

    Public Enum enResult
        OK
        NOTOK
        FILENOTCOMPATIBLE
        FILENOTFOUD
    End Enum

    Public NameFile As String = ""
    Public Par_LD_Cal As Boolean
    Public Par_LD_Cfg As Boolean
    Public Create_PDF As Boolean
    Public StoreType As ClsHwCom.en_Store
    Public Res As enResult = enResult.NOTOK
End Class
