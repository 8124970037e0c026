' Stand-in for Skybound.VisualStyles.VisualStyleContext, an outside component that is not to be
' had here. It turns on the platform's own visual styles and hands back a context to keep.
Namespace Skybound.VisualStyles

    Public Class VisualStyleContext

        Public Shared Function Create() As VisualStyleContext
            Application.EnableVisualStyles()
            Return New VisualStyleContext
        End Function

    End Class

End Namespace
