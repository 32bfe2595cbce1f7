Namespace My.Resources

    'blank placeholders for the program's icons and picture
    Friend Module Resources

        Friend ReadOnly Property Remote() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property Dratemex() As Icon
            Get
                Return BlankIcon()
            End Get
        End Property

        Friend ReadOnly Property Pict_Dratemex() As Bitmap
            Get
                ' A new blank 100-by-60 bitmap on each read.
                Return New Bitmap(100, 60)
            End Get
        End Property

        ''' <summary>
        ''' Each read builds a new icon from a new blank 32-by-32 bitmap; nothing is cached, so
        ''' every call creates another handle.
        ''' </summary>
        Private Function BlankIcon() As Icon
            Return Icon.FromHandle(New Bitmap(32, 32).GetHicon())
        End Function
    End Module
End Namespace
