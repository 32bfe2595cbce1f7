''' <summary>
''' Holds one parameter set as an array, which starts empty.
''' </summary>
Public Class ClsStoreSet

    Public Class ClsParamSet
        Public ParmList As ClsHwCom.Parameter() = {}
    End Class

    Public Param As New ClsParamSet
End Class
