' UserControl that takes its default style from its own type and adds a bindable SideBarContent
' slot.
Imports System.Windows

Public Class GarmeNixChildWindow
    Inherits System.Windows.Controls.UserControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixChildWindow), New FrameworkPropertyMetadata(GetType(GarmeNixChildWindow)))
    End Sub

    ''' <summary>
    ''' Typed as Object with a default of Nothing, so any element or data, or none, can be bound to
    ''' it or set from a style.
    ''' </summary>
    Public Shared ReadOnly SideBarContentProperty As DependencyProperty = DependencyProperty.Register("SideBarContent", GetType(Object), GetType(GarmeNixChildWindow), New FrameworkPropertyMetadata(Nothing))

    Public Property SideBarContent As Object
        Get
            Return GetValue(SideBarContentProperty)
        End Get
        Set(value As Object)
            SetValue(SideBarContentProperty, value)
        End Set
    End Property

End Class
