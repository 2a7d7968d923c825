' Converter built on ConvFunction that turns a value's text into a spaced phrase: a leading,
' case-sensitive "cls" is dropped and camel-case words are split, so "clsKlientAdresa" becomes
' "Klient adresa". Nothing, or any exception, gives an empty string.
Imports cz.solrovan.common

Public Class convOdstranCls
    Inherits ConvFunction

    Sub New()
        MyBase.New(AddressOf odstranCls)
    End Sub

    Private Shared Function odstranCls(ByVal Value As Object) As String
        If (Value Is Nothing) Then Return ""
        Try
            Dim sValue As String = Value.ToString()
            If sValue.StartsWith("cls") Then
                sValue = sValue.Substring(3, sValue.Length - 3)
            End If
            Return rozsekejSlova(sValue)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function rozsekejSlova(ByVal Slovo As String) As String
        If String.IsNullOrEmpty(Slovo) Then Return ""
        Slovo = Char.ToUpper(Slovo.Chars(0)) & Slovo.Substring(1, Slovo.Length - 1)
        Dim novySlovo As String = ""
        Dim prevUpper As Boolean = False

        ' An uppercase letter right after another uppercase letter stays joined, so "SKUKod"
        ' remains "SKUKod"; only a capital that follows a non-capital starts a new, lowercased
        ' word.
        For Each znak As Char In Slovo
            If Not prevUpper AndAlso Char.IsUpper(znak) Then
                If (novySlovo.Length = 0) Then
                    novySlovo = znak
                Else
                    novySlovo &= " " & Char.ToLower(znak)
                End If
                prevUpper = True
            Else
                novySlovo &= znak
                prevUpper = Char.IsUpper(znak)
            End If
        Next
        Return novySlovo
    End Function

End Class
