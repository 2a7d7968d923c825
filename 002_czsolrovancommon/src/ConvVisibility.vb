' Maps a Boolean value to Visibility. True gives Visible, while False or Nothing gives the
' configurable FalseValue. A value that is not a boxed Boolean gives Visible.
Imports System.Windows

Public Class ConvVisibility
    Inherits ConvFunction

    ''' <summary>
    ''' Collapsed by default; set it to Hidden to keep the element's layout space when the value is
    ''' false.
    ''' </summary>
    Public Property FalseValue As Visibility = Visibility.Collapsed

    Private Function BooleanToVisibility(value As Object) As Visibility
        If value IsNot Nothing Then
            Try
                ' DirectCast only unboxes a real Boolean, so a string such as "True" throws and
                ' falls into the Catch.
                Dim isv As Boolean = DirectCast(value, Boolean)
                If isv Then
                    Return Visibility.Visible
                Else
                    Return FalseValue
                End If
            Catch ex As Exception
                Return Visibility.Visible
            End Try
        Else
            Return FalseValue
        End If
    End Function

    Public Sub New()
        MyBase.New(Nothing)
        ' Assigned after the base constructor because the delegate targets an instance method that
        ' reads FalseValue, and VB does not allow instance references before MyBase.New.
        Funct = AddressOf BooleanToVisibility
    End Sub
End Class
