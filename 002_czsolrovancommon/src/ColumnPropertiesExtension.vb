Imports System.Windows

''' <summary>
''' Attached flag for marking a grid column whose values should be summed; it only stores the flag
''' for code that reads it.
''' </summary>
Public Class ColumnPropertiesExtension
    ''' <summary>
    ''' Flag indicating, if column should have Soucet
    ''' </summary>
    Public Shared ReadOnly SoucetProperty As DependencyProperty = _
        DependencyProperty.RegisterAttached( _
            "Soucet", _
            GetType(Boolean), _
            GetType(ColumnPropertiesExtension), _
        New FrameworkPropertyMetadata(CType(Nothing, PropertyChangedCallback)))
    ''' <summary>
    ''' Flag indicating, if column should have Soucet
    ''' </summary>
    Public Shared Function GetSoucet(element As DependencyObject) As Boolean
        ' A null element is rejected here before GetValue is called.
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CBool(element.GetValue(SoucetProperty))
    End Function

    ''' <summary>
    ''' Flag indicating, if column should have Soucet
    ''' </summary>
    Public Shared Sub SetSoucet(element As DependencyObject, value As Boolean)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(SoucetProperty, value)
    End Sub
End Class
