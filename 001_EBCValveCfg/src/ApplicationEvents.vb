Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Set by /remote (REMOTE_USED) and /master (USE_REMOTE), and left STANDALONE when neither
        ''' is given; if both appear, the later one wins.
        ''' </summary>
        Public Enum En_AppRunMode
            STANDALONE
            REMOTE_USED
            USE_REMOTE
        End Enum

        'startup arguments
        Public Run_mode As En_AppRunMode = En_AppRunMode.STANDALONE
        Public Run_ACode As String = ""
        Public Run_COM As String = ""
        Public Run_IP As String = ""
        Public Run_ConfFile As String = ""
        Public Run_MultiInst As Integer

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.EBC_ValveCfg.FrmMain
        End Sub

        'command line: /remote /master /key=X /com=X /ip=X /conf=FILE /inst=N, case-insensitive
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            For Each arg As String In e.CommandLine
                ' Splits at the first '=' only, so "/conf=a=b.amt" keeps the value "a=b.amt", and
                ' a switch without '=' gets the value "".
                Dim kv As String() = arg.Split(New Char() {"="c}, 2)
                Dim value As String = If(kv.Length > 1, kv(1), "")
                ' Only the switch name is lowercased, so values keep their case; unknown switches
                ' are ignored.
                Select Case kv(0).ToLowerInvariant()
                    Case "/remote"
                        Run_mode = En_AppRunMode.REMOTE_USED
                    Case "/master"
                        Run_mode = En_AppRunMode.USE_REMOTE
                    Case "/key"
                        Run_ACode = value
                    Case "/com"
                        Run_COM = value
                    Case "/ip"
                        Run_IP = value
                    Case "/conf"
                        Run_ConfFile = value
                    Case "/inst"
                        ' TryParse sets Run_MultiInst to 0 when the value is not a number, so
                        ' "/inst=x" gives 0.
                        Integer.TryParse(value, Run_MultiInst)
                End Select
            Next
        End Sub
    End Class
End Namespace
