' Sends SMS messages through one of two gateways, chosen by the SMSBrana parameter, and records
' each attempt. A lazily created single instance holds the gateway login and password read from
' clsParametr.Jadro. SendSMS first normalises the number with validPhoneNumber. It then either
' builds an XML-RPC call (xmlApiSend, signed by Auth and MD5Hash) and posts it with RequestSend,
' whose reply errDecodeAndShow parses, or issues an HTTP GET in SMSBranaSK. After an XML-RPC send
' it may bill a claim tied to the letter template and stores the SMS through SystemDB. Failures
' are logged, stored as a failed SMS and rethrown.
Imports cz.solrovan.common
Imports System.Collections.ObjectModel
Imports System.Xml
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Reflection

Public Class clsSMS

#Region "Flow Jedinacek a Vypis seznamu bran"

    ''' <summary>
    ''' Endpoint that RequestSend posts every XML-RPC request to; the other gateway builds its own
    ''' address in SMSBranaSK.
    ''' </summary>
    Private Const mSMSServer As String = "http://api.mobilem.cz/xmlrpc_api.xp"
    ''' <summary>
    ''' Credentials used by both gateways; GetDBUserInfo loads them from parameters, and
    ''' setLoginPass and setPassword can replace them.
    ''' </summary>
    Private mSMSLogin As String
    Private mSMSPassword As String

    ''' <summary>
    ''' Single instance, created on the first CreateSMS call and reused afterwards.
    ''' </summary>
    Private Shared mSMS As clsSMS
    ''' <summary>
    ''' Private, so instances come only from CreateSMS. If reading the parameters fails, the
    ''' exception propagates, mSMS stays Nothing and the next CreateSMS call tries again.
    ''' </summary>
    Private Sub New()
        Try
            GetDBUserInfo()
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Time of the last credential read; xmlApiSend rereads the parameters once more than five
    ''' minutes have passed since then.
    ''' </summary>
    Private timeOut As Date

    ''' <summary>
    ''' Also resets timeOut. Values set through setLoginPass or setPassword are therefore replaced
    ''' by the stored parameters on the first send that comes more than five minutes after the last
    ''' read.
    ''' </summary>
    Private Sub GetDBUserInfo()
        ''nactu login a heslo do SMS
        Try
            mSMSLogin = clsParametr.Jadro.SMSBranaLogin.Hodnota
            mSMSPassword = clsParametr.Jadro.SMSBranaHeslo.Hodnota
            timeOut = Now
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

   ''' <summary>
    ''' used to read info from db or to read or change login and/or password from code
    ''' nastavit login a heslo z kodu lze nasledovne:
    '''     clsSMS.CreateSMS().mSMSLogin = "login"
    '''     clsSMS.CreateSMS().mSMSPassword = "password"
   ''' </summary>
   ''' <returns>the Singleton object</returns>

    Public Shared Function CreateSMS() As clsSMS
        Try
            If mSMS Is Nothing Then
                mSMS = New clsSMS
            End If
            Return mSMS
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates the instance first if needed, which reads the stored credentials, and then
    ''' overwrites both values. The override lasts only until xmlApiSend next rereads the
    ''' parameters.
    ''' </summary>
    Public Shared Sub setLoginPass(ByVal login As String, ByVal pass As String)
        Try
            With clsSMS.CreateSMS
                .mSMSLogin = login
                .mSMSPassword = pass
            End With
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Same as setLoginPass, but replaces only the password and keeps the current login.
    ''' </summary>
    Public Shared Sub setPassword(ByVal pass As String)
        Try
            With clsSMS.CreateSMS
                .mSMSPassword = pass
            End With
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Built lazily from SMSBranaEnum; each gateway name is stored with the string of its numeric
    ''' value as key, for example "0" for MobilemCZ and "1" for SMSBranaSK.
    ''' </summary>
    Private Shared mBranySeznam As Collection

    Public Shared ReadOnly Property BranySeznam() As Collection
        Get
            If mBranySeznam Is Nothing Then
                mBranySeznam = New Collection
                Dim fields As FieldInfo() = GetType(SMSBranaEnum).GetFields()
                For Each field As FieldInfo In fields
                    ' Reflection on an enum also returns the instance field value__, which holds
                    ' the underlying number; skipping it leaves only the named constants.
                    If field.Name.Equals("value__") Then Continue For
                    mBranySeznam.Add(field.Name, CStr(field.GetRawConstantValue))
                Next
            End If
            Return mBranySeznam
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Posts the XML to the gateway and returns what errDecodeAndShow extracts from the reply. It
    ''' returns an empty string, with no network call, when the login, password or request is empty.
    ''' </summary>
    Private Function RequestSend(ByVal xmlRequest As String) As String
        Try
            ' A WebException is retried after a three second pause while the counter is above
            ' zero. Starting at 3, this gives up to four attempts, and the fourth failure is
            ' rethrown to the outer handler, which logs it.
            Dim repeatCount As Integer = 3
            While True
                Try
                    If Not mSMSLogin = "" And Not mSMSPassword = "" And Not xmlRequest = "" Then
                        Dim xmlRespond As String
                        ' XmlHTTP request only allows sending and receiving data
                        ' (request->respond) all data are stored in the response
                        Dim clsWebClient As Net.WebClient = New Net.WebClient
                        ' Request and reply are converted with ISO-8859-1 rather than the
                        ' WebClient default encoding.
                        clsWebClient.Encoding = System.Text.Encoding.GetEncoding("iso-8859-1")
                        xmlRespond = clsWebClient.UploadString(mSMSServer, xmlRequest)

                        '' Zjištění chybové hlášky
                        RequestSend = errDecodeAndShow(xmlRespond, xmlRequest)
                    Else
                        RequestSend = ""
                    End If
                    ' Leaves the loop after one successful attempt or after the empty-credential
                    ' case; only a WebException keeps it going.
                    Exit While
                Catch we As WebException
                    If repeatCount > 0 Then
                        repeatCount -= 1
                        Thread.Sleep(3000)
                    Else
                        Throw
                    End If
                Catch ex As Exception
                    Throw
                End Try
            End While
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

#Region "Error Decoding"

    ''' <summary>Dekódování chybové hlášky a vrácení id odeslané SMS v případě potvrzení o přijetí zprávy serverem</summary>
    ''' <param name="xmlResponse">Response od serveru</param>
    ''' <param name="xmlRequest">xmlRequest v tomto kontextu slouží jen pro další info v logu v případě chyby responzu z jejich serveru</param>
    ''' <returns>id odeslané zprávy</returns>
    Private Function errDecodeAndShow(ByVal xmlResponse As String, ByVal xmlRequest As String) As String
        Try
            Dim accountName As String = String.Empty
            errDecodeAndShow = ""

            Dim xmlDocument As XmlDocument = New XmlDocument
            ' Drops anything before the XML declaration. If the reply has none, IndexOf gives -1
            ' and Substring throws; the handler below then logs the reply and request before
            ' rethrowing.
            xmlResponse = xmlResponse.Substring(xmlResponse.IndexOf("<?xml"))
            xmlDocument.LoadXml(xmlResponse)
            ' Walks every name element in document order, so the outcome depends on member order.
            ' A message id member returns at once and an error member throws. The phone member
            ' ends the scan and returns either the decoded account name or "OK" with the e-mail
            ' and credit lines collected so far.
            For Each xmlNode As XmlNode In xmlDocument.SelectNodes("//name")
                If xmlNode.InnerText = "errmsg" Then
                    ' The server's error text, decoded and suffixed with " !", becomes the
                    ' exception message that SendSMS stores as the failure reason.
                    Throw New Exception(validStringDecode(xmlNode.ParentNode.SelectSingleNode("value/string").InnerText) & " !")
                ElseIf xmlNode.InnerText = "smsid" Then ' id posete SMS odchozi zpravy, potrebueme pokud chce preposhlat jen ackonowledge (ACK)
                    Return xmlNode.ParentNode.SelectSingleNode("value/string").InnerText
                ElseIf xmlNode.InnerText = "name" Then
                    ' Name and surname are joined with a space, e.g. A and B give "A B". If phone
                    ' comes before them, the name is still empty and the contact lines are
                    ' returned instead.
                    accountName = xmlNode.ParentNode.SelectSingleNode("value/string").InnerText & " "
                ElseIf xmlNode.InnerText = "surname" Then
                    accountName += xmlNode.ParentNode.SelectSingleNode("value/string").InnerText
                ElseIf xmlNode.InnerText = "email" Then
                    ' Only the escapes %40 and %2B in the e-mail and phone values are restored by
                    ' hand; other escapes stay as they are.
                    errDecodeAndShow &= "E-mail: " & xmlNode.ParentNode.SelectSingleNode("value/string").InnerText.Replace("%40", "@") & vbCrLf
                ElseIf xmlNode.InnerText = "credit" Then
                    errDecodeAndShow &= "Kredit: " & xmlNode.ParentNode.SelectSingleNode("value/string").InnerText & vbCrLf
                ElseIf xmlNode.InnerText = "phone" Then
                    errDecodeAndShow &= "Tel.: " & xmlNode.ParentNode.SelectSingleNode("value/string").InnerText.Replace("%2B", "+") & vbCrLf
                    If String.IsNullOrEmpty(accountName.Trim) Then
                        Return "OK" & vbCrLf & errDecodeAndShow
                    Else
                        Return validStringDecode(accountName)
                    End If
                End If
            Next
            ' A reply with no recognised member yields an empty string.
            Return ""
        Catch ex As Exception
            clsLogError.LogError(ex, "Response=" & xmlResponse & vbCrLf & "Request=" & xmlRequest)
            Throw
        End Try
    End Function

    ''' <summary>Dekódování stringu specifickým způsobem modulu google reporting</summary>
    ''' <param name="s">kódovaný string</param>
    ''' <returns>dekódovaný string</returns>
    Private Function validStringDecode(ByVal s As String) As String
        Try
            ' Each character c of the resource string undoes one escape: "%" followed by the hex
            ' of Asc(c) is replaced by c. For example, a character with code 64 turns "%40" back
            ' into itself. Asc uses the current ANSI code page for non-ASCII characters.
            Dim p1 As String = Roos.GRS(1875)
            Dim s1 As String = String.Copy(s)
            For i As Integer = 0 To p1.Length - 1
                s1 = Replace(s1, "%" & Hex(Asc(p1.Substring(i, 1))).ToUpper, p1.Substring(i, 1))
            Next
            ' In the parameters is the UTF-8 and + replace by " " but it is not a fulltext search character, so that we cannot search for numbers, dates, ...
            validStringDecode = s1.Replace("+", " ")
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

#End Region

    ''' <summary>Splní požadavky na dodání tel. čisla ji do formátu povoleného bránou</summary>
    ''' <param name="phoneNumber">Vstupní string s tel. číslem</param>
    ''' <returns>Plně platné tel. čislo menední čárkami</returns>
    Friend Shared Function validPhoneNumber(ByVal phoneNumber As String) As String
        Try
            ' Spaces and slashes go first, so grouped input such as "0 123 456 789" becomes
            ' "0123456789".
            Dim pN As String = String.Copy(phoneNumber).Replace(" ", "").Replace("/", "")
            Dim countJ As Integer = 0
            Dim diaPrefix As String = clsParametr.Jadro.SMSPrefix.Hodnota
            Dim pfx() As String = clsParametr.Jadro.SMSPovolenePrefixy.Hodnota.ToString.Replace(" ", "").Split(",")
            ' Digits and commas are kept, the list separators | and ; become commas, a capital O
            ' becomes zero, and anything else, including +, is removed. After a removal the index
            ' stays put, because the next character has moved into its place. Replace changes
            ' every occurrence of the character, not only the one at countJ.
            While countJ < pN.Length
                With pN.Chars(countJ)
                    Select Case .ToString
                        Case "0" To "9"
                            countJ += 1
                        Case ","
                            countJ += 1
                        Case "|", ";" ' oddělovače seznamu adresátů
                            pN = pN.Replace(pN.Chars(countJ).ToString, ",")
                            countJ += 1
                        Case "O"
                            pN = pN.Replace(pN.Chars(countJ).ToString, "0")
                            countJ += 1
                        Case Else
                            pN = pN.Remove(countJ, 1)
                    End Select
                End With
            End While
            Dim pns() As String = pN.Split(",")
            For i As Integer = 0 To pns.Length - 1
                ' Leading zeros are stripped, so both the national form and the 00 international
                ' form reduce to bare digits: "0123456789" becomes the nine digits "123456789".
                While pns(i).Length > 0 AndAlso pns(i)(0) = "0"
                    pns(i) = pns(i).Remove(0, 1)
                End While
                ' Nine digits get the configured dialling prefix and twelve digits get their "+"
                ' back. Any other length is skipped, so a too short or too long entry does not
                ' stop a later entry from being tried.
                Select Case pns(i).Length
                    Case 9
                        pns(i) = diaPrefix & pns(i)
                    Case 12
                        pns(i) = "+" & pns(i)
                    Case Else
                        Continue For
                End Select
                ' An allowed prefix of * in first place accepts any normalised number; otherwise
                ' the number must start with one of the listed prefixes. Only the first accepted
                ' number is returned. An empty result means none passed, and SendSMS turns that
                ' into an error.
                If pfx(0) = "*" Then Return pns(i)
                For Each pp In pfx
                    If pns(i).StartsWith(pp) Then Return pns(i)
                Next
            Next
            Return ""
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Private Function Auth(ByVal NameMethod As String, ByVal Message As String) As String
        Try
            ' Signature for each XML-RPC call: the MD5 of the lowercased password, the login, the
            ' method name and at most the first 31 characters of the message, as lowercase hex.
            ' Callers must pass the message exactly as it is sent, which is why xmlApiSend
            ' converts it with Diakritika before signing.
            Return MD5Hash(mSMSPassword.ToLower & mSMSLogin & NameMethod & Left(Message, 31)).ToLower
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ' Get MD5
    Private Function MD5Hash(ByVal Value As String) As String
        Try
            ' Encoding.ASCII turns every non-ASCII character into ?, so the hash covers that
            ' substitute rather than the original character.
            Dim bytes As Byte() = New System.Security.Cryptography.MD5CryptoServiceProvider().ComputeHash(Encoding.ASCII.GetBytes(Value))

            MD5Hash = ""
            For i As Integer = 0 To bytes.Length - 1
                ' Right with a leading 0 pads each byte to two hex digits. For example, byte 10
                ' gives "A", then "0A", lowercased to "0a" at the end, for 32 characters in all.
                MD5Hash = MD5Hash & Right("0" & Hex(bytes(i)), 2)
            Next i

            Return MD5Hash.ToLower
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    'menení znaky s diakritikou, tímto parametrem je vhodné zadat jakýkoli SMS text, který chceme
    'aby se odeslal v XML
    Private Function Diakritika(ByVal sText As String) As String
        Try
            Dim p1 As String = Roos.GRS(1875)
            Dim p2 As String = Roos.GRS(1876)
            ' Replaces each character of the first resource string with the character at the same
            ' index in the second. The second string must be at least as long as the first, or
            ' Substring throws.
            For i As Integer = 0 To p1.Length - 1
                sText = Replace(sText, p1.Substring(i, 1), p2.Substring(i, 1))
            Next
            Return sText
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try

    End Function
    '
    ' Insert value to xml parameter
    '
    Private Sub xmlAddValue(ByVal Params As XmlNode, ByVal Value As String)
        Try
            Dim doc As XmlDocument = Params.OwnerDocument

            ' Appends one XML-RPC parameter as param/value/string holding the text; the order of
            ' the calls decides each parameter's position in the request.
            Params.AppendChild(doc.CreateElement("param")).AppendChild(doc.CreateElement("value")).AppendChild(doc.CreateElement("string")).AppendChild(doc.CreateTextNode(Value))
        Catch ex As Exception
            clsLogError.LogError(ex)
            ' musi pokracovat jinak nefunguje
        End Try
    End Sub
    '
    ' Get xml send sms
    '
    Private Function xmlApiSend(ByVal Message As String, ByVal PhoneNumber As String, ByVal RecAck As String, ByVal RecAckAddr As String, ByVal Delay As String, ByVal WaitForDelivery As String, ByVal NoSave As String, ByVal Split As String) As String
        Try
            Dim timeNow As Date = Now
            ' Credentials are reread when more than five minutes have passed since the last read;
            ' for example, a send six minutes after the instance was created reloads them first.
            Dim difM As TimeSpan = timeNow.Subtract(timeOut)
            If difM.TotalMinutes > 5 Then GetDBUserInfo()
            Dim xmlDocument As XmlDocument = New XmlDocument
            xmlDocument.LoadXml("<?xml version=""1.0""?><methodCall />")
            xmlDocument.DocumentElement.AppendChild(xmlDocument.CreateElement("methodName")).AppendChild(xmlDocument.CreateTextNode("cz.mobilem.api.send"))
            ' Converted before Auth is computed, so the signature matches the text actually placed
            ' in the request.
            Message = Diakritika(Message)
            Dim paramsNode As XmlNode = xmlDocument.DocumentElement.AppendChild(xmlDocument.CreateElement("params"))
            xmlAddValue(paramsNode, mSMSLogin)
            xmlAddValue(paramsNode, Auth("send", Message))
            xmlAddValue(paramsNode, Message)
            xmlAddValue(paramsNode, PhoneNumber)
            ' When delivery reports are enabled by parameter, the flag is forced to 1 and an empty
            ' address falls back to the configured one. Otherwise the caller's values pass through
            ' unchanged; SendSMS sets them to "0" and empty.
            If clsParametr.Jadro.SMSDorucenkyPovoleni.Hodnota Then
                xmlAddValue(paramsNode, "1")
                xmlAddValue(paramsNode, If(RecAckAddr = "", clsParametr.Jadro.SMSDorucenkyAdresa.Hodnota, RecAckAddr))
            Else
                xmlAddValue(paramsNode, RecAck) 'nechci potvrzeni o dorucení
                xmlAddValue(paramsNode, RecAckAddr)
            End If
            xmlAddValue(paramsNode, Delay)
            xmlAddValue(paramsNode, WaitForDelivery) 'total delay for all SMS(max 30 secs servlet) 
            xmlAddValue(paramsNode, NoSave)
            xmlAddValue(paramsNode, Split)
            Return xmlDocument.OuterXml
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

#Region "Informace o stavu sms konta"

    ''' <summary>
    ''' Builds the account info request, signed over a fixed test text that is also sent as the
    ''' third parameter. Unlike xmlApiSend, it does not reread expired credentials.
    ''' </summary>
    Private Function xmlApiInfo() As String
        Try
            Dim xmlDocument As XmlDocument = New XmlDocument
            xmlDocument.LoadXml("<?xml version=""1.0""?><methodCall />")
            xmlDocument.DocumentElement.AppendChild(xmlDocument.CreateElement("methodName")).AppendChild(xmlDocument.CreateTextNode("cz.mobilem.api.info"))
            Dim paramsNode As XmlNode = xmlDocument.DocumentElement.AppendChild(xmlDocument.CreateElement("params"))
            xmlAddValue(paramsNode, mSMSLogin)
            xmlAddValue(paramsNode, Auth("info", "testovaci zprava"))
            xmlAddValue(paramsNode, "testovaci zprava")
            Return xmlDocument.OuterXml
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

#End Region

#Region "Send SMS"

    Public Sub SendSMS(ByVal Message As String, ByVal PhoneNumber As String)
        Try
            ' Passing Nothing gives IDDopisy the value 0 and leaves both nullable ids without a
            ' value.
            SendSMS(Message, PhoneNumber, Nothing, Nothing, Nothing)
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    Public Sub SendSMS(ByVal Message As String, ByVal PhoneNumber As String, ByVal IDDopisy As Integer, ByVal IDKlienti As System.Nullable(Of Integer), ByVal IDObjednavky As System.Nullable(Of Integer))
        Dim validPhone As String
        Try
            validPhone = validPhoneNumber(PhoneNumber)

            ' Sending happens only when there is both a message and a normalised number. If either
            ' is missing, this block is skipped and the checks below throw, so the outer handler
            ' stores a failed SMS.
            If Not Message = "" And Not validPhone = "" Then
                Dim branaErr As String = clsParametr.Jadro.SMSBrana.Hodnota
                Dim xmlResponse As String = Nothing
                ' A missing or unrecognised gateway setting falls back to the XML-RPC gateway.
                ' Only SMSBranaSK uses the HTTP GET path, which leaves xmlResponse Nothing.
                ' Exceptions from either gateway skip the inner block below and reach the outer
                ' handler.
                If branaErr Is Nothing Then
                    xmlResponse = RequestSend(xmlApiSend(Message, validPhone, "0", "", "0", "0", "0", ""))
                Else
                    Select Case branaErr
                        Case SMSBranaEnum.MobilemCZ.ToString
                            xmlResponse = RequestSend(xmlApiSend(Message, validPhone, "0", "", "0", "0", "0", ""))
                        Case SMSBranaEnum.SMSBranaSK.ToString
                            SMSBranaSK(Message, validPhone)
                        Case Else
                            xmlResponse = RequestSend(xmlApiSend(Message, validPhone, "0", "", "0", "0", "0", ""))
                    End Select
                End If

                'priprava zadani pohledavky v pripade odeslani dopisu s pohledavkou a zaroven doslo SMS v poradku
                Try
                    ' Looks up the letter by IDDopisy and takes the manual claim of its template.
                    ' A claim is billed only when an XML-RPC reply was received, so a send through
                    ' SMSBranaSK never bills. The claim uses the template amount, is due now and
                    ' is unpaid.
                    Dim mfr As clsRucniPohledavka = TableBasedCollection(Of clsDopis, Integer).GetItem(IDDopisy).DopisSablonaPouzita.DopisSablona.RucniPohledavka
                    If Not xmlResponse Is Nothing AndAlso Not mfr Is Nothing Then
                        Dim pv As New clsRucniPohledavka.ParametryVyuctovani
                        pv.IDKlienti = CInt(IDKlienti)
                        pv.Castka = mfr.Castka
                        pv.Splatnost = CDate(Now)
                        pv.Uhrazena = False
                        mfr.VyuctujMe(pv)
                    End If
                    ' zaloguju SMS
                    SystemDB.UlozSMS(validPhone, IDDopisy, IDKlienti, IDObjednavky, xmlResponse)
                Catch ex As Exception
                    ' Billing and logging failures are only logged here, so a message that was
                    ' sent is not reported as failed just because its record or claim could not be
                    ' saved.
                    clsLogError.LogError(ex)
                End Try

            End If

            ' Checked after the send block so that these exceptions reach the handler below and
            ' are stored as a failed SMS, with the resource text as the reason.
            If validPhone = "" Then
                Throw New Exception(Roos.GRS(5215))
            End If

            If Message = "" Then
                Throw New Exception(Roos.GRS(5216))
            End If

        Catch ex As Exception
            clsLogError.LogError(ex)
            If Not ex.Message Is Nothing Then
                ' The failure record keeps the number as the caller passed it, not the normalised
                ' one, together with the exception text or a fallback resource text.
                SystemDB.UlozSMS(PhoneNumber, IDDopisy, IDKlienti, IDObjednavky, Nothing, True, ex.Message)
            Else
                SystemDB.UlozSMS(PhoneNumber, IDDopisy, IDKlienti, IDObjednavky, Nothing, True, Roos.GRS(5245))
            End If
            Throw
        End Try
    End Sub

#End Region

    Public Function GetInfo() As String
        Try
            ' Only the XML-RPC gateway can report account state. Unlike SendSMS, a missing or
            ' unknown setting is answered with a fixed text instead of falling back.
            Dim branaErr As String = clsParametr.Jadro.SMSBrana.Hodnota
            If Not branaErr Is Nothing Then
                Select Case branaErr
                    Case SMSBranaEnum.MobilemCZ.ToString
                        Return RequestSend(xmlApiInfo())
                    Case SMSBranaEnum.SMSBranaSK.ToString
                        Return "Funkčnost nelze otestovat."
                    Case Else
                        Return "Neznám SMS bránu."
                End Select
            Else
                Return "SMS brána není zadána."
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The member names are what the SMSBrana parameter stores and what SendSMS and GetInfo compare
    ''' against through ToString; BranySeznam lists them.
    ''' </summary>
    Private Enum SMSBranaEnum
        MobilemCZ
        SMSBranaSK
    End Enum

    Private Sub SMSBranaSK(ByVal Message As String, ByVal PhoneNumber As String)
        Try
            Dim client As New Net.WebClient
            ' Every value is escaped with Uri.EscapeDataString before it goes into the query
            ' string.
            Dim parameters As String = "https://api.sms-brana.org/https/send_sms.php" & _
                                       "?login=" & Uri.EscapeDataString(mSMSLogin) & _
                                       "&password=" & Uri.EscapeDataString(mSMSPassword) & _
                                       "&to=" & Uri.EscapeDataString(PhoneNumber) & _
                                       "&sms_text=" & Uri.EscapeDataString(Message)
            ' The callback is set on the process-wide ServicePointManager, so it applies to every
            ' later HTTPS request in the process, not only this one.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf MyCertHandler

            Dim returned As String = client.DownloadString(parameters)

            ' A reply that does not start with OK is written to the system log with the number but
            ' does not throw, so SendSMS treats the message as sent.
            If Not returned.StartsWith("OK") Then
                SystemDB.AddToSystemLog("SMSERROR", returned & " (" & PhoneNumber & ")")
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Accepts the server certificate only when validation reported no SslPolicyErrors at all.
    ''' </summary>
    Public Shared Function MyCertHandler(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal [error] As System.Net.Security.SslPolicyErrors) As Boolean
        ' first parameter sender is used to definitely specify a session or context for the SSL negotiation and an object trusting a certificate can 
        ' refuse to accept a certificate for a particular usage when it is presented in a different session or context.
        ' parameter certificate is X509Certificate interface used to generate the public and private key pairs and can be used to decrypt/crypt 
        ' data by the public/private key.
        ' parameter chain is X509Chain class contains been used to build an X509 certificate chains and verify the certificate details.
        ' error is returned from the X.509 class, when no error has occurred the value is set to None.

        Return [error] = System.Net.Security.SslPolicyErrors.None
    End Function

End Class
