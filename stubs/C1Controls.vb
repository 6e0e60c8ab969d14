' Stand-in for the ComponentOne controls C1.Win.C1Input.C1Button and C1.Win.C1SuperTooltip.C1SuperLabel:
' a plain Windows Forms button and label.
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace C1.Win.C1Input
    Public Enum VisualStyle
        Custom
        System
        Office2007Blue
    End Enum

    Public Class C1Button
        Inherits Button
        Implements ISupportInitialize

        Public Property VisualStyleBaseStyle As VisualStyle

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace C1.Win.C1SuperTooltip
    Public Class C1SuperLabel
        Inherits Label
    End Class
End Namespace
