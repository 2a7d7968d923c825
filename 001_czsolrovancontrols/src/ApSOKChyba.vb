' A user control that carries one Boolean dependency property, Stav, which defaults to False. The
' static constructor keys its default style to this type, so it takes its look from the theme
' style for ApSOKChyba.
Imports System.Windows
Imports System.Windows.Controls

Public Class ApSOKChyba
    Inherits UserControl
    Public Shared ReadOnly StavProperty As DependencyProperty = _
               DependencyProperty.Register("Stav", GetType(Boolean), GetType(ApSOKChyba), _
               New FrameworkPropertyMetadata(False))
    Public Property Stav As Boolean
        Get
            Return CBool(GetValue(StavProperty))
        End Get
        Set(value As Boolean)
            SetValue(StavProperty, value)
        End Set
    End Property

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ApSOKChyba), _
          New FrameworkPropertyMetadata(GetType(ApSOKChyba)))
    End Sub
End Class
