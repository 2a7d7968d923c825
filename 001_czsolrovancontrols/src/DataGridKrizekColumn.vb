Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Sloupec s obrázkem znamení červený kříž.
''' </summary>
Public Class DataGridKrizekColumn
    Inherits DataGridBoundColumn

    ''' <summary>
    ''' Returns Nothing, so the column supplies no editing content.
    ''' </summary>
    Protected Overrides Function GenerateEditingElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As System.Windows.FrameworkElement
        Return Nothing
    End Function
    Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As System.Windows.FrameworkElement
        ' The border's Visibility is bound to the column's Binding, so the bound value must be a
        ' Visibility or be converted to one. Its look comes only from the
        ' "DataGridCervenyKrizekBorder" style, and a missing key leaves a plain border.
        Dim lBorder As New Border
        lBorder.SetBinding(Border.VisibilityProperty, Binding)
        lBorder.Style = CType(Application.Current.TryFindResource("DataGridCervenyKrizekBorder"), Style)
        Return lBorder
    End Function
End Class
