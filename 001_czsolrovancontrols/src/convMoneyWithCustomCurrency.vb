' Formats an amount with a currency label for a multi-binding. values(0) is the amount, the
' optional values(1) is the currency text, and the optional values(2) is the number of decimal
' places used for whole amounts. As a markup extension it can be written straight into XAML, and
' each use creates a new converter.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup


Public Class ConvMoneyWithCustomCurrency
    Inherits MarkupExtension
    Implements IMultiValueConverter

    ''' <summary>
    ''' The currency and places fields are overwritten by each Convert call that supplies them, so a
    ''' later call with fewer values reuses what an earlier call set.
    ''' </summary>
    Dim mFormat As String = "# ### ##0"
    Dim mVychoziMena As String = "Kč"
    Dim mPocetDesetinnychMist As Integer = 0

    Sub New()

    End Sub
    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New ConvMoneyWithCustomCurrency()
    End Function
    Sub New(ByVal Funct As Func(Of Object, Object))
    End Sub
    Sub New(ByVal Funct As Func(Of Object, Object), ByVal FunctBack As Func(Of Object, Object))
    End Sub

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            Dim hodnota As Decimal? = values(0)
            If values.Count >= 2 Then
                mVychoziMena = values(1)
            End If
            If values.Count >= 3 Then
                mPocetDesetinnychMist = values(2)
            End If
            Dim aktFormat As String = mFormat
            If hodnota.HasValue Then
                ' An amount with a fraction always gets two decimals. A whole amount gets
                ' mPocetDesetinnychMist zeros, so 3 turns the pattern into "# ### ##0.000".
                If hodnota.Value Mod 1 <> 0 Then
                    If Not aktFormat.EndsWith(".00") Then
                        aktFormat = aktFormat & ".00"
                    End If
                Else
                    Dim zkusFormat As String = New String("# ### ##0")
                    For i = 0 To mPocetDesetinnychMist - 1
                        If i = 0 Then
                            zkusFormat = zkusFormat & "."
                        End If
                        zkusFormat = zkusFormat & "0"
                    Next
                    aktFormat = zkusFormat
                End If
                Return (hodnota.Value.ToString(aktFormat) & " " & mVychoziMena).Trim()
            Else
                Return (Decimal.Zero.ToString(aktFormat) & " " & mVychoziMena).Trim()
            End If

        Catch ex As Exception
            ' A failure, such as an empty values array or an amount that cannot convert to
            ' Decimal, gives an empty string.
            Return ""
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
