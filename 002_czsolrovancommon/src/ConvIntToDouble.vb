''' <summary>
''' Prevadi int na double.
''' </summary>
Public Class ConvIntToDouble
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf ConvIntToDouble, AddressOf ConvIntToDoubleBack)
    End Sub

    Private Shared Function ConvIntToDouble(Value As Object) As Double
        If Value Is Nothing Then Return Nothing
        Return CDbl(Value)
    End Function

    ''' <summary>
    ''' Nothing here returns 0. CInt rounds halves to even, so 3.5 gives 4 and 2.5 gives 2.
    ''' </summary>
    Private Shared Function ConvIntToDoubleBack(Value As Object) As Integer
        If Value Is Nothing Then Return Nothing
        Return CInt(Value)
    End Function
End Class
