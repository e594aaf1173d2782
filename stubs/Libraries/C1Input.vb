' Stand-in for the C1.Win.C1Input control library, which can't be had here: a plain button with
' the visual style property that the prompt's designer sets.

Namespace C1.Win.C1Input

    Public Enum VisualStyle
        Office2007Blue
    End Enum

    Public Class C1Button
        Inherits Button

        Public Property VisualStyleBaseStyle() As VisualStyle
    End Class

End Namespace
