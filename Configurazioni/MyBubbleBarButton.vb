' Subclasses BubbleButton without adding members; MyBubbleBar holds its navigation buttons as this
' type.
Imports DevComponents.DotNetBar
Public Class MyBubbleBarButton
    Inherits BubbleButton

    Public Sub New()

    End Sub
End Class
