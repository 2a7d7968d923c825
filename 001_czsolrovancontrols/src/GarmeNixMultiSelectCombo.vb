' A Selector that declares two bindable properties, SelectedItems as a list and SelectedIDs as a
' string that binds two-way by default and starts as "". Its static constructor points the default
' style at this type. No logic here reads or links the two properties.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Public Class GarmeNixMultiSelectCombo
    Inherits Selector

    Public Shared ReadOnly SelectedItemsProperty As DependencyProperty = DependencyProperty.Register("SelectedItems", GetType(System.Collections.IList), GetType(GarmeNixMultiSelectCombo), New FrameworkPropertyMetadata())

    ''' <summary>
    ''' The trailing arguments give no change or coerce callback and leave animation allowed.
    ''' </summary>
    Public Shared ReadOnly SelectedIDsProperty As DependencyProperty = DependencyProperty.Register("SelectedIDs", GetType(String), GetType(GarmeNixMultiSelectCombo), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Nothing, Nothing, False))

    Shared Sub New()

        DefaultStyleKeyProperty.OverrideMetadata(GetType(GarmeNixMultiSelectCombo), New FrameworkPropertyMetadata(GetType(GarmeNixMultiSelectCombo)))
    End Sub

    Public Property SelectedItems() As System.Collections.IList
        Get
            Return CType(GetValue(SelectedItemsProperty), System.Collections.IList)
        End Get
        Set(value As System.Collections.IList)
            SetValue(SelectedItemsProperty, value)
        End Set
    End Property

    Public Property SelectedIDs As String
        Get
            Return CStr(GetValue(SelectedIDsProperty))
        End Get
        Set(value As String)
            SetValue(SelectedIDsProperty, value)
        End Set
    End Property
End Class
