''' <summary>
''' Carries a remote command's fields to its handler; fields the request leaves unset keep their
''' defaults.
''' </summary>
Public Class SendEventArgsClsSrvCmd
    Inherits EventArgs

    Public Enb As Boolean
    Public _board_tp As Integer
    Public _EE_Size As Integer
    Public Comm As String = ""
    Public Quichly As Boolean
    Public sel As Integer
    Public val As Double
    Public time As Integer
End Class
