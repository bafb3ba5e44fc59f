' Stand-in for the third-party WinForms control library (C1 input, command and tooltip controls)
' that the designers use and that cannot be had here. Each control is the plain WinForms control
' it looks like, with only the extra properties and enums the designers set.
Imports System.ComponentModel

Namespace C1.Win.C1Input

    Public Enum VisualStyle
        Office2010Blue
    End Enum

    Public Class C1Button
        Inherits Button
        Implements ISupportInitialize

        Public Property VisualStyleBaseStyle As VisualStyle = VisualStyle.Office2010Blue

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace C1.Win.C1Command

    Public Enum VisualStyle
        Office2007Blue
    End Enum

    Public Class C1DockingTab
        Inherits TabControl
        Implements ISupportInitialize

        Public Property TabsSpacing As Integer
        Public Property TabTextAlignment As StringAlignment = StringAlignment.Near
        Public Property VisualStyle As VisualStyle = VisualStyle.Office2007Blue
        Public Property VisualStyleBase As VisualStyle = VisualStyle.Office2007Blue

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1DockingTabPage
        Inherits TabPage
    End Class

End Namespace

Namespace C1.Win.C1SuperTooltip

    Public Class C1SuperLabel
        Inherits Label
    End Class

End Namespace
