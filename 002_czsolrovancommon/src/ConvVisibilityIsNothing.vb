' Inverse of the set-value check: Nothing or DBNull shows the element, and any other value
' collapses it.
Imports System.Windows
Public Class ConvVisibilityIsNothing
    Inherits ConvFunction

    Private Shared Function ObjectToVisibilityNegate(value As Object) As Visibility
        Dim isEmpty As Integer = If(value Is Nothing OrElse IsDBNull(value), 1, 0)
        Return If(isEmpty <> 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Sub New()
        MyBase.New(AddressOf ObjectToVisibilityNegate)
    End Sub
End Class
