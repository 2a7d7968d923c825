' Maps a value to one shared near-black brush when it is a number above zero, and to Nothing
' otherwise.
Imports System.Windows.Media
Imports cz.solrovan.common

Public Class BlackColorConverter
    Inherits ConvFunction
    Dim colB As SolidColorBrush = New SolidColorBrush(Color.FromArgb((255), (33), (33), (33)))

    Public Sub New()
        MyBase.New(Nothing, Nothing)
        ' The base is built without a function, so the converter logic is attached here.
        Me.Funct = AddressOf BlackIfMoreThenZero
    End Sub

    Private Function BlackIfMoreThenZero(Value As Object) As Brush

        ' Zero, negative numbers, non-numeric values and Nothing all return Nothing; for example,
        ' 0 or "abc" gives no brush.
        If Value IsNot Nothing AndAlso IsNumeric(Value) AndAlso Value > 0 Then
            Return colB
        End If

        Return Nothing
    End Function

End Class
