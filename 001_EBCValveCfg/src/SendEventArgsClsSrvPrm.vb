''' <summary>
''' Adds a parameter name, a value object and a found parameter for requests about single
''' parameters.
''' </summary>
Public Class SendEventArgsClsSrvPrm
    Inherits SendEventArgsClsSrv

    Public NameParm As String = ""
    Public Obj As Object
    Public cPar As ClsHwCom.Parameter
End Class
