''' <summary>
''' Reads the value as a Decimal and gives True for any nonzero number, in the forward direction
''' only.
''' </summary>
Public Class ConvNumberToBoolean
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf Number2Boolean))
    End Sub

    Private Shared Function Number2Boolean(obj As Object) As Object
        ' Nothing converts to 0 and so gives False, and values that fail the conversion also give
        ' False.
        Try
            Dim x As Decimal = obj
            Return x <> 0
        Catch
            Return False
        End Try
    End Function
End Class
