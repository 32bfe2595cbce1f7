''' <summary>
''' Shows the user level and any special right, e.g. "Level: PROD + PARM_RDWR". Each setter stores
''' its value and rewrites the text, and with NONE only the level shows.
''' </summary>
Public Class Ctlr_Userlevel
    Inherits Label

    Public Enum enUI_Level
        USER
        PROD
        DEVELOPER
    End Enum

    Public Enum enUI_SpecRight
        NONE
        PARM_RDWR
    End Enum

    Private Level As enUI_Level
    Private SpecRight As enUI_SpecRight

    Public Sub setlevel(ByVal lvl As enUI_Level)
        Level = lvl
        ShowLevel()
    End Sub

    Public Sub setlevel_SpecialRight_Set(ByVal right As enUI_SpecRight)
        SpecRight = right
        ShowLevel()
    End Sub

    Private Sub ShowLevel()
        Me.Text = "Level: " + Level.ToString() + If(SpecRight = enUI_SpecRight.NONE, "", " + " + SpecRight.ToString())
    End Sub
End Class
