' Loads and stores currency exchange rates. The shared lookups filter rows by currency, by
' PlatnostOd on or before a date, and by a null Zruseno. NahrajKurzy downloads a rate list from
' the source chosen by its argument and parses it into clsKurzMeny items keyed by currency name.
' It applies the configured buy and sell margins, then passes the whole dictionary to
' SystemDB.AktualizujKLDleObjektu. AktualizujKurzyUloha starts NahrajKurzy for the source stored
' in clsParametr.Jadro.VychoziZdrojSynchronizaceKL. Instances signal through clsSystemSignaler
' whenever an item changes or is added.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsLogError

''' <summary>
''' Collection of clsKurzMeny keyed by an Integer ID, built on TableBasedCollection, so loading,
''' item lookup and change events come from the base class.
''' </summary>
Public Class colKurzyMen
    Inherits TableBasedCollection(Of clsKurzMeny, Integer)
    ''' <summary>
    ''' Filtered constructor used by NactiKurzy; Where is an SQL condition string passed to the base
    ''' collection unchanged.
    ''' </summary>
    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    ''' <summary>
    ''' Builds a collection holding the rates for Mena that are not cancelled and whose PlatnostOd
    ''' is on or before Datum, so several historic rates per currency can be returned.
    ''' </summary>
    Public Shared Function NactiKurzy(ByVal Mena As clsMena, ByVal Datum As Date) As colKurzyMen
        Return New colKurzyMen("IDMeny=" & clsSQLDatabase.NotNullFiltr(Mena.ID) & " AND PlatnostOd<=" + clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL")
    End Function

    ''' <summary>
    ''' Returns the rate in force at Datum, meaning the newest PlatnostOd not after Datum, or
    ''' Nothing when the currency has no such rate. Example: rates valid from the 1st and the 10th
    ''' with Datum on the 5th give the one from the 1st.
    ''' </summary>
    Public Shared Function DejKurzMeny(ByVal Mena As clsMena, ByVal Datum As Date) As clsKurzMeny
        ' Uses the same filter as the select below, so both work on the same set of rows (matching
        ' currency, valid by Datum, Zruseno null).
        NactiKurzy(Mena, Datum)
        ' Sorting by PlatnostOd DESC puts the most recent valid rate first, so the first row is
        ' the answer.
        Dim aRows() As DataRow = SharedDataTable.Select("IDMeny=" & clsSQLDatabase.NotNullFiltr(Mena.ID) & " AND PlatnostOd<=" + clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "PlatnostOd DESC")
        If aRows.Length = 0 Then
            Return Nothing
        Else
            ' The row's ID column is converted to Integer and used as the collection key to return
            ' the full item rather than the raw DataRow.
            Return GetItem(CType(aRows(0).Item("ID"), Integer))
        End If



    End Function

    ''' <summary>
    ''' Forwards the string unchanged to SystemDB.HromadneUlozeniZmenKurzuMen; nothing is parsed or
    ''' checked here.
    ''' </summary>
    Public Shared Sub HromadneUlozeni(ByVal NaplneniTabulkyZmeny As String)
        'Uložení Nových kurzů
        SystemDB.HromadneUlozeniZmenKurzuMen(NaplneniTabulkyZmeny)
    End Sub
    ''' <summary>
    ''' Task entry point: a stored source value of 0 means no automatic download, and any other
    ''' value is handed to NahrajKurzy as a ZdrojeKurzu.
    ''' </summary>
    Public Shared Sub AktualizujKurzyUloha(ByVal Log As clsUlohaProvedena)
        Try
            If clsParametr.Jadro.VychoziZdrojSynchronizaceKL.Hodnota <> 0 Then
                ' The source parameter is read again inside the lambda, so the value used is the
                ' one current when the lambda runs.
                RunAsLoggedBackgroundThread(Sub() NahrajKurzy(clsParametr.Jadro.VychoziZdrojSynchronizaceKL.Hodnota))
            End If
        Catch ex As Exception
            ' Status is raised by one for each failure, followed by a fixed message and the stack
            ' trace of the inner exception when there is one, otherwise of the exception itself.
            Log.Status += 1
            Log.VlozZaznam("Nastala výjimka v úloze: " & vbNewLine)
            Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Downloads and stores one rate list. Each Case uses its own format but follows the same
    ''' steps: build a temporary path, delete any old file, download, parse into Kurzy, save, and
    ''' delete the file in Finally. Values other than the five handled cases do nothing.
    ''' </summary>
    Public Shared Sub NahrajKurzy(ByVal Zdroj As clsKurzMeny.ZdrojeKurzu)

        ' Each branch appends a relative path such as Data\kurzy.xml to this folder by plain
        ' concatenation, so AplikacniSlozka must end with a path separator.
        Dim ApSlozka As String = clsJadroISKAM.GetJadro.AplikacniSlozka
        Dim KurzyPath As String = ApSlozka
        If System.IO.File.Exists(KurzyPath) Then
            System.IO.File.Delete(KurzyPath)
        End If

        ' Keyed by the currency name from the feed. In the first and third branches the purchase
        ' and sale entries for one name are merged into a single item. In the other branches a
        ' repeated name makes Add throw, which aborts that branch before anything is saved.
        Dim Kurzy As New Dictionary(Of String, clsKurzMeny)

        Select Case Zdroj
            Case clsKurzMeny.ZdrojeKurzu.Raiffeisenbank
                Try
                    ' The temporary file is deleted before the download, so a leftover file from
                    ' an earlier failed run is never parsed.
                    KurzyPath = KurzyPath & "Data\kurzy.xml"
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                    Dim ws As New System.Net.WebClient
                    ws.DownloadFile("https://www.rb.cz/views/components/rates/ratesXML.jsp", KurzyPath)
                    Dim doc As New System.Xml.XmlDocument
                    ' Clearing the resolver stops XmlDocument.Load from fetching external DTDs or
                    ' entities named in the downloaded file.
                    doc.XmlResolver = Nothing
                    doc.Load(KurzyPath)

                    ' Top-level nodes include the XML declaration, so only an element named
                    ' exchange_rates that carries attributes is processed.
                    For Each mainNode As System.Xml.XmlNode In doc.ChildNodes
                        If mainNode.Name = "exchange_rates" And Not mainNode.Attributes Is Nothing Then
                            Dim BaseValuta As Boolean = False
                            Dim CeskaSpor As Boolean = False
                            ' Both attributes must match (base_currency CZK and the expected bank
                            ' value); otherwise the element is skipped silently and nothing is
                            ' saved.
                            For Each tmpnode As System.Xml.XmlNode In mainNode.Attributes
                                If tmpnode.Name = "base_currency" And tmpnode.Value = "CZK" Then
                                    BaseValuta = True
                                End If
                                If tmpnode.Name = "bank" And tmpnode.Value = "EBNK" Then
                                    CeskaSpor = True
                                End If
                            Next
                            If CeskaSpor And BaseValuta Then
                                ' Each child holds one rate type in its type attribute. The
                                ' purchase and sale blocks below are identical except for which
                                ' rate field they fill and the sign of the margin.
                                For Each valuta As System.Xml.XmlNode In mainNode.ChildNodes
                                    If valuta.Attributes IsNot Nothing Then
                                        For Each tmpnode As System.Xml.XmlNode In valuta.Attributes
                                            If tmpnode.Name = "type" And tmpnode.Value = "XML_RATE_TYPE_EBNK_PURCHASE_VALUTA" Then
                                                For Each DataKurz As System.Xml.XmlNode In valuta.ChildNodes
                                                    If DataKurz.Attributes IsNot Nothing Then
                                                        ' Each rate element gets a fresh item. If the name
                                                        ' already exists in Kurzy, only the rate value is
                                                        ' copied over and this item is dropped.
                                                        Dim jedValuta As clsKurzMeny = TableBasedCollection(Of clsKurzMeny, Integer).GetNewItem
                                                        Dim Nazev As String = ""
                                                        For Each atribut As Xml.XmlNode In DataKurz.Attributes
                                                            If atribut.Name = "name" Then
                                                                Nazev = atribut.Value
                                                            ElseIf atribut.Name = "quota" Then
                                                                ' A quota that is not a whole number in Short range
                                                                ' makes CType throw. The outer Catch then logs it
                                                                ' and the whole branch stores nothing.
                                                                jedValuta.Jednotka = CType(atribut.Value, Short)
                                                            ElseIf atribut.Name = "rate" Then
                                                                ' A decimal comma becomes a point so the invariant
                                                                ' culture can parse it, for example "25,40" becomes
                                                                ' 25.40. If parsing fails, TryParse leaves
                                                                ' NakupValuty at 0, and 0 stays 0 after the margin.
                                                                Decimal.TryParse(atribut.Value.Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.NakupValuty)
                                                                ' Purchase rate is lowered by SmenarnaMarzeNakup
                                                                ' percent. Example: 25.40 with margin 2 gives 25.40
                                                                ' - 0.508 = 24.892.
                                                                jedValuta.NakupValuty -= (jedValuta.NakupValuty / 100) * clsParametr.Jadro.SmenarnaMarzeNakup.Hodnota
                                                            End If
                                                        Next
                                                        ' Elements without a name attribute are dropped.
                                                        ' This branch keeps zero rates, unlike the branches
                                                        ' that check for values above zero.
                                                        If Not String.IsNullOrEmpty(Nazev) Then
                                                            ' Merge step: when the sale element for this name
                                                            ' came first, the existing item keeps its quota and
                                                            ' only gets NakupValuty.
                                                            If Kurzy.ContainsKey(Nazev) Then
                                                                Kurzy(Nazev).NakupValuty = jedValuta.NakupValuty
                                                            Else
                                                                Kurzy.Add(Nazev, jedValuta)
                                                            End If

                                                        End If
                                                    End If
                                                Next
                                            End If
                                            ' Sale counterpart of the block above; it fills
                                            ' ProdejValuty and merges into an existing entry the
                                            ' same way.
                                            If tmpnode.Name = "type" And tmpnode.Value = "XML_RATE_TYPE_EBNK_SALE_VALUTA" Then
                                                For Each DataKurz As System.Xml.XmlNode In valuta.ChildNodes
                                                    If DataKurz.Attributes IsNot Nothing Then
                                                        Dim jedValuta As clsKurzMeny = TableBasedCollection(Of clsKurzMeny, Integer).GetNewItem
                                                        Dim Nazev As String = ""
                                                        For Each atribut As Xml.XmlNode In DataKurz.Attributes
                                                            If atribut.Name = "name" Then
                                                                Nazev = atribut.Value
                                                            ElseIf atribut.Name = "quota" Then
                                                                jedValuta.Jednotka = CType(atribut.Value, Short)
                                                            ElseIf atribut.Name = "rate" Then
                                                                Decimal.TryParse(atribut.Value.Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.ProdejValuty)
                                                                ' Sale rate is raised by SmenarnaMarzeProdej
                                                                ' percent. Example: 26.00 with margin 2 gives 26.00
                                                                ' + 0.52 = 26.52.
                                                                jedValuta.ProdejValuty += (jedValuta.ProdejValuty / 100) * clsParametr.Jadro.SmenarnaMarzeProdej.Hodnota
                                                            End If
                                                        Next
                                                        If Not String.IsNullOrEmpty(Nazev) Then
                                                            If Kurzy.ContainsKey(Nazev) Then
                                                                Kurzy(Nazev).ProdejValuty = jedValuta.ProdejValuty
                                                            Else
                                                                Kurzy.Add(Nazev, jedValuta)
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next

                                    End If
                                Next
                                ' Saving happens once per accepted exchange_rates element, after
                                ' all of its rate types are merged, so an item holds both rates
                                ' when the feed lists both.
                                SystemDB.AktualizujKLDleObjektu(Kurzy)
                            End If
                        End If

                    Next

                Catch ex As Exception
                    ' Any failure in download, parsing or saving is logged here and the method
                    ' returns normally. Rates already saved by an earlier step of this branch stay
                    ' saved.
                    LogError(ex)
                Finally
                    ' Runs on success and on failure, so the downloaded file never outlives the
                    ' call.
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                End Try

            ' Here rates come from child elements of each currency element, read through InnerText
            ' rather than attributes, and the root element also carries a date node.
            Case clsKurzMeny.ZdrojeKurzu.KB
                Try
                    KurzyPath = KurzyPath & "Data\kurzy.xml"
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                    Dim ws As New System.Net.WebClient
                    ws.DownloadFile("https://www.kb.cz/kurzovni-listek/cs/rl/index.x?format=xml", KurzyPath)
                    Dim doc As New System.Xml.XmlDocument
                    doc.XmlResolver = Nothing
                    doc.Load(KurzyPath)
                    ' The root element of the document is taken as the element holding the currency
                    ' and date nodes.
                    Dim Rodic As System.Xml.XmlNode = doc.DocumentElement
                    Dim Nazev As String = New String("")

                    ' Only currency and date children are used; other child elements are ignored.
                    For Each DataKurz As System.Xml.XmlNode In Rodic.ChildNodes
                        If DataKurz.Name = "currency" Then
                            If DataKurz.HasChildNodes Then
                                Dim jedValuta As clsKurzMeny = TableBasedCollection(Of clsKurzMeny, Integer).GetNewItem
                                Nazev = ""
                                ' One currency element supplies the name, unit, buy and sell rate
                                ' together, so no merging across elements is needed.
                                For Each atribut As Xml.XmlNode In DataKurz.ChildNodes
                                    If atribut.Name = "name" Then
                                        Nazev = atribut.InnerText
                                    ElseIf atribut.Name = "unit" Then
                                        ' A non-numeric unit throws here and aborts the whole
                                        ' branch through the outer Catch.
                                        jedValuta.Jednotka = CType(atribut.InnerText, Short)
                                    ElseIf atribut.Name = "valBuyRate" Then
                                        Decimal.TryParse(atribut.InnerText.Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.NakupValuty)
                                        jedValuta.NakupValuty -= (jedValuta.NakupValuty / 100) * clsParametr.Jadro.SmenarnaMarzeNakup.Hodnota
                                    ElseIf atribut.Name = "valBSaleRate" Then
                                        Decimal.TryParse(atribut.InnerText.Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.ProdejValuty)
                                        jedValuta.ProdejValuty += (jedValuta.ProdejValuty / 100) * clsParametr.Jadro.SmenarnaMarzeProdej.Hodnota
                                    End If
                                Next
                                ' An entry is stored only with a name and a unit, buy rate and
                                ' sell rate all above zero. A rate that failed to parse stays 0
                                ' and so excludes the currency.
                                If Not String.IsNullOrEmpty(Nazev) And jedValuta.Jednotka > 0 And jedValuta.NakupValuty > 0 And jedValuta.ProdejValuty > 0 Then
                                    ' A second currency element with the same name makes Add
                                    ' throw, which ends the branch before SystemDB is called.
                                    Kurzy.Add(Nazev, jedValuta)
                                End If


                            End If

                        ElseIf DataKurz.Name = "date" Then
                            ' A bad date is logged by this inner Try and the loop continues, so
                            ' rate parsing does not depend on the date being valid.
                            Try
                                Dim datumTxt As String = DataKurz.InnerText

                                ' Expects day.month.year, a comma and a space, then 24-hour
                                ' hours:minutes. With a Nothing provider, ParseExact uses the
                                ' current culture.
                                Dim datum As Date = DateTime.ParseExact(datumTxt, "dd.MM.yyyy, HH:mm", Nothing)

                                ' The parsed date is written to the KurzovniListekZ parameter and
                                ' saved at once, independent of the later rate save.
                                With clsParametr.Jadro.KurzovniListekZ
                                    .Hodnota = datum
                                    .Parametr.SaveMe()

                                End With

                            Catch ex As Exception
                                LogError(ex)
                            End Try
                        End If
                    Next


                    ' Called once with all accepted currencies after the loop, so nothing is saved
                    ' if an exception occurs earlier in the branch.
                    SystemDB.AktualizujKLDleObjektu(Kurzy)


                Catch ex As Exception
                    ' Logged and swallowed, as in the other branches. The Finally below still
                    ' removes the file.
                    LogError(ex)
                Finally
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                End Try

            ' Same structure as the first XML branch, but with a different download address, bank
            ' attribute value and rate type values.
            Case clsKurzMeny.ZdrojeKurzu.UniCredit
                Try
                    KurzyPath = KurzyPath & "Data\kurzy.xml"
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                    Dim ws As New System.Net.WebClient
                    ws.DownloadFile("https://www.unicreditbank.cz/web/exchange_rates_xml.php", KurzyPath)
                    Dim doc As New System.Xml.XmlDocument
                    doc.XmlResolver = Nothing
                    doc.Load(KurzyPath)

                    For Each mainNode As System.Xml.XmlNode In doc.ChildNodes
                        If mainNode.Name = "exchange_rates" And Not mainNode.Attributes Is Nothing Then
                            Dim BaseValuta As Boolean = False
                            Dim CeskaSpor As Boolean = False
                            For Each tmpnode As System.Xml.XmlNode In mainNode.Attributes
                                If tmpnode.Name = "base_currency" And tmpnode.Value = "CZK" Then
                                    BaseValuta = True
                                End If
                                ' The root element is accepted only when this bank value and
                                ' base_currency CZK are both present.
                                If tmpnode.Name = "bank" And tmpnode.Value = "UCB" Then
                                    CeskaSpor = True
                                End If
                            Next
                            If CeskaSpor And BaseValuta Then
                                For Each valuta As System.Xml.XmlNode In mainNode.ChildNodes
                                    If valuta.Attributes IsNot Nothing Then
                                        For Each tmpnode As System.Xml.XmlNode In valuta.Attributes
                                            ' The type value selects the purchase block; the sale
                                            ' block below uses the matching SALE value.
                                            If tmpnode.Name = "type" And tmpnode.Value = "XML_RATE_TYPE_UCB_PURCHASE_VALUTA" Then
                                                For Each DataKurz As System.Xml.XmlNode In valuta.ChildNodes
                                                    If DataKurz.Attributes IsNot Nothing Then
                                                        Dim jedValuta As clsKurzMeny = TableBasedCollection(Of clsKurzMeny, Integer).GetNewItem
                                                        Dim Nazev As String = ""
                                                        For Each atribut As Xml.XmlNode In DataKurz.Attributes
                                                            If atribut.Name = "name" Then
                                                                Nazev = atribut.Value
                                                            ElseIf atribut.Name = "quota" Then
                                                                jedValuta.Jednotka = CType(atribut.Value, Short)
                                                            ElseIf atribut.Name = "rate" Then
                                                                Decimal.TryParse(atribut.Value.Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.NakupValuty)
                                                                jedValuta.NakupValuty -= (jedValuta.NakupValuty / 100) * clsParametr.Jadro.SmenarnaMarzeNakup.Hodnota
                                                            End If
                                                        Next
                                                        If Not String.IsNullOrEmpty(Nazev) Then
                                                            If Kurzy.ContainsKey(Nazev) Then
                                                                Kurzy(Nazev).NakupValuty = jedValuta.NakupValuty
                                                            Else
                                                                Kurzy.Add(Nazev, jedValuta)
                                                            End If

                                                        End If
                                                    End If
                                                Next
                                            End If
                                            If tmpnode.Name = "type" And tmpnode.Value = "XML_RATE_TYPE_UCB_SALE_VALUTA" Then
                                                For Each DataKurz As System.Xml.XmlNode In valuta.ChildNodes
                                                    If DataKurz.Attributes IsNot Nothing Then
                                                        Dim jedValuta As clsKurzMeny = TableBasedCollection(Of clsKurzMeny, Integer).GetNewItem
                                                        Dim Nazev As String = ""
                                                        For Each atribut As Xml.XmlNode In DataKurz.Attributes
                                                            If atribut.Name = "name" Then
                                                                Nazev = atribut.Value
                                                            ElseIf atribut.Name = "quota" Then
                                                                jedValuta.Jednotka = CType(atribut.Value, Short)
                                                            ElseIf atribut.Name = "rate" Then
                                                                Decimal.TryParse(atribut.Value.Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.ProdejValuty)
                                                                jedValuta.ProdejValuty += (jedValuta.ProdejValuty / 100) * clsParametr.Jadro.SmenarnaMarzeProdej.Hodnota
                                                            End If
                                                        Next
                                                        If Not String.IsNullOrEmpty(Nazev) Then
                                                            If Kurzy.ContainsKey(Nazev) Then
                                                                Kurzy(Nazev).ProdejValuty = jedValuta.ProdejValuty
                                                            Else
                                                                Kurzy.Add(Nazev, jedValuta)
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next

                                    End If
                                Next
                                ' Saves the merged purchase and sale entries for this
                                ' exchange_rates element.
                                SystemDB.AktualizujKLDleObjektu(Kurzy)
                            End If
                        End If

                    Next

                Catch ex As Exception
                    LogError(ex)
                Finally
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                End Try

            ' Here the download is a semicolon-separated text file, read line by line instead of
            ' as XML.
            Case clsKurzMeny.ZdrojeKurzu.CSOB
                Try
                    ' The extension differs from the XML branches, but the file still sits in the
                    ' same Data folder and is removed in Finally.
                    KurzyPath = KurzyPath & "Data\kurzy.txt"
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                    Dim ws As New System.Net.WebClient
                    ws.DownloadFile("https://www.csob.cz/webcsob/kurzy/kurzynewcz.txt", KurzyPath)
                    Dim lst As New List(Of String)
                    Using sr As New System.IO.StreamReader(KurzyPath)
                        ' The first four lines are read and discarded. The fifth read returns the
                        ' first data line, which enters the loop.
                        Dim radek As String = sr.ReadLine
                        radek = sr.ReadLine
                        radek = sr.ReadLine
                        radek = sr.ReadLine
                        radek = sr.ReadLine
                        ' Reading stops at the first empty line or at end of file, where ReadLine
                        ' returns Nothing.
                        While Not String.IsNullOrEmpty(radek)
                            Dim jedValuta As clsKurzMeny = TableBasedCollection(Of clsKurzMeny, Integer).GetNewItem
                            Dim Nazev As String = ""
                            ' Columns used: index 1 is the unit, 2 the name, 7 the buy rate and 8
                            ' the sell rate. A line with fewer than nine fields throws and aborts
                            ' the branch.
                            lst = radek.Split(";").ToList
                            Nazev = lst(2)
                            ' The unit is converted without a range check, so a value of 0 is
                            ' accepted here; the filter below checks only name and rates.
                            jedValuta.Jednotka = CType(lst(1), Short)
                            ' Sell and buy are parsed with the same comma-to-point rule as the XML
                            ' branches, and the margins are applied the same way.
                            Decimal.TryParse(lst(8).Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.ProdejValuty)
                            jedValuta.ProdejValuty += (jedValuta.ProdejValuty / 100) * clsParametr.Jadro.SmenarnaMarzeProdej.Hodnota
                            Decimal.TryParse(lst(7).Replace(",", ".").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.NakupValuty)
                            jedValuta.NakupValuty -= (jedValuta.NakupValuty / 100) * clsParametr.Jadro.SmenarnaMarzeNakup.Hodnota
                            ' Lines with an empty name or a rate not above zero are skipped, while
                            ' reading continues with the next line.
                            If Not String.IsNullOrEmpty(Nazev) And jedValuta.NakupValuty > 0 And jedValuta.ProdejValuty > 0 Then
                                ' A repeated name throws here and ends the branch without saving.
                                Kurzy.Add(Nazev, jedValuta)

                            End If
                            radek = sr.ReadLine

                        End While

                    End Using

                    ' Runs only after the file has been read completely and the reader closed by
                    ' Using.
                    SystemDB.AktualizujKLDleObjektu(Kurzy)


                Catch ex As Exception
                    LogError(ex)
                Finally
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                End Try

            ' Here the download is a comma-separated file with quoted fields, requested for
            ' today's date.
            Case clsKurzMeny.ZdrojeKurzu.CeskaSporitelna
                Try
                    KurzyPath = KurzyPath & "Data\kurzy.csv"

                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                    Dim ws As New System.Net.WebClient
                    ' Day, month and year come from Date.Today and are inserted as plain numbers
                    ' without leading zeros.
                    ws.DownloadFile("https://www.csas.cz/banka/portlets/exchangerates/current.do?csv=1&times=&event=current&day=" & Date.Today.Day & "&month=" & Date.Today.Month & "&year=" & Date.Today.Year, KurzyPath)
                    Dim lst As New List(Of String)
                    Using sr As New System.IO.StreamReader(KurzyPath)
                        ' The first two lines are discarded and the third read is the first data
                        ' line.
                        Dim radek As String = sr.ReadLine
                        radek = sr.ReadLine
                        radek = sr.ReadLine
                        ' Stops at the first empty line or at end of file.
                        While Not String.IsNullOrEmpty(radek)
                            Dim jedValuta As clsKurzMeny = TableBasedCollection(Of clsKurzMeny, Integer).GetNewItem
                            Dim Nazev As String = ""
                            ' Fields are split on every comma and the double quotes are removed
                            ' from each value used. Columns used: index 1 is the unit, 2 the name,
                            ' 8 the buy rate and 9 the sell rate.
                            lst = radek.Split(",").ToList
                            Nazev = lst(2).Replace("""", "")
                            jedValuta.Jednotka = CType(lst(1).Replace("""", ""), Short)
                            ' Sell rate: quotes are stripped, a decimal comma becomes a point, and
                            ' the sale margin is added as a percentage.
                            Decimal.TryParse(lst(9).Replace(",", ".").Replace("""", "").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.ProdejValuty)
                            jedValuta.ProdejValuty += (jedValuta.ProdejValuty / 100) * clsParametr.Jadro.SmenarnaMarzeProdej.Hodnota
                            Decimal.TryParse(lst(8).Replace(",", ".").Replace("""", "").Trim(), System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, jedValuta.NakupValuty)
                            jedValuta.NakupValuty -= (jedValuta.NakupValuty / 100) * clsParametr.Jadro.SmenarnaMarzeNakup.Hodnota
                            ' Same acceptance rule as the text branch: a name plus buy and sell
                            ' rates above zero.
                            If Not String.IsNullOrEmpty(Nazev) And jedValuta.NakupValuty > 0 And jedValuta.ProdejValuty > 0 Then
                                Kurzy.Add(Nazev, jedValuta)
                            End If
                            radek = sr.ReadLine

                        End While

                    End Using

                    ' All accepted currencies are saved in one call after reading finishes.
                    SystemDB.AktualizujKLDleObjektu(Kurzy)


                Catch ex As Exception
                    LogError(ex)
                Finally
                    If System.IO.File.Exists(KurzyPath) Then
                        System.IO.File.Delete(KurzyPath)
                    End If
                End Try

        End Select


    End Sub

    ''' <summary>
    ''' Any change to an item of this collection triggers the shared rate-change signal.
    ''' </summary>
    Private Sub colKurzyMen_ItemChanged(sender As Object, e As TableBasedCollectionItemChangedEventArgs) Handles MyBase.ItemChanged
        NastalaZmenaKurzu()
    End Sub

    ''' <summary>
    ''' Adding an item triggers the same signal, so listeners react to new and edited rates alike.
    ''' </summary>
    Private Sub colKurzyMen_NewItem(sender As Object, e As TableBasedCollectionNewItemEventArgs) Handles MyBase.NewItem
        NastalaZmenaKurzu()
    End Sub

    ''' <summary>
    ''' Both handlers come here, passing this collection instance to
    ''' clsSystemSignaler.OnZmenaKurzuSmenarny.
    ''' </summary>
    Private Sub NastalaZmenaKurzu()
        clsSystemSignaler.GetSignaler.OnZmenaKurzuSmenarny(Me)
    End Sub

    ''' <summary>
    ''' The date comes entirely from SystemDB.PosledniZmenaKurzu; nothing is cached or computed in
    ''' this class.
    ''' </summary>
    Public Shared Function PosledniZmenaKurzu() As Date

        Return SystemDB.PosledniZmenaKurzu()

    End Function
    ''' <summary>
    ''' Wraps an already loaded DataTable, unlike the filtered constructor, which takes an SQL
    ''' condition.
    ''' </summary>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
