''' <summary>
''' Notice window for a connected remote client that stays in existence: closing only hides it, so
''' the same instance can be shown again. IsFirstCall lets a caller act only the first time it asks.
''' </summary>
Public Class FrmServerCon
    Inherits Form

    Private Called As Boolean

    Public Sub New()
        Me.Text = "Remote client connected"
        Me.Size = New Size(320, 100)
        Me.Controls.Add(New Label With {.Text = Me.Text, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter})
    End Sub

    'True the first time it is read only
    Public ReadOnly Property IsFirstCall() As Boolean
        Get
            IsFirstCall = Not Called
            Called = True
        End Get
    End Property

    'closing hides it
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        e.Cancel = True
        Me.Hide()
    End Sub
End Class
