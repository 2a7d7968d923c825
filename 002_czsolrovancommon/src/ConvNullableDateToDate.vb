''' <summary>
''' Maps a nullable date to a plain one going forward, using the current date when it is missing,
''' and back to a nullable date.
''' </summary>
Public Class ConvNullableDateToDate
    Inherits ConvFunction

    Sub New()
        ' Both functions are Shared, so their delegates can go straight into the base constructor.
        MyBase.New(New Func(Of Object, Object)(AddressOf ConvNullableDateToDate), New Func(Of Object, Object)(AddressOf ConvDateToNullableDate))
    End Sub

    Private Shared Function ConvNullableDateToDate(Value As Object) As Date
        If Value IsNot Nothing Then
            Dim val As Date? = Value
            If val.HasValue Then Return val.Value
        End If
        ' Today is read on each call, so a missing value shows the date at the moment of
        ' conversion.
        Return Today
    End Function

    Private Shared Function ConvDateToNullableDate(Value As Object) As Date?
        Dim res As Date?
        ' res is never assigned, so Nothing comes back as an empty Date?.
        If Value Is Nothing Then
            Return res
        Else
            Return Value
        End If
    End Function


End Class
