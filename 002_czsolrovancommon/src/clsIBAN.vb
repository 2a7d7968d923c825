Public Class clsIBAN
    Inherits clsViewModelBase

    Public Shared Property KodStatuProOrganizaci = "CZ"

    ''' <summary>
    ''' The sixteen weights cover the prefix padded to six digits and the number padded to ten, so
    ''' the valid result is a weighted digit sum divisible by 11. Example: number "19" with no
    ''' prefix gives 1*2 + 9*1 = 11, which passes. Inputs longer than 6 or 10 digits keep only their
    ''' rightmost digits.
    ''' </summary>
    Public Shared Function KontrolaNaModulo11(Predcisli As String, CisloUctu As String) As Object
        Static Nasobitel As Byte() = New Byte(15) {10, 5, 8, 4, 2, 1, 6, 3, 7, 9, 10, 5, 8, 4, 2, 1}
        Dim Cislo As String = Right("000000" & Predcisli, 6) & Right("0000000000" & CisloUctu, 10)
        Dim CelkemModulo As Integer = 0

        For I As Integer = 0 To Cislo.Length - 1
            CelkemModulo += Nasobitel(I) * (Asc(Cislo.Chars(I)) - Asc("0"c))
        Next

        Return (CelkemModulo Mod 11 = 0)
    End Function

    ''' <summary>
    ''' Vypočítá IBAN účtu z jeho kódu banky, předčíslí a čísla
    ''' </summary>
    ''' <param name="KodBanky">kód banky (bez "/")</param>
    ''' <param name="PredcisliUctu">předčíslí účtu</param>
    ''' <param name="CisloUctu">číslo účtu</param>
    ''' <returns>vypočítaný IBAN</returns>
    ''' <remarks></remarks>
    Public Shared Function DejIBAN(ByVal KodBanky As String, ByVal PredcisliUctu As String, ByVal CisloUctu As String) As String
        ' CDec requires numeric input, and padding drops any leading zeros given. A value longer
        ' than the format keeps its length and shifts the fixed IBAN offsets.
        KodBanky = CDec(IIf(String.IsNullOrEmpty(KodBanky), "0", KodBanky)).ToString("0000")
        PredcisliUctu = CDec(IIf(String.IsNullOrEmpty(PredcisliUctu), "0", PredcisliUctu)).ToString("000000")
        CisloUctu = CDec(IIf(String.IsNullOrEmpty(CisloUctu), "0", CisloUctu)).ToString("0000000000")

        ' The check digits are computed with "00" in their place, then 98 minus the remainder. The
        ' two-digit format keeps a result such as 5 as "05".
        Dim Kontrolni As Integer = 98 - Mod97(dejIBANProOvereni(KodStatuProOrganizaci.ToUpper & "00" & KodBanky & PredcisliUctu & CisloUctu))
        Return KodStatuProOrganizaci & CDec(Kontrolni).ToString("00") & KodBanky & PredcisliUctu & CisloUctu
    End Function

    Public Shared Function DejIBAN(ByVal KodBanky As String, ByVal CisloUctu As String) As String
        ' A single part means no prefix, and more than one hyphen is rejected.
        Dim Casti() As String = CisloUctu.Split("-")

        If Casti.Count = 1 Then
            Return DejIBAN(KodBanky, "000000", Trim(Casti(0)))
        ElseIf Casti.Count = 2 Then
            Return DejIBAN(KodBanky, Trim(Casti(0)), Trim(Casti(1)))
        Else
            Throw New ArgumentException("Zadáno nesprávné číslo účtu: " & CisloUctu)
        End If
    End Function

    ''' <summary>
    ''' Vrátí naformátovaný IBAN: předčíslí-čísloúčtu/kódbanky
    ''' </summary>
    ''' <param name="IBAN">Platný IBAN</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NaformatujIBAN(ByVal IBAN As String) As String
        ' An invalid IBAN makes every part empty, so the result is then "-/". The parts keep their
        ' zero padding.
        Return PredcisliUctuZIBANu(IBAN) & "-" & CisloUctuZIBANu(IBAN) & "/" & KodBankyZIBANu(IBAN)
    End Function

    Public Shared Function NaformatujIBAN(ByVal KodBanky As String, ByVal CisloUctu As String) As String
        Return NaformatujIBAN(DejIBAN(KodBanky, CisloUctu))
    End Function

    ''' <summary>
    ''' Fixed offsets follow the 24-character layout built by DejIBAN: country and check at 0-3,
    ''' bank at 4-7, prefix at 8-13, number at 14-23.
    ''' </summary>
    Public Shared Function CisloUctuZIBANu(ByVal IBAN As String) As String
        If overIBAN(IBAN) Then
            Return IBAN.Substring(14, 10)
        Else
            Return ""
        End If
    End Function

    Public Shared Function KodBankyZIBANu(ByVal IBAN As String) As String
        If overIBAN(IBAN) Then
            Return IBAN.Substring(4, 4)
        Else
            Return ""
        End If
    End Function

    Public Shared Function PredcisliUctuZIBANu(ByVal IBAN As String) As String
        If overIBAN(IBAN) Then
            Return IBAN.Substring(8, 6)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Ověří platnost IBANu (testuje kontrolní číslice)
    ''' </summary>
    ''' <param name="IBAN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function overIBAN(ByVal IBAN As String) As Boolean
        ' Any failure counts as invalid, such as null, a string shorter than four characters or a
        ' character other than a letter or digit.
        Try
            Return Mod97(dejIBANProOvereni(IBAN)) = 1
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Převede znaky v IBANu na číslice. Tato funkce nenahrazuje kontrolu platnosti IBANu (tuto kontrolu provádí metoda overIBAN()).
    ''' </summary>
    ''' <param name="IBAN">převáděný IBAN</param>
    ''' <returns>Převedený IBAN</returns>
    ''' <remarks>- prohodí první 4 znaky s ostatními
    ''' - převede písmena na jejich index v abecedě a přičte 10</remarks>
    Private Shared Function dejIBANProOvereni(ByVal IBAN As String) As String
        Dim prevedenyIBAN As String

        'Prohození
        prevedenyIBAN = IBAN.Substring(4) & IBAN.Substring(0, 4)

        'Převod na čísla
        dejIBANProOvereni = ""
        For Each Znak As Char In prevedenyIBAN
            ' Lowercase letters are accepted. For example C becomes 12 and Z becomes 35.
            If Char.ToUpper(Znak) >= "A" AndAlso Char.ToUpper(Znak) <= "Z" Then 'Velká písmena
                dejIBANProOvereni += (Asc(Char.ToUpper(Znak)) - Asc("A") + 10).ToString
            ElseIf Znak >= "0" AndAlso Znak <= "9" Then
                dejIBANProOvereni += Znak
            Else
                Throw New FormatException("Neplatný znak v IBANu!")
            End If
        Next
    End Function

    Private Shared Function Mod97(ByVal Cislo As String) As Integer
        ' The remainder is taken nine digits at a time so that each piece fits an Integer.
        ' Example: "1234567890" becomes 123456789 mod 97 = 39, then "390" mod 97 = 2.
        Do While Len(Cislo) > 9
            Cislo = "" & (0 + Left(Cislo, 9)) Mod 97 & Mid(Cislo, 10)
        Loop
        Return (0 + Left(Cislo, 9)) Mod 97
    End Function

    ''' <summary>
    ''' Vrací IBAN zadaný jako celé číslo účtu ze standardní ČR soustavy, tj.
    ''' předčíslí - číslo/kód banky
    ''' předčíslí - číslo
    ''' číslo/kód banky
    ''' číslo
    ''' </summary>
    ''' <param name="CisloUctu"></param>
    ''' <returns></returns>
    ''' <remarks>Pokud kód banky není zadán, použije se nulový kód banky.</remarks>
    Public Shared Function DejIBANZCelehoCislaUctu(ByVal CisloUctu As String) As String
        Dim KodBanky As String = ""
        Dim Predcisli As String = ""
        Dim Cislo As String

        ' The bank code is cut off first, so a hyphen or space is looked for only in the account
        ' part. Without "/", the bank code stays empty and becomes "0000".
        If CisloUctu.Contains("/") Then
            KodBanky = CisloUctu.Substring(CisloUctu.IndexOf("/") + 1)
            CisloUctu = CisloUctu.Substring(0, CisloUctu.IndexOf("/"))
        End If

        If CisloUctu.Contains("-") Then
            Predcisli = CisloUctu.Substring(0, CisloUctu.IndexOf("-"))
            CisloUctu = CisloUctu.Substring(CisloUctu.IndexOf("-") + 1)
        ElseIf CisloUctu.Contains(" ") Then
            Predcisli = CisloUctu.Substring(0, CisloUctu.IndexOf(" "))
            CisloUctu = CisloUctu.Substring(CisloUctu.IndexOf(" ") + 1)
        ElseIf CisloUctu.Length > 10 Then 'Ve formátu bez separátorů tvoří předčíslí vše před posledními 10 číslicemi
            Predcisli = CisloUctu.Substring(0, CisloUctu.Length - 10)
            CisloUctu = CisloUctu.Substring(CisloUctu.Length - 10)
        End If

        Cislo = CisloUctu

        If String.IsNullOrEmpty(Predcisli) Then
            Return DejIBAN(KodBanky, CisloUctu)
        Else
            Return DejIBAN(KodBanky, Predcisli, Cislo)
        End If
    End Function
End Class
