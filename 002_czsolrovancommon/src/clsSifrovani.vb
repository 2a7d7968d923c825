Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Public Class clsSifrovani
    Private Shared ReadOnly mHeslo As String
    Private Const mOldString As String = "-a280jkV "
    Private Const mNewString As String = "i5kd:4eWc"
    Private Const mBlockSize As Integer = 1024
    Private Shared ReadOnly mDESalg As New TripleDESCryptoServiceProvider
    Private Const POCET_HVEZDICEK As Integer = 5

    Private Const PASSWORD_CHARS_LCASE As String = "abcdefgijkmnopqrstwxyz"
    Private Const PASSWORD_CHARS_UCASE As String = "ABCDEFGHJKLMNPQRSTWXYZ"
    Private Const PASSWORD_CHARS_NUMERIC As String = "23456789"
    Private Const PASSWORD_CHARS_SPECIAL As String = "*$-+?_&=!%{}/"

    Enum BezpecnostHesla As Integer
        Ciselne = 1
        MalePismena = 2
        VelkaPismena = 4
        Znaky = 8
        BezZnaku = 7
        SilneHeslo = 15
    End Enum


    'Shared Constructor nastavuje TripleDES a heslo
    Shared Sub New()
        mHeslo = "<DEFAULT_PASSWORD>"
    End Sub

    <Obsolete("Použij bezpečnější šifrování - AES")>
    Public Shared Function Decrypt(ByVal ZakodovanyText As String, Optional ByVal Heslo As String = "") As String
        'převede zakódovaný unicode a zakódovaný string do pole bytů
        Dim Cipher() As Byte = GetBytes(ZakodovanyText)
        'načtení pole Cipher do stream
        Dim s As New System.IO.MemoryStream(Cipher)
        'nastaví initializační vektor a klíč
        Dim dec As CryptoStream
        SyncLock mDESalg
            mDESalg.IV = New System.Text.ASCIIEncoding().GetBytes(Left(IIf(Heslo <> "", Heslo, mHeslo) & "9faA34uDS93AJL#f", 8))
            mDESalg.Key = New System.Text.ASCIIEncoding().GetBytes(Left("lkj" & IIf(Heslo <> "", Heslo, mHeslo) & "ha3489faA34uDS93AJL#f", 24))
            'decrypter čte data ze streamu
            dec = New CryptoStream(s, mDESalg.CreateDecryptor, CryptoStreamMode.Read)
        End SyncLock
        'read the decrypted data out of the crypto stream
        'and place it into a byte array
        Dim buffer(mBlockSize - 1) As Byte
        Dim bytesRead As Integer
        Dim SB As New System.Text.StringBuilder
        Do
            bytesRead = dec.Read(buffer, 0, buffer.Length)
            SB.Append(New System.Text.UnicodeEncoding().GetString(buffer, 0, bytesRead))
        Loop While bytesRead = mBlockSize
        dec.Close()
        s.Close()
        Return SB.ToString
    End Function

    <Obsolete("Použij bezpečnější šifrování - AES")>
    Public Shared Function Encrypt(ByVal KZakodovani As String, Optional ByVal Heslo As String = "") As String
        'vstupní data budou zapisována do paměťového media
        Dim M As New System.IO.MemoryStream
        'string se převede do pole bytů
        Dim KZakodovaniBuffer() As Byte = New UnicodeEncoding().GetBytes(KZakodovani)
        'nastaví initializační vektor a klíč
        Dim C As CryptoStream
        SyncLock mDESalg
            mDESalg.IV = New System.Text.ASCIIEncoding().GetBytes(Left(IIf(Heslo <> "", Heslo, mHeslo) & "9faA34uDS93AJL#f", 8))
            mDESalg.Key = New System.Text.ASCIIEncoding().GetBytes(Left("lkj" & IIf(Heslo <> "", Heslo, mHeslo) & "ha3489faA34uDS93AJL#f", 24))
            'objekt pro šifrování se napojí na medium a připraví se na zápis do něj
            C = New CryptoStream(M, mDESalg.CreateEncryptor, CryptoStreamMode.Write)
        End SyncLock
        'ze vstupu se zakódují data a zapíšou se tím do media
        C.Write(KZakodovaniBuffer, 0, KZakodovaniBuffer.Length)
        C.Close()
        M.Close()
        'převedení streamu do pole bytů  
        Return GetString(M.ToArray)
    End Function
    Public Shared Function EncryptAES(ByVal KZakodovani As String, ByVal Heslo As String) As String
        'vstupní data budou zapisována do paměťového media
        Dim M As New System.IO.MemoryStream
        'string se převede do pole bytů
        Dim KZakodovaniBuffer() As Byte = New UnicodeEncoding().GetBytes(KZakodovani)
        'implementace AES
        Dim AES As Rijndael = Rijndael.Create
        'nastaví initializační vektor a klíč
        AES.IV = New System.Text.ASCIIEncoding().GetBytes(Left(IIf(Heslo <> "", Heslo, mHeslo) & "9faA34uDS93AJL#f", 16))
        AES.Key = New System.Text.ASCIIEncoding().GetBytes(Left("lkj" & IIf(Heslo <> "", Heslo, mHeslo) & "ha3489faA34uDS93AJL#f", 24))
        'objekt pro šifrování se napojí na medium a připraví se na zápis do něj
        Dim C As New CryptoStream(M, AES.CreateEncryptor, CryptoStreamMode.Write)
        'ze vstupu se zakódují data a zapíšou se tím do media
        C.Write(KZakodovaniBuffer, 0, KZakodovaniBuffer.Length)
        C.Close()
        Return GetString(M.ToArray)
    End Function

    Public Shared Function DecryptAES(ByVal ZakodovanyText As String, ByVal Heslo As String) As String
        'převede zakódovaný unicode a zakódovaný string do pole bytů
        Dim Cipher() As Byte = GetBytes(ZakodovanyText)
        'načtení pole Cipher do stream
        Dim s As New System.IO.MemoryStream(Cipher)
        'implementace AES
        Dim AES As Rijndael = Rijndael.Create
        'nastaví initializační vektor a klíč
        AES.IV = New System.Text.ASCIIEncoding().GetBytes(Left(IIf(Heslo <> "", Heslo, mHeslo) & "9faA34uDS93AJL#f", 16))
        AES.Key = New System.Text.ASCIIEncoding().GetBytes(Left("lkj" & IIf(Heslo <> "", Heslo, mHeslo) & "ha3489faA34uDS93AJL#f", 24))
        'decrypter čte data ze streamu
        Dim dec As CryptoStream = New CryptoStream(s, AES.CreateDecryptor, CryptoStreamMode.Read)
        'read the decrypted data out of the crypto stream
        'and place it into a byte array
        Dim buffer(mBlockSize - 1) As Byte
        Dim bytesRead As Integer
        Dim SB As New System.Text.StringBuilder
        Do
            bytesRead = dec.Read(buffer, 0, buffer.Length)
            SB.Append(New System.Text.UnicodeEncoding().GetString(buffer, 0, bytesRead))
        Loop While bytesRead = mBlockSize
        dec.Close()
        s.Close()
        Return SB.ToString
    End Function

    Public Shared Function EncryptAES(ByVal KZakodovani As String) As String
        Return EncryptAES(KZakodovani, "")
    End Function

    Public Shared Function DecryptAES(ByVal ZakodovanyText As String) As String
        Return DecryptAES(ZakodovanyText, "")
    End Function

    Private Shared Function GetString(ByVal ByteArray() As Byte) As String
        Dim S As New StringBuilder
        S.EnsureCapacity(2 * ByteArray.Length)
        For Each B As Byte In ByteArray
            S.Append(Right("0" & Hex(B), 2))
        Next
        Return S.ToString
    End Function
    Private Shared Function GetBytes(ByVal Text As String) As Byte()
        Dim B(Text.Length / 2 - 1) As Byte
        For I As Integer = 0 To B.Length - 1
            B(I) = CDec("&H" & Text.Substring(2 * I, 2))
        Next
        Return B
    End Function

    <Obsolete("Používat raději bezpečnější metodu SHA1guid")>
    Public Shared Function md5(Retezec As String) As Guid
        Dim x = System.Text.Encoding.GetEncoding(1250).GetBytes(Retezec)
        Dim h = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim hash = h.ComputeHash(x)
        Dim g As New Guid(hash)
        Return g
    End Function

    Public Shared Function md5str(Retezec As String) As String
        Dim x = System.Text.Encoding.GetEncoding(1250).GetBytes(Retezec)
        Dim h = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim hash = h.ComputeHash(x)
        Return Join(hash.Select(Function(b) Right("00" & Hex(b), 2)).ToArray, "")
    End Function

    Private Shared Function SHA1(ByVal Retezec As String) As Byte()
        Dim sha As SHA1CryptoServiceProvider
        sha = New SHA1CryptoServiceProvider()
        Dim hash() As Byte
        hash = System.Text.Encoding.ASCII.GetBytes(Retezec)
        Return sha.ComputeHash(hash)
    End Function

    Public Shared Function SHA1str(Retezec As String) As String
        Dim hash = SHA1(Retezec)
        Dim hashedString As String = ""
        Dim hashbyte As Byte
        For Each hashbyte In hash

            hashedString += hashbyte.ToString("X2")
        Next
        Return hashedString
    End Function

    Public Shared Function SHA1guid(Retezec As String) As Guid
        Dim hash = SHA1(Retezec)
        Dim hashedString As String = ""
        Dim hashbyte As Byte
        For Each hashbyte In hash
            hashedString += hashbyte.ToString("x2")
        Next
        Dim hashedGuid As Guid = New Guid(Microsoft.VisualBasic.Left(hashedString, 32))
        Return hashedGuid
    End Function

    <Obsolete("Použij přetížení s SHA1")>
    Public Function SecurityHASH(ByVal Retezec As String) As Guid
        Return SecurityHASH(Retezec, TypHashe.MD5)
    End Function

    Enum TypHashe
        MD5
        SHA1
    End Enum

    Public Function SecurityHASH(ByVal Retezec As String, ByVal TypHashe As TypHashe) As Guid
        Dim I As Integer
        For I = 0 To mOldString.Length - 1
            Retezec = Retezec.Replace(mOldString.Substring(I, 1), mNewString.Substring(I, 1))
        Next
        I = 0.58 * Retezec.Length
        Retezec = Retezec.Substring(I) & "a" & Retezec.Substring(0, I)
        Select Case TypHashe
            Case TypHashe.MD5
                Return md5(Retezec)
            Case TypHashe.SHA1
                Return SHA1guid(Retezec)
        End Select
    End Function

    Public Shared Function OverMU(ByVal AR As String, ByVal Challenge As String, ByVal CertFile As String) As String
        Return sOver(AR, Challenge)

    End Function


    Public Shared Function sOver(ByVal sAR As String, ByVal sChallenge As String) As String

        'overí, zda AR, který dostane pověřovací autorita, je podepsáno
        'veřejným klíčem RSA certifikátu,
        'sChallenge  náš číselný kód, musí být vrácen s výsledkem 
        'error code:
        'return null ... chyba v parametru AR
        'return "" ...  neověřeno
        'return hodnota atributu postnumber v ověřeném podpisu
        Dim e() As Byte = {1, 0, 1}
        'modul veřejného klíče certifikátu
        Dim n(127) As Byte

        Try
            'odstraním ASCII kódy
            While InStr(sAR, "%") > 0
                Dim sOca As String = Mid(sAR, InStr(sAR, "%") + 1, 2)
                Dim sOChar As String = Chr(Convert.ToInt32(sOca, 16))
                sAR = Replace(sAR, "%" & sOca, sOChar)
            End While
        Catch ex As Exception

        End Try
        'rozdělím
        Dim sText() As String = sAR.Split("*")
        If (sText.Length <> 6) Then Return Nothing
        Dim sMU As String = sText(2)  'mU
        Dim sMR As String = sText(4)  'mR
        Dim sMS As String = sText(5)  'Podpis

        Try
            'difraguji CR
            If (sChallenge = "") Then
                Dim i = System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(sMR))
                If (Not IsNumeric(i)) OrElse (CInt(i) Mod 17 <> 0) Then Return Nothing
            Else
                If Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(sChallenge)) <> sMR Then Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Dim Data() As Byte
        Dim Signature() As Byte
        'proákuju podpis.. 
        Try
            Signature = Convert.FromBase64String(sMS)

            'data se podepisují ze stringu podle mRO (base64 převedeno na text)
            Dim s(4) As String
            Array.Copy(sText, s, 5)
            Data = System.Text.Encoding.ASCII.GetBytes(Join(s, "*"))
        Catch pe As FormatException
            'neplatný formát base64 - prasek ...
            Return Nothing
        Catch ex As Exception

            Return Nothing
        End Try


        'vyrobím klicanku a naimportuju ji
        Dim Key As New System.Security.Cryptography.RSACryptoServiceProvider
        Dim rsaParams As RSAParameters = New RSAParameters
        rsaParams.Modulus = n
        rsaParams.Exponent = e
        Key.ImportParameters(rsaParams)
        'overím...
        Dim bVerified As Boolean
        Try
            bVerified = Key.VerifyData(Data, "SHA1", Signature)
            If (bVerified) Then
                Return sMU
            Else
                Return ""
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function GenerovaniHesla(ByVal Delka As Integer, ByVal SilaHesla As BezpecnostHesla) As String
        Return GenerovaniHesla(Delka, Delka, SilaHesla)
    End Function

    Public Shared Function GenerovaniHesla(ByVal minLength As Integer, ByVal maxLength As Integer, ByVal SilaHesla As BezpecnostHesla) As String
        If ((minLength <= 0) Or (maxLength <= 0) Or (minLength > maxLength)) Then
            Return Nothing
        End If
        Dim charGroupsArray(-1)() As Char
        Select Case SilaHesla
            Case BezpecnostHesla.Ciselne
                ReDim charGroupsArray(0)
                charGroupsArray(0) = PASSWORD_CHARS_NUMERIC.ToCharArray()
            Case BezpecnostHesla.VelkaPismena
                ReDim charGroupsArray(0)
                charGroupsArray(0) = PASSWORD_CHARS_UCASE.ToCharArray()
            Case BezpecnostHesla.MalePismena
                ReDim charGroupsArray(0)
                charGroupsArray(0) = PASSWORD_CHARS_LCASE.ToCharArray()
            Case BezpecnostHesla.Znaky
                ReDim charGroupsArray(0)
                charGroupsArray(0) = PASSWORD_CHARS_SPECIAL.ToCharArray()
            Case BezpecnostHesla.MalePismena + BezpecnostHesla.VelkaPismena
                ReDim charGroupsArray(1)
                charGroupsArray(0) = PASSWORD_CHARS_LCASE.ToCharArray()
                charGroupsArray(1) = PASSWORD_CHARS_UCASE.ToCharArray()
            Case BezpecnostHesla.SilneHeslo
                ReDim charGroupsArray(3)
                charGroupsArray(0) = PASSWORD_CHARS_LCASE.ToCharArray()
                charGroupsArray(1) = PASSWORD_CHARS_UCASE.ToCharArray()
                charGroupsArray(2) = PASSWORD_CHARS_NUMERIC.ToCharArray()
                charGroupsArray(3) = PASSWORD_CHARS_SPECIAL.ToCharArray()
            Case BezpecnostHesla.MalePismena + BezpecnostHesla.VelkaPismena + BezpecnostHesla.Ciselne
                ReDim charGroupsArray(2)
                charGroupsArray(0) = PASSWORD_CHARS_LCASE.ToCharArray()
                charGroupsArray(1) = PASSWORD_CHARS_UCASE.ToCharArray()
                charGroupsArray(2) = PASSWORD_CHARS_NUMERIC.ToCharArray()
            Case Else
                Return Nothing
        End Select
        ' Array obsahující aktuální počet znaků ve skupině
        Dim charsLeftInGroupArray() As Integer
        ReDim charsLeftInGroupArray(charGroupsArray.Length - 1)

        For i As Integer = 0 To charsLeftInGroupArray.Length - 1
            charsLeftInGroupArray(i) = charGroupsArray(i).Length
        Next

        ' Array obsahující Index aktuální Group, ze kterého je získán náhodný znak
        Dim leftGroupArray() As Integer
        ReDim leftGroupArray(charGroupsArray.Length - 1)

        For i As Integer = 0 To leftGroupArray.Length - 1
            leftGroupArray(i) = i
        Next
        ' Cyklování přidáním náhodných znaků heslu
        Dim rndCharGroup As Integer
        Dim rndChar As Integer

        Dim rnd As New System.Security.Cryptography.RNGCryptoServiceProvider()

        ' Definice velikosti pole
        Dim password() As Char
        If minLength < maxLength Then ReDim password(NahodneCislo(rnd, minLength - 1, maxLength)) Else ReDim password(minLength - 1)


        ' Cyklování přidáním náhodných znaků heslu
        Dim posledniSkupina As Integer = leftGroupArray.Length - 1
        Dim nakolikrat, posledniIndex As Integer
        For i As Integer = 0 To password.Length - 1
            ' náhodný index, ze kterého je získán náhodný znak
            If posledniSkupina = 0 Then
                rndCharGroup = 0
            Else
                rndCharGroup = NahodneCislo(rnd, 0, posledniSkupina)
            End If

            ' Získání Group index ze kterého dojde k získání znaku 
            nakolikrat = leftGroupArray(rndCharGroup)

            ' Získání náhodného znaku ze skupiny
            posledniIndex = charsLeftInGroupArray(nakolikrat) - 1
            If posledniIndex = 0 Then
                rndChar = 0
            Else
                rndChar = NahodneCislo(rnd, 0, posledniIndex + 1)
            End If

            ' Přidání znaku
            password(i) = charGroupsArray(nakolikrat)(rndChar)

            ' Pokud došel do konce skupiny, obnov počet znaků
            If (posledniIndex = 0) Then
                charsLeftInGroupArray(nakolikrat) = charGroupsArray(nakolikrat).Length
            Else
                ' vynech znak
                If (posledniIndex <> rndChar) Then
                    Dim temp As Char = charGroupsArray(nakolikrat)(posledniIndex)
                    charGroupsArray(nakolikrat)(posledniIndex) = charGroupsArray(nakolikrat)(rndChar)
                    charGroupsArray(nakolikrat)(rndChar) = temp
                End If
                ' Zmenš hodnotu 
                charsLeftInGroupArray(nakolikrat) -= 1
            End If

            ' Blok kódu pro refresh
            If posledniSkupina = 0 Then
                ' Pokud došel do konce skupiny nastav obnovení počtu
                posledniSkupina = leftGroupArray.Length - 1
            Else
                If posledniSkupina <> rndCharGroup Then
                    Dim temp As Integer = leftGroupArray(posledniSkupina)
                    leftGroupArray(posledniSkupina) = leftGroupArray(rndCharGroup)
                    leftGroupArray(rndCharGroup) = temp
                End If
                posledniSkupina -= 1
            End If
        Next
        Return New String(password)
    End Function

    ' Náhodné číslo z rozsahu minValue (včetně) až maxValue (mimo)
    Private Shared Function NahodneCislo(ByVal rng As RandomNumberGenerator, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If maxValue <= minValue Then Return minValue
        Dim rozsah As Long = CLng(maxValue) - minValue
        Dim limit As Long = (4294967296L \ rozsah) * rozsah
        Dim b(3) As Byte
        Dim hodnota As Long
        Do
            rng.GetBytes(b)
            hodnota = BitConverter.ToUInt32(b, 0)
        Loop While hodnota >= limit
        Return CInt(minValue + hodnota Mod rozsah)
    End Function
End Class
