''' <summary>
''' Turns a nullable Boolean into a plain one and back again, with False standing in for a missing
''' value.
''' </summary>
Public Class ConvNullableBoolToBool
    Inherits ConvFunction

    Sub New()
        MyBase.New(Nothing)
        Me.Funct = New Func(Of Object, Object)(AddressOf ConvNullableBoolToBool)
        Me.FunctBack = New Func(Of Object, Object)(AddressOf ConvNullableBoolToBoolBack)
    End Sub

    ''' <summary>
    ''' Nothing and an empty Boolean? both read as False.
    ''' </summary>
    Private Function ConvNullableBoolToBool(Value As Object) As Boolean
        If Value IsNot Nothing Then
            Dim val As Boolean? = Value
            If val.HasValue Then Return val.Value
        End If
        Return False
    End Function

    ''' <summary>
    ''' Nothing comes back as False, not as an empty Boolean?, so this direction never yields an
    ''' empty value.
    ''' </summary>
    Private Function ConvNullableBoolToBoolBack(Value As Object) As Boolean?
        If Value IsNot Nothing Then
            Return Value
        End If
        Return False
    End Function

End Class
