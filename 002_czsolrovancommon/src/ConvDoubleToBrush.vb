' Maps a number to one of the Colors brushes by finding the first entry in Thresholds that the
' value is below. When Abs is set, the magnitude is used instead.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Prevadi cislo na barvu.
''' </summary>
''' <remarks></remarks>
Public Class ConvDoubleToBrush
    Inherits ConvFunction

    ''' <summary>
    ''' Hodnoty pro prirazeni urcite barvy.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Thresholds As Integer() = {5, 10}

    ''' <summary>
    ''' Barevna odstiny.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Colors As Brush() = {CType(New BrushConverter().ConvertFrom("#212121"), SolidColorBrush), _
                                         CType(New BrushConverter().ConvertFrom("#82007F"), SolidColorBrush), _
                                         CType(New BrushConverter().ConvertFrom("#EC00E6"), SolidColorBrush)}

    Public Property Abs As Boolean = False

    Public Sub New()
        MyBase.New(Nothing)
        ' The function is assigned here, not passed to MyBase.New, because VB does not allow an
        ' instance method to be referenced in the base constructor call.
        Funct = AddressOf DoubleToBrush
    End Sub

    Private Function DoubleToBrush(ByVal Value As Object) As Brush
        If Value IsNot Nothing Then
            Dim ValueConv As Double = If(Me.Abs, Math.Abs(CDbl(Value)), CDbl(Value))
            ' With the defaults {5, 10}, the value 7 is not below 5 but is below 10, so i is 1 and
            ' the result is Colors(1).
            For i = 0 To Thresholds.Length - 1
                If ValueConv < Thresholds(i) Then
                    If i <= Colors.Length - 1 Then Return Colors(i)
                    Return Colors.Last()
                End If
            Next
            ' Values at or above every threshold get the last colour, so 12 gives Colors(2).
            Return Colors.Last()
        Else
            ' A null value gets the first colour.
            Return Colors.First()
        End If
    End Function

End Class
