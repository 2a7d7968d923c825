' Maps a value to Visible when its text equals the parameter's text and to Collapsed otherwise.
' Converting back, True yields the parameter and False yields Nothing; Nothing on either side
' gives Nothing.
Imports cz.solrovan.common
Imports System.Windows

Public Class convTypyParametru
    Inherits ConvFunctionWithParam

    Sub New()
        MyBase.New(AddressOf cTypParametru, AddressOf cbTypParametru)
    End Sub

    Private Shared Function cTypParametru(ByVal value As Object, ByVal param As Object) As Object
        If value Is Nothing OrElse param Is Nothing Then Return Nothing
        If (value.ToString = param.ToString) Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function


    Private Shared Function cbTypParametru(ByVal value As Object, ByVal param As Object) As Object
        If value Is Nothing OrElse param Is Nothing Then Return Nothing
        If CBool(value) Then
            Return param
        Else
            Return Nothing
        End If

    End Function

  
End Class
