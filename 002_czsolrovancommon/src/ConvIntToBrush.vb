Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Prevadi selecteditem na brush
''' </summary>
Public Class ConvIntToBrush
    Inherits ConvFunction

    ''' <summary>
    ''' Hodnota jakou byt musi byt cislo aby se vratil ColorLessThanVal
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Threshold As Integer = 0

    Public Property ColorLessThanVal As Brush = Brushes.LightGray

    Public Property ColorMoreThanVal As Brush = Brushes.Black

    Public Sub New()
        MyBase.New(Nothing)
        Funct = AddressOf IntToBrush
    End Sub

    ''' <summary>
    ''' With Threshold 0, -1 gives ColorLessThanVal and 0 gives ColorMoreThanVal. Null also gives
    ''' ColorLessThanVal.
    ''' </summary>
    Private Function IntToBrush(Value As Object) As Brush
        If Value IsNot Nothing Then
            ' CInt rounds, so -0.4 becomes 0 and is not below a threshold of 0.
            Dim ValueInt As Integer = CInt(Value)
            If ValueInt < Threshold Then
                Return ColorLessThanVal
            Else
                Return ColorMoreThanVal
            End If
        End If
        Return ColorLessThanVal
    End Function
End Class
