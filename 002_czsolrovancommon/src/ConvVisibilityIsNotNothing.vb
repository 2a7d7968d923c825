' Shows an element when the value is set, and collapses it otherwise.
Imports System.Windows
Public Class ConvVisibilityIsNotNothing
    Inherits ConvFunction

    Private Shared Function ObjectToVisibility(value As Object) As Visibility
        ' DBNull counts as unset, so database nulls hide the element just like Nothing.
        Dim isSet As Integer = If(value Is Nothing OrElse IsDBNull(value), 0, 1)
        Return If(isSet <> 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Sub New()
        MyBase.New(AddressOf ObjectToVisibility)
    End Sub
End Class
