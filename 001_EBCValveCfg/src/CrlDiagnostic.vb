'diagnostic bar: a plain control that FrmMain only places
Public Class CrlDiagnostic
    Inherits UserControl
End Class
