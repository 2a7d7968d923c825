' Shows an element unless the value is Nothing, DBNull, or converts to an empty string.
Imports System.Windows

Public Class ConvVisibilityIsNotEmpty
    Inherits ConvFunction

    Private Shared Function ObjectToVisibility(value As Object) As Visibility
        Dim isEmpty As Integer
        ' OrElse stops before CStr for Nothing and DBNull, so only other values are converted and
        ' tested for emptiness.
        If value Is Nothing OrElse IsDBNull(value) OrElse CStr(value) = String.Empty Then
            isEmpty = 1
        Else
            isEmpty = 0
        End If

        Return If(isEmpty = 0, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Sub New()
        MyBase.New(AddressOf ObjectToVisibility)
    End Sub
End Class
