''' <summary>
''' Upper-cases text using the current culture's rules, in the forward direction only.
''' </summary>
Public Class ConvStrToUpper
    Inherits ConvFunction

    Sub New()
        MyBase.New(Nothing)
        Funct = New Func(Of Object, Object)(AddressOf ToUpper)
    End Sub

    Private Function ToUpper(Text As String) As String
        Try
            ' Nothing text throws here, and the error is logged and Nothing returned.
            Return Text.ToUpper
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Nothing
        End Try
    End Function
End Class
