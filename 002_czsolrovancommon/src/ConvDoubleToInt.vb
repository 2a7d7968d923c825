''' <summary>
''' Prevadi double na int.
''' </summary>
Public Class ConvDoubleToInt
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf ConvDoubleToInt, AddressOf ConvDoubleToIntBack)
    End Sub

    ''' <summary>
    ''' Returning Nothing from an Integer function yields 0. CInt rounds halves to even, so 2.5
    ''' gives 2.
    ''' </summary>
    Private Shared Function ConvDoubleToInt(Value As Object) As Integer
        If Value Is Nothing Then Return Nothing
        Return CInt(Value)
    End Function

    ''' <summary>
    ''' Here Nothing becomes 0.0.
    ''' </summary>
    Private Shared Function ConvDoubleToIntBack(Value As Object) As Double
        If Value Is Nothing Then Return Nothing
        Return CDbl(Value)
    End Function
End Class
