' Inverted Boolean mapping: False gives Visible, while True or Nothing gives FalseValue, which is
' Collapsed by default.
Imports System.Windows

Public Class ConvVisibilityNegate
    Inherits ConvFunction

    Public Property FalseValue As Visibility = Visibility.Collapsed

    Private Function BooleanToVisibilityNegate(value As Object) As Visibility
        If value IsNot Nothing Then
            ' DirectCast accepts only a boxed Boolean, and with no Catch here any other type
            ' raises InvalidCastException to the caller.
            Dim isv As Boolean = DirectCast(value, Boolean)
            If Not isv Then
                Return Visibility.Visible
            Else
                Return FalseValue
            End If
        Else
            Return FalseValue
        End If
    End Function

    Public Sub New()
        MyBase.New(Nothing)
        ' Set after the base constructor because the instance method reads FalseValue.
        Funct = AddressOf BooleanToVisibilityNegate
    End Sub
End Class
