''' <summary>
''' Prevede Datum na retezec vyjadrujici den v tydnu, den, mesic, rok.
''' </summary>
Public Class ConvDenDatumBezCasu
    Inherits ConvFunction
    Public Sub New()
        MyBase.New(AddressOf DenDatum)
    End Sub

    Private Shared Function DenDatum(ByVal o As Object) As Object
        Try
            ' The weekday abbreviation follows the current culture. Null, or a value that cannot
            ' convert to Date, yields an empty string.
            Dim Value As Date? = o
            If Value IsNot Nothing Then Return CDate(Value).ToString("ddd d.M.yyyy")
            Return ""
        Catch ex As Exception
            'ingnorovat v prevodu
            Return ""
        End Try
    End Function
End Class
