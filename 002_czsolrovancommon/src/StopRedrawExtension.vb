Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Markup

''' <summary>
'''     Provides a boolean attached property used to control whether
'''     or not it's owner element should be redrawn.
'''
'''     Add the following namespace to the top of your XAML:
'''         xmlns:vs="cz.solrovan.common"
'''
'''     Use like this:
'''     <object vs:StopRedrawExtension.StopRedraw="{Binding MyBoolean}"/>
''' </summary>
Public Class StopRedrawExtension

    Public Shared ReadOnly StopRedrawProperty As DependencyProperty = DependencyProperty.RegisterAttached("StopRedraw", _
        GetType(Boolean), _
        GetType(StopRedrawExtension), _
        New UIPropertyMetadata(False, AddressOf OnStopRedrawPropertyChanged))

    Public Shared Function GetStopRedraw(ByVal element As DependencyObject) As Boolean
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return CBool(element.GetValue(StopRedrawProperty))
    End Function

    Public Shared Sub SetStopRedraw(ByVal element As DependencyObject, ByVal value As Boolean)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(StopRedrawProperty, value)
    End Sub

    Private Shared Sub OnStopRedrawPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' BeginInit and EndInit must come in pairs. The default is False, and work happens only
        ' when the value actually changes. So each switch to True starts one pause, and the next
        ' switch to False ends it. WPF rejects nested BeginInit calls.
        If CBool(e.NewValue) = CBool(e.OldValue) Then
            Return
        End If

        ' The owner must be a FrameworkElement, or CType throws.
        Dim fe As FrameworkElement = CType(d, FrameworkElement)

        If CBool(e.NewValue) Then
            fe.BeginInit()
        Else
            fe.EndInit()
        End If
    End Sub

End Class
