' Stand-in for ComponentOne's C1Input buttons: a WinForms button with a visual style.
Namespace C1.Win.C1Input

    Public Enum VisualStyle
        Office2007Blue
    End Enum

    Public Class C1Button
        Inherits Button

        Public Property VisualStyleBaseStyle As VisualStyle
    End Class
End Namespace
