Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Textový sloupec s možností zarovnání textu na středu. 
''' </summary>
Public Class DataGridTextCenterColumn
    Inherits DataGridTextColumn

    ''' <summary>
    ''' Keeps the element that the base text column builds and only centres it. The TypeOf check
    ''' leaves any element that is not a TextBlock unchanged, and the editing TextBox is not
    ''' affected.
    ''' </summary>
    Protected Overrides Function GenerateElement(cell As System.Windows.Controls.DataGridCell, dataItem As Object) As System.Windows.FrameworkElement
        Dim lElement = MyBase.GenerateElement(cell, dataItem)
        If TypeOf (lElement) Is TextBlock Then
            CType(lElement, TextBlock).HorizontalAlignment = Windows.HorizontalAlignment.Center
        End If
        Return lElement
    End Function
End Class
