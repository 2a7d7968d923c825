''' <summary>
''' Formats a number as percentage text, in the forward direction only.
''' </summary>
Public Class ConvProcenta
    Inherits ConvFunction

    Sub New()
        MyBase.New(New Func(Of Object, Object)(AddressOf ConvObjToPercent), Nothing)
    End Sub

    Private Shared Function ConvObjToPercent(y As Object) As String
        Try
            Dim x As Double
            ' Format "P" multiplies by 100, so 0.25 prints as 25 percent in the current culture's
            ' style, and text that does not parse gives an empty string.
            If Double.TryParse(y, x) Then Return x.ToString("P")
            Return ""
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return ""
        End Try
    End Function
End Class
