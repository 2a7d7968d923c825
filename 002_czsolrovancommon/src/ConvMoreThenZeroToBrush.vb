' Picks one of two settable brushes by whether the bound value, read as a Double, is above zero;
' only the forward direction is set.
Imports System.Windows.Media

Public Class ConvMoreThenZeroToBrush
    Inherits ConvFunction

    Public Property ColorLessOrEqualThanZero As Windows.Media.Brush = Brushes.LightGray

    Public Property ColorMoreThanZero As Windows.Media.Brush = Brushes.Black

    Sub New()
        MyBase.New(Nothing)
        Me.Funct = New Func(Of Object, Object)(AddressOf MoreThenZeroToBrush)
    End Sub

    ''' <summary>
    ''' Nothing, zero, negatives and values that fail the Double conversion all fall through to
    ''' ColorLessOrEqualThanZero, so 0.5 gives ColorMoreThanZero while "abc" throws, is swallowed
    ''' and gives LightGray by default.
    ''' </summary>
    Private Function MoreThenZeroToBrush(Value As Object) As Windows.Media.Brush
        Try
            If Value IsNot Nothing Then
                Dim d As Double = Value
                If d > 0 Then
                    Return ColorMoreThanZero
                End If
            End If
        Catch ex As Exception

        End Try
        Return ColorLessOrEqualThanZero
    End Function

End Class
