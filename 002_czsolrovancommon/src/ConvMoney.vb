''' <summary>
''' Konvertor, ktery zaokrouhi cislo na duheho desetinneho mista a preda ho zpet jako retezec.
''' Retezec je formatovan se mezerami mezi tisíci (tyto se ignorují).
''' </summary>
''' <remarks></remarks>
Public Class ConvMoney
    Inherits ConvFunction

    ''' <summary>
    ''' Pocet mist za desetinou carkou
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property PocetDesetMist As Integer = 0
    ''' <summary>
    ''' These are shared, so changing the currency or PocetDesetMist affects every ConvMoney
    ''' instance at once.
    ''' </summary>
    Public Shared Property VychoziMena As String = "Kč"
    Public mFormat As String

    Public Sub New()
        Me.New("# ### ##0")
    End Sub

    Public Sub New(ByVal Format As String)
        MyBase.New(Nothing)
        mFormat = Format

        Funct = AddressOf Convert
        FunctBack = AddressOf ConvBack
    End Sub


    Public Function Convert(ByVal y As Object) As String
        Try
            Dim ValueY As Decimal? = y
            Dim Format As String = mFormat
            If ValueY IsNot Nothing Then
                ' Only fractional amounts and null use mFormat. Whole amounts always use the fixed
                ' grouping pattern; for example, PocetDesetMist 2 gives "# ### ##0.00".
                If Decimal.Truncate(ValueY.Value) <> ValueY.Value Then
                    'pojistka, ze pokud chci zobrazovat desetinna mista, ty tam budou vzdy zobrazena
                    If Not Format.EndsWith(".00") Then Format += ".00"
                Else
                    'vytazeni parametrické konverze na desetinne misty.
                    Dim formatFinal As New String("# ### ##0")
                    For i = 0 To PocetDesetMist - 1
                        If i = 0 Then formatFinal += "."
                        formatFinal += "0"
                    Next
                    Format = formatFinal
                End If
                ' The decimal separator comes from the current culture. Trim drops the trailing
                ' space when VychoziMena is empty.
                Return (ValueY.Value.ToString(Format) + " " + VychoziMena).Trim()
            Else
                Return (Decimal.Zero.ToString(Format) + " " + VychoziMena).Trim()
            End If
        Catch ex As Exception
            'chyba u konverze se ignoruje.
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Zkonvertuje zadany Text
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ConvertBack(ByVal Text As String) As Decimal
        Return ConvBack(Text)
    End Function

    Private Function ConvBack(ByVal Text As String) As Decimal
        Try
            ' Ordinary spaces and the currency text are removed and a dot becomes a comma, so
            ' parsing expects a comma separator. Null or unparsable text yields zero.
            Text = Text.Replace(VychoziMena, "").Replace(" ", "").Replace(".", ",")
            If IsNumeric(Text) Then
                Return CDec(Text)
            Else
                Return Decimal.Zero
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return Decimal.Zero
        End Try
    End Function
End Class
