' Stand-in for C1.Win.C1Input, a third-party WinForms control library: C1Button is a plain
' WinForms button with the property the designer sets.
Namespace C1.Win.C1Input

    Public Enum VisualStyle
        Custom = 0
        System = 1
        Office2007Blue = 2
    End Enum

    Public Class C1Button
        Inherits Button

        Public Property VisualStyleBaseStyle As VisualStyle
    End Class

End Namespace
