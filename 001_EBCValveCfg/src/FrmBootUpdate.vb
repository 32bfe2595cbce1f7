''' <summary>
''' Downloads firmware: AutomatedDownload reads the whole file, passes its bytes to
''' vCom.Cmd_BootLoad, then shows the result and returns it. A missing file fails without a call to
''' the board, and vCom must be set first.
''' </summary>
Public Class FrmBootUpdate
    Inherits Form

    Public vCom As ClsHwCom
    Friend Lbl_Result As New Label With {.Text = "Waiting for firmware", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Me.Text = "Firmware update"
        Me.Size = New Size(360, 120)
        Me.Controls.Add(Lbl_Result)
    End Sub

    Public Function AutomatedDownload(ByVal file As String) As Boolean
        Dim ok As Boolean = IO.File.Exists(file) AndAlso vCom.Cmd_BootLoad(IO.File.ReadAllBytes(file))
        Lbl_Result.Text = If(ok, "Firmware downloaded: ", "Firmware download failed: ") + file
        Return ok
    End Function
End Class
