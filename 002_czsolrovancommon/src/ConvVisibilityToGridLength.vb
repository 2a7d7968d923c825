' Turns a Visibility into a grid row or column size. Collapsed gives Auto, so the row shrinks to
' its content. Any other state gives a star size taken from the parameter, defaulting to 1*.
Imports System.Windows

Public Class ConvVisibilityToGridLength
    Inherits ConvFunctionWithParam

    Private Shared Function Visibility2GridLength(ByVal value As Object, ByVal param As Object) As GridLength
        Try
            ' CByte gets the enum's number first; if this conversion or CInt(param) fails, the
            ' Catch returns 1*.
            Dim isv As Visibility = DirectCast(CByte(value), Visibility)
            If isv = Visibility.Collapsed Then
                Return GridLength.Auto
            Else
                If Not param Is Nothing Then
                    ' Parameter "3" yields 3*; Visible and Hidden both receive this star size.
                    Dim stars As Integer = CInt(param)
                    Return New GridLength(stars, GridUnitType.Star)
                Else
                    Return New GridLength(1, GridUnitType.Star)
                End If
            End If
        Catch ex As Exception
            Return New GridLength(1, GridUnitType.Star)
        End Try
    End Function

    Public Sub New()
        MyBase.New(AddressOf Visibility2GridLength)
    End Sub

End Class
