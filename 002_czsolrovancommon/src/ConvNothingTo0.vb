''' <summary>
''' Replaces Nothing with the integer 0 and passes every other value through unchanged, in the
''' forward direction only.
''' </summary>
Public Class ConvNothingTo0
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf NulaMistoNothing))
    End Sub

    Private Shared Function NulaMistoNothing(Value As Object) As Object
        If Value Is Nothing Then Return 0
        Return Value
    End Function
End Class
