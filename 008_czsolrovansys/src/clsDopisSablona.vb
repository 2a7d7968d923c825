' Wraps one row of the DopisySablony table as an object. GetLoadParams describes the table, key,
' connection and shared collection, and UpravLoadParams then replaces the initial load query so
' that only rows with an empty Zruseno are loaded. Typed properties read and write columns through
' Item. They cut strings to the same lengths that MaximalniDelka publishes, and they store the
' enum-valued IDk columns as single characters. After a change, OnPropertyChanged keeps the
' template category in line with the template type, and TranslateColumnNameToProperty turns a
' column name into every property that depends on it. Shared functions return built-in
' FlowDocument XAML templates for several document kinds, and each returns a minimal placeholder
' template when its ZnakovaTiskarna argument is True.
Imports cz.solrovan.common
Imports System.Collections.ObjectModel
Imports System.Windows.Input

''' <summary>
''' Instances are meant to come from the colDopisySablony collection, as the obsolete parameterless
''' constructor says. Lookups such as DopisSablonaPredchudce go back through that same collection by
''' ID.
''' </summary>
Public Class clsDopisSablona
    Inherits DataRowBasedObject

#Region " Implementace clsDataRowBasedObject "

    ''' <summary>
    ''' Called as the last step of GetLoadParams, so whatever is set here overrides the defaults
    ''' assigned there.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)

        ' Sets the same load type that GetLoadParams already assigns, so the value stays the same
        ' even if the default there is edited.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' Replaces the default "SELECT TOP 0" initial load, which returns no rows, with a query
        ' for every row whose Zruseno is NULL. The first load therefore fills the collection with
        ' all templates that are not cancelled.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM DopisySablony WHERE Zruseno IS NULL"

    End Sub

#End Region

#Region " ZobrazSablonuDopisu "

    ''' <summary>
    ''' Otevírací command
    ''' </summary>
    Public ReadOnly Property ZobrazSablonuDopisuCommand As ICommand
        Get
            ' A new command is built on every read. It can run only while IsNew is False, because
            ' a template not yet saved has no ID to put in the URL. Me and "IsNew" are handed to
            ' the command along with the lambdas, which ties it to that property of this object.
            Return New clsGenericCommand(Function() Not IsNew, _
                                         Sub()
                                             ' Builds the same Hotel/SablonaDopisu URL with the ID
                                             ' value that UbytovaciURL returns, and opens a window
                                             ' for it through the ISKAM core object.
                                             clsJadroISKAM.GetJadro.ZobrazOkno( _
                                                  clsISKAMURL.AddURL("Hotel", "SablonaDopisu").AddValue("ID", CStr(ID)))
                                         End Sub, Me, "IsNew")
        End Get
    End Property
#End Region

#Region " Validace "

    ''' <summary>
    ''' Nazev is the only property listed as required. The type check is handled separately in
    ''' Validace, because IDkTypySablony is not a plain string.
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()

        Return New String() {"Nazev"}

    End Function

    ''' <summary>
    ''' Returns an empty string when PropertyName passes or has no rule. Otherwise it returns the
    ''' message from GRS for the rule that failed.
    ''' </summary>
    Protected Overrides Function Validace(PropertyName As String) As String

        ' Only Nazev and IDkTypySablony have rules here. Any other name falls through to the empty
        ' result at the end.
        Select Case PropertyName
            Case "Nazev"
                ' Nazev must be unique among templates that are not cancelled. The object itself
                ' is left out by reference, so re-validating an unchanged name does not clash with
                ' itself. A cancelled template with the same name is ignored, so its name can be
                ' reused.
                If colDopisySablony.DejVsechnySablony.Where( _
                            Function(x) Not x.Zruseno.HasValue AndAlso Not x Is Me AndAlso x.Nazev = Nazev).Count > 0 Then

                    ' Reached when at least one other active template already has exactly this
                    ' Nazev. The comparison uses the = operator on strings.
                    Return GRS(4110)

                End If
            ' The check reads the raw column through Item rather than the IDkTypySablony property,
            ' so an unset column is seen as Nothing before any Asc conversion happens.
            Case "IDkTypySablony"
                ' A template must have a type; no value in the column counts as none.
                If Me.Item("IDkTypySablony") Is Nothing Then

                    Return GRS(4113)

                End If
        End Select

        ' An empty string means valid under this method's contract.
        Return ""

    End Function

#End Region

    ''' <summary>
    ''' The base handler runs first, so the change that started this call is handled before the
    ''' category is adjusted below.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(PropertyName As String)

        MyBase.OnPropertyChanged(PropertyName)

        ' Only a change of template type has a side effect. All other properties go straight to
        ' the base behaviour.
        Select Case PropertyName
            Case "IDkTypySablony"
                ' For the KUbytovani type a category is needed. An unset category, which reads as
                ' 0, defaults to Ostatni, while a category already chosen is kept.
                If IDkTypySablony = TypySablony.KUbytovani Then
                    ' 0 is the value the else branch below writes for "no category", so a template
                    ' switched away from KUbytovani and back again gets Ostatni.
                    If IDkKategorieSablon = 0 Then
                        IDkKategorieSablon = KategorieSablon.Ostatni
                    End If
                Else
                    ' Any other type clears the category. Chr(0) is written to the column, and Asc
                    ' reads it back as 0, which is the value tested above.
                    IDkKategorieSablon = CType(0, KategorieSablon)
                End If
        End Select

    End Sub

#Region " UbytovaciURL "

    ''' <summary>
    ''' Gives the same URL that ZobrazSablonuDopisuCommand opens, for callers that need the address
    ''' instead of opening the window.
    ''' </summary>
    Public ReadOnly Property UbytovaciURL As clsISKAMURL
        Get
            Return clsISKAMURL.AddURL("Hotel", "SablonaDopisu").AddValue("ID", CStr(ID))
        End Get
    End Property

#End Region

#Region " JazykySablony "
    ''' <summary>
    ''' Filled on first access and then reused for the life of this instance. Each template object
    ''' builds its own list.
    ''' </summary>
    Private mJazykySablony As List(Of JazykSablon)

    ''' <summary>
    ''' A value pair for a language picker: Value is what gets stored in Jazyk, and DisplayValue is
    ''' what the user sees.
    ''' </summary>
    Structure JazykSablon
        Property Value As String
        Property DisplayValue As String

        Sub New(Value As String, DisplayValue As String)
            Me.Value = Value
            Me.DisplayValue = DisplayValue
        End Sub
    End Structure

    ''' <summary>
    ''' Values are culture codes of five characters, so each one fits the Left(value, 5) cut in the
    ''' Jazyk setter and the Jazyk length of 5 in DelkyRetezcu unchanged.
    ''' </summary>
    Public ReadOnly Property JazykySablony As List(Of JazykSablon)
        Get
            ' Checks for Nothing, so the list is built only once per instance. The same List
            ' object is returned every time after that, so any changes made by a caller stay in
            ' it.
            If mJazykySablony Is Nothing Then
                mJazykySablony = New List(Of JazykSablon)
                ' The first entry has a Nothing value and an empty label. Choosing it leaves Jazyk
                ' without a language.
                mJazykySablony.Add(New JazykSablon(Nothing, ""))
                mJazykySablony.Add(New JazykSablon("cs-CZ", "Čeština"))
                mJazykySablony.Add(New JazykSablon("sk-SK", "Slovenčina"))
                mJazykySablony.Add(New JazykSablon("en-US", "English"))
                mJazykySablony.Add(New JazykSablon("de-DE", "Deutsch"))
                mJazykySablony.Add(New JazykSablon("ru-RU", "Pусский"))
            End If
            ' Returns the cached list. The order set above is the order callers receive: the empty
            ' entry first, then the five cultures.
            Return mJazykySablony
        End Get
    End Property
#End Region

#Region " Defaultní šablony "

    ''' <summary>
    ''' výchozí šablona pro daňový doklad - nepropisuje se do frmSablonyDopisu.txtSablona, protože je v kodu,
    '''   a proto se neda editovat uzivatelem.
    ''' </summary>
    Friend Shared Function DefSablonaDanovyDokladVPredpisu(ZnakovaTiskarna As Boolean) As String

        ' Only the non-character-printer branch returns the full layout. The XAML is Run elements
        ' whose Text holds «clsDoklad/...» placeholder paths, and those paths stay in the returned
        ' string as written.
        If Not ZnakovaTiskarna Then
            Return "<FlowDocument PagePadding=""5,0,5,0"" xml:lang=""cs-cz"" AllowDrop=""True"" NumberSubstitution.CultureSource=""User"" xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" xmlns:assembly=""clr-namespace:cz.solrovan.common;assembly=CommonObjects"">" & _
"<Paragraph TextAlignment=""Center"">Daňový doklad číslo<Run FontWeight=""Bold"" xml:space=""preserve"">: </Run>" & _
"<Run FontWeight=""Bold"" FontSize=""14"" xml:space=""preserve""> </Run><Run FontWeight=""Bold"" xml:space=""preserve""> </Run><Run FontWeight=""Bold"" FontSize=""18"" " & _
       "Text=""«clsDoklad/CisloDokladu»"" /></Paragraph>" & _
"<Table><Table.Columns><TableColumn /><TableColumn /></Table.Columns><TableRowGroup><TableRow>" & _
"<TableCell><Paragraph><Run FontWeight=""Bold"" FontSize=""14"">Dodavatel:</Run></Paragraph><Paragraph /><Paragraph><Run Text=""«clsDoklad/InfoProvozovatele/NazevProvozovatele»"" /></Paragraph><Paragraph>" & _
       "<Run Text=""«clsDoklad/InfoProvozovatele/UliceProvozovatele»"" />" & _
       " , <Run Text=""«clsDoklad/InfoProvozovatele/PSCProvozovatele»"" /> <Run Text=""«clsDoklad/InfoProvozovatele/ObecProvozovatele»"" /></Paragraph><Paragraph>IČ: <Run Text=""«clsDoklad/InfoProvozovatele/ICProvozovatele»""" & _
       " /> DIČ: <Run Text=""«clsDoklad/InfoProvozovatele/DICProvozovatele»"" /></Paragraph><Paragraph>Tel: <Run Text=""«clsDoklad/InfoProvozovatele/TelProvozovatele»"" " & _
       "/></Paragraph><Paragraph>Banka: <Run Text=""«clsDoklad/InfoProvozovatele/BankaProvozovatele»"" /></Paragraph><Paragraph>Účet: <Run " & _
       "Text=""«clsDoklad/InfoProvozovatele/UcetProvozovatele»"" /></Paragraph><Paragraph /></TableCell><TableCell><Paragraph><Run FontWeight=""Bold"" FontSize=""14"">Odběratel:</Run></Paragraph><Paragraph" & _
       " /><Paragraph><Run Text=""«clsDoklad/Klient/CeleJmeno»"" /></Paragraph><Paragraph><Run Text=""«clsDoklad/Klient/Adresa/Ulice»"" " & _
       "/></Paragraph><Paragraph><Run Text=""«clsDoklad/Klient/Adresa/PSC/PSCSFormatem»"" /> <Run Text=""«clsDoklad/Klient/Adresa/Obec/Mesto»"" /></Paragraph><Paragraph>" & _
       "<Run Text=""«clsDoklad/Klient/Adresa/Obec/Stat/Nazev»"" /></Paragraph></TableCell></TableRow></TableRowGroup></Table><Paragraph>Datum vystavení dokladu: <Run " & _
       "Text=""«clsDoklad/DatumVystaveni»"" /> DUZP: <Run Text=""«clsDoklad/DUZP»"" /></Paragraph><Paragraph><Run Text=""«clsDoklad/Polozky»"" /></Paragraph>" & _
       "<Paragraph" & _
       " TextAlignment=""Right""><Run FontWeight=""Bold"" xml:space=""preserve"">Celkem: </Run><Run FontWeight=""Bold"" FontSize=""14"" Text=""«clsDoklad/CelkemSDPH»"" /></Paragraph>" & _
       "<Paragraph TextAlignment=""Right""><Run Text=""«clsDoklad/RekapDPH»"" /></Paragraph><Paragraph /><Paragraph>Vystavil(a): <Run Text=""«clsDoklad/UzivatelVystavil/CeleJmeno»"" " & _
       "/></Paragraph><Paragraph TextAlignment=""Center"" xml:space=""preserve"">Doklad pečlivě uschovejte  (i pro případnou reklamaci)!</Paragraph></FlowDocument>"
        Else
            ' A character printer gets the minimal placeholder template. The True passed here has
            ' no effect, because DefPrazdnaSablona ignores its argument.
            Return DefPrazdnaSablona(True)
        End If

    End Function

    ''' <summary>
    ''' výchozí šablona pro pokladní příjmový doklad - nepropisuje se do frmSablonyDopisu.txtSablona, protože je v kodu,
    '''   a proto se neda editovat uzivatelem.
    ''' </summary>
    Friend Shared Function DefSablonaPokladniPrijmovyDoklad(ZnakovaTiskarna As Boolean) As String

        ' Same split as the other defaults: a full layout when ZnakovaTiskarna is False, and the
        ' placeholder template otherwise.
        If Not ZnakovaTiskarna Then
            'hezka defaultni šablona
            Return "<FlowDocument PagePadding=""5,0,5,0"" xml:lang=""cs-cz"" AllowDrop=""True"" NumberSubstitution.CultureSource=""User"" xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" xmlns:assembly=""clr-namespace:cz.solrovan.common;assembly=CommonObjects"">" & _
"<Paragraph TextAlignment=""Center"">Příjmový pokladní doklad č<Run FontWeight=""Bold"" xml:space=""preserve"">. </Run>" & _
"<Run FontWeight=""Bold"" FontSize=""16"" Text=""«clsDoklad/CisloDokladu»"" /></Paragraph><Table>" & _
"<Table.Columns><TableColumn /><TableColumn /></Table.Columns><TableRowGroup><TableRow>" & _
"<TableCell><Paragraph><Run FontWeight=""Bold"" xml:space=""preserve"">Dodavatel: </Run><LineBreak /><LineBreak />" & _
"<Run Text=""«clsDoklad/InfoProvozovatele/NazevProvozovatele»"" /><LineBreak />" & _
"<Run Text=""«clsDoklad/InfoProvozovatele/UliceProvozovatele»"" /> , <Run Text=""«clsDoklad/InfoProvozovatele/PSCProvozovatele»"" /> " & _
"<Run Text=""«clsDoklad/InfoProvozovatele/ObecProvozovatele»"" />" & _
"<LineBreak />IČ: <Run Text=""«clsDoklad/InfoProvozovatele/ICProvozovatele»"" />" & _
" DIČ: <Run Text=""«clsDoklad/InfoProvozovatele/DICProvozovatele»"" /></Paragraph></TableCell><TableCell>" & _
"<Paragraph><Run FontWeight=""Bold"">Odběratel:</Run><LineBreak /><LineBreak /><Run Text=""«clsDoklad/Klient/CeleJmeno»"" />" & _
"<LineBreak /><Run Text=""«clsDoklad/Klient/Adresa/Ulice»"" />" & _
"<LineBreak /><Run Text=""«clsDoklad/Klient/Adresa/PSC/PSCSFormatem»"" /> <Run Text=""«clsDoklad/Klient/Adresa/Obec/Mesto»"" />" & _
"<LineBreak /><Run Text=""«clsDoklad/Klient/Adresa/Obec/Stat/Nazev»"" /></Paragraph></TableCell></TableRow></TableRowGroup></Table>" & _
"<Paragraph xml:space=""preserve"">Dne <Run Text=""«clsDoklad/DatumVystaveni»"" />   <Run FontWeight=""Bold"">Celkem přijato: </Run>" & _
"<Run FontWeight=""Bold"" FontSize=""14"" Text=""«clsDoklad/CelkemSDPH»"" /><Run FontWeight=""Bold"" FontSize=""14""> Kč</Run></Paragraph>" & _
"<Paragraph>Přijal(a): <Run Text=""«clsDoklad/UzivatelVystavil/CeleJmeno»"" /></Paragraph><Paragraph /><Paragraph TextAlignment=""Center"">razítko a podpis" & _
"<LineBreak />Doklad pečlivě uschovejte (i pro případnou reklamaci)!</Paragraph><Paragraph TextAlignment=""Center"" /><Paragraph TextAlignment=""Center"">----------------------------------------------------------------------------------------------------<LineBreak />" & _
"</Paragraph><Paragraph TextAlignment=""Center"">Příjmový pokladní doklad č<Run FontWeight=""Bold"" xml:space=""preserve"">. </Run><Run FontWeight=""Bold"" FontSize=""16"" " & _
       "Text=""«clsDoklad/CisloDokladu»"" /></Paragraph><Table><Table.Columns><TableColumn /><TableColumn /></Table.Columns>" & _
       "<TableRowGroup><TableRow><TableCell><Paragraph><Run FontWeight=""Bold"" xml:space=""preserve"">Dodavatel: </Run><LineBreak /><LineBreak /><Run Text=""«clsDoklad/InfoProvozovatele/NazevProvozovatele»"" /><LineBreak /><Run Text=""«clsDoklad/InfoProvozovatele/UliceProvozovatele»"" />" & _
       " , <Run Text=""«clsDoklad/InfoProvozovatele/PSCProvozovatele»"" /> <Run Text=""«clsDoklad/InfoProvozovatele/ObecProvozovatele»"" /><LineBreak />IČ: <Run Text=""«clsDoklad/InfoProvozovatele/ICProvozovatele»""" & _
       " /> DIČ: <Run Text=""«clsDoklad/InfoProvozovatele/DICProvozovatele»"" /></Paragraph></TableCell><TableCell><Paragraph><Run FontWeight=""Bold"">Odběratel:</Run><LineBreak /><LineBreak /><Run " & _
       "Text=""«clsDoklad/Klient/CeleJmeno»"" /><LineBreak /><Run Text=""«clsDoklad/Klient/Adresa/Ulice»"" /><LineBreak /><Run Text=""«clsDoklad/Klient/Adresa/PSC/PSCSFormatem»"" /> <Run " & _
       "Text=""«clsDoklad/Klient/Adresa/Obec/Mesto»"" /><LineBreak /><Run Text=""«clsDoklad/Klient/Adresa/Obec/Stat/Nazev»"" /></Paragraph></TableCell></TableRow></TableRowGroup></Table><Paragraph xml:space=""preserve"">Dne <Run Text=""«clsDoklad/DatumVystaveni»"" />   <Run FontWeight=""Bold"">Celkem přijato: </Run><Run FontWeight=""Bold"" FontSize=""14"" " & _
       "Text=""«clsDoklad/CelkemSDPH»"" /><Run FontWeight=""Bold"" FontSize=""14"">Kč</Run></Paragraph><Paragraph>Přijal(a): <Run Text=""«clsDoklad/UzivatelVystavil/CeleJmeno»"" /></Paragraph><Paragraph /><Paragraph TextAlignment=""Center"">razítko a podpis<LineBreak />Doklad pečlivě uschovejte (i pro případnou reklamaci)!<LineBreak /></Paragraph></FlowDocument>"
        Else
            ' Character printers fall back to the minimal template, as in every other default.
            Return DefPrazdnaSablona(True)
        End If
    End Function

    ''' <summary>
    ''' prázdná šablona dopisu - ta se automaticky vytvoří v okně frmSablonyDopisu
    ''' </summary>
    Friend Shared Function DefPrazdnaSablona(ZnakovaTiskarna As Boolean) As String
        ' Always returns the same one-paragraph FlowDocument, whatever ZnakovaTiskarna is. Every
        ' default template in this class returns this result when its ZnakovaTiskarna argument is
        ' True.
        Return "<FlowDocument PagePadding=""5,0,5,0"" " &
  " xml:lang=""cs-cz"" " &
  " AllowDrop=""True"" " &
  " NumberSubstitution.CultureSource=""User"" " &
  " xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" " &
  " xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""" &
" xmlns:assembly=""clr-namespace:cz.solrovan.common;assembly=CommonObjects"" >" &
 "<Paragraph><Run>Vytvořte šablonu</Run></Paragraph>" &
 "</FlowDocument>"
    End Function

    ''' <summary>
    ''' Registrovaný plátce  DPH, není nedaňový doklad, je to dobropis.
    ''' </summary>
    Friend Shared Function DefSablonaVratka(ZnakovaTiskarna As Boolean) As String

        ' This layout also adds a line that quotes the number of the document being credited, read
        ' from the clsDoklad/DokladDobropisovany/CisloDokladu placeholder.
        If Not ZnakovaTiskarna Then
            ' Unlike the invoice-style defaults, this layout does not declare the x namespace. It
            ' does keep the assembly namespace mapping to CommonObjects used by the receipt
            ' defaults.
            Return "<FlowDocument PagePadding=""5,0,5,0"" " &
  " xml:lang=""cs-cz"" " &
  " AllowDrop=""True"" " &
  " NumberSubstitution.CultureSource=""User"" " &
  " xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" " &
  " xmlns:assembly=""clr-namespace:cz.solrovan.common;assembly=CommonObjects"">" &
  "  <Paragraph FontSize=""14"" " &
  " TextAlignment=""Center"">Daňový doklad - DOBROPIS - číslo: <Run FontWeight=""Bold"" Text=""«clsDoklad/CisloDokladu»"" /></Paragraph>" &
  "  <Table>" &
  "  <Table.Columns>" &
  "  <TableColumn />" &
  "  <TableColumn />" &
  "  </Table.Columns>" &
  "  <TableRowGroup>" &
  "  <TableRow>" &
  "  <TableCell>" &
  "  <Paragraph>" &
  "  <Run FontWeight=""Bold"">Dodavatel:</Run>" &
  "  </Paragraph>" &
  "  <Paragraph>" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/NazevProvozovatele»"" />" &
  "  </Paragraph>" &
  "  <Paragraph>" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/UliceProvozovatele»"" /> ," &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/ObecProvozovatele»"" />" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/PSCProvozovatele»"" />" &
  "  </Paragraph>" &
  "  <Paragraph>IČ:" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/ICProvozovatele»"" /> DIČ:" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/DICProvozovatele»"" />" &
  "  </Paragraph>" &
  "  <Paragraph>Tel:" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/TelProvozovatele»"" />" &
  "  </Paragraph>" &
  "  <Paragraph>Banka:" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/BankaProvozovatele»"" />" &
  "  </Paragraph>" &
  "  <Paragraph>Účet:" &
  "  <Run Text=""«clsDoklad/InfoProvozovatele/UcetProvozovatele»"" />" &
  "  </Paragraph>" &
  "  </TableCell>" &
  "  <TableCell>" &
  "  <Paragraph>" &
  "  <Run Text=""«clsDoklad/Firma/Nazev»"" />" &
  "  </Paragraph>" &
  "  <Paragraph>" &
  "  <Run Text=""«clsDoklad/Klient/CeleJmeno»"" />" &
  "  </Paragraph>" &
  "  </TableCell>" &
  "  </TableRow>" &
  "  </TableRowGroup>" &
  "  </Table>" &
  "  <Paragraph>Datum vystavení dokladu:" &
  "  <Run Text=""«clsDoklad/DatumVystaveni»"" /> , DUZP:" &
  "  <Run Text=""«clsDoklad/DUZP»"" />" &
  "  </Paragraph>  " &
  "  <Paragraph BorderBrush=""Black""" &
  "  BorderThickness=""0,0,0,1"" />" &
  "  <Paragraph>" &
  "  <Run FontWeight=""Bold""" &
  "  FontSize=""14""" &
  "  xml:space=""preserve"">Na základě Vaší reklamace Vám zasíláme dobropis daňového dokladu </Run>" &
  "<Run FontWeight=""Bold"" Text=""«clsDoklad/DokladDobropisovany/CisloDokladu»"" />" &
  "<Run FontWeight=""Bold"">.</Run>" &
  "  </Paragraph>" &
  "  <Paragraph>" &
  "  <Run Text=""«clsDoklad/Polozky»"" />" &
  "  </Paragraph>" &
  "  <Paragraph TextAlignment=""Right"">" &
  "  <Run FontWeight=""Bold""" &
  "  FontSize=""14""" &
  "  xml:space=""preserve"">Celkem: </Run>" &
  "<Run FontWeight=""Bold"" Text=""«clsDoklad/CelkemSDPH»"" />" &
  "<Run FontWeight=""Bold""" &
  "  xml:space=""preserve""> Kč</Run>" &
  "  </Paragraph>" &
  "  <Paragraph>" &
  "  <Run FontSize=""11"">V případě prodlení se zaplacením budeme účtovat úrok z prodlení ve výši 0,05% z dlužné částky za každý započatý den prodleni.</Run>" &
  "  </Paragraph>" &
  "  <Paragraph>" &
  "  <Run FontSize=""11""" &
  "  xml:space=""preserve"" /></Paragraph>" &
  "  <Paragraph>" &
  "  <Run FontSize=""11""" &
  "  xml:space=""preserve"">Vystavil(a): </Run>" &
  "  <Run Text=""«clsDoklad/UzivatelVystavil/CeleJmeno»"" />" &
  "  </Paragraph>" &
  "  </FlowDocument>"
        Else
            ' As with the other defaults, a character printer gets the placeholder template
            ' instead.
            Return DefPrazdnaSablona(True)
        End If
    End Function

    ''' <summary>
    ''' povinná defaultní šablona
    ''' </summary>
    Friend Shared Function DefSablonaDokladOPouziti(ZnakovaTiskarna As Boolean) As String
        ' Here the placeholders sit directly in paragraph text, not in Run Text attributes. The
        ' xml:space="preserve" on those paragraphs keeps the runs of spaces that line up the
        ' labels.
        If Not ZnakovaTiskarna Then
            ' Only the default XAML namespace is declared. None of the other namespace prefixes
            ' are used inside this template.
            Return "<FlowDocument PagePadding=""5,0,5,0"" xml:lang=""cs-cz"" AllowDrop=""True"" " &
         "NumberSubstitution.CultureSource=""User"" " &
      "xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""> " &
      "<Paragraph TextAlignment=""Center"">Doklad o použití číslo: «clsDoklad/CisloDokladu»</Paragraph> " &
      "<Table> " &
      "<TableRowGroup> " &
      "<TableRow> " &
      "<TableCell> " &
      "<Paragraph> " &
      "<Run FontWeight=""Bold"">Dodavatel:</Run> " &
      "</Paragraph> " &
      "<Paragraph " &
      "xml:space=""preserve"">«clsDoklad/InfoProvozovatele/NazevProvozovatele»<LineBreak />«clsDoklad/InfoProvozovatele/UliceProvozovatele», «clsDoklad/InfoProvozovatele/PSCProvozovatele» «clsDoklad/InfoProvozovatele/ObecProvozovatele»" &
      "<LineBreak />IČ: «clsDoklad/InfoProvozovatele/ICProvozovatele»   DIČ: «clsDoklad/InfoProvozovatele/DICProvozovatele»<LineBreak />Tel: «clsDoklad/InfoProvozovatele/TelProvozovatele»" &
      "</Paragraph> " &
      "</TableCell> " &
      "<TableCell> " &
      "<Paragraph> " &
      "<Run FontWeight=""Bold"">Odběratel:</Run> " &
      "</Paragraph> " &
      "<Paragraph>«clsDoklad/Odberatel» <LineBreak /> " &
      "</Paragraph> " &
     "</TableCell> " &
      "</TableRow> " &
      "</TableRowGroup> " &
      "</Table>  <Table> <TableRowGroup> <TableRow> <TableCell> <Paragraph xml:space=""preserve"">Datum vystavení dokladu:  «clsDoklad/DatumVystaveni»<LineBreak />DUZP:    «clsDoklad/DUZP»<LineBreak />" &
      "</Paragraph> " &
      "</TableCell> " &
      "<TableCell> " &
      "<Paragraph>Datum splatnosti:   «clsDoklad/DatumSplatnosti»" &
      "</Paragraph> </TableCell> </TableRow> </TableRowGroup> </Table> " &
      "<Paragraph>Fakturujeme služby na základě vaši objednávky «clsDoklad/Objednavka/DopisZnacky» ze dne «clsDoklad/Objednavka/DatumZadani» a našeho potvrzení č. «clsDoklad/Objednavka/Cislo»:</Paragraph> " &
      "<Paragraph xml:space=""preserve"">«clsDoklad/Polozky» </Paragraph> <Paragraph>«clsDoklad/RekapDPH»</Paragraph> " &
      "<Paragraph>V případě prodlení se zaplacením budeme účtovat úrok z prodlení ve výši 0,05% z dlužné částky za každý započatý den prodlení.</Paragraph> " &
      "<Paragraph /> " &
      "<Paragraph xml:space=""preserve"">Vystavil(a): «clsDoklad/UzivatelVystavil/CeleJmeno»  </Paragraph> " &
      "</FlowDocument>"
        Else
            ' A character printer gets the placeholder template.
            Return DefPrazdnaSablona(True)
        End If
    End Function

    ''' <summary>
    ''' povinná defaultní šablona
    ''' </summary>
    Friend Shared Function DefSablonaFaktura(ZnakovaTiskarna As Boolean) As String
        ' Same layout style as DefSablonaDokladOPouziti. It adds «clsDoklad/Aviza» and a
        ' right-aligned total from «clsDoklad/CelkemSDPHSMenou» above the VAT recap.
        If Not ZnakovaTiskarna Then
            ' Declares the x namespace but not the assembly namespace, since no element from the
            ' common library appears in this template.
            Return "<FlowDocument PagePadding=""5,0,5,0"" xml:lang=""cs-cz"" AllowDrop=""True"" " &
        "NumberSubstitution.CultureSource=""User"" " &
     "xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" " &
     "xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"">" &
     "<Paragraph TextAlignment=""Center"">Daňový doklad číslo: «clsDoklad/CisloDokladu»</Paragraph>" &
     "<Table>" &
     "<TableRowGroup>" &
     "<TableRow>" &
     "<TableCell>" &
     "<Paragraph>" &
     "<Run FontWeight=""Bold"">Dodavatel:</Run>" &
     "</Paragraph>" &
     "<Paragraph " &
     "xml:space=""preserve"">«clsDoklad/InfoProvozovatele/NazevProvozovatele»<LineBreak />«clsDoklad/InfoProvozovatele/UliceProvozovatele», «clsDoklad/InfoProvozovatele/PSCProvozovatele» «clsDoklad/InfoProvozovatele/ObecProvozovatele»" &
      "<LineBreak />IČ: «clsDoklad/InfoProvozovatele/ICProvozovatele»   DIČ: «clsDoklad/InfoProvozovatele/DICProvozovatele»<LineBreak />Tel: «clsDoklad/InfoProvozovatele/TelProvozovatele»" &
    "</Paragraph>" &
    "</TableCell>" &
    "<TableCell>" &
    "<Paragraph>" &
    "<Run FontWeight=""Bold"">Odběratel:</Run>" &
    "</Paragraph>" &
    "<Paragraph>«clsDoklad/Odberatel»" &
     "<LineBreak />" &
      "</Paragraph>" &
    "</TableCell>" &
    "</TableRow>" &
    "</TableRowGroup>" &
    "</Table>" &
    "<Table>" &
    "<TableRowGroup>" &
    "<TableRow>" &
    "<TableCell>" &
    "<Paragraph xml:space=""preserve"">Datum vystavení dokladu:  «clsDoklad/DatumVystaveni»<LineBreak />DUZP:    «clsDoklad/DUZP»<LineBreak />" &
    "</Paragraph>" &
    "</TableCell>" &
    "<TableCell>" &
    "<Paragraph>Datum splatnosti: «clsDoklad/DatumSplatnosti»" &
    "</Paragraph></TableCell></TableRow></TableRowGroup></Table>" &
      "<Paragraph>Fakturujeme služby na základě vaši objednávky «clsDoklad/Objednavka/DopisZnacky» ze dne «clsDoklad/Objednavka/DatumZadani» a našeho potvrzení č. «clsDoklad/Objednavka/Cislo»:</Paragraph>" &
     "<Paragraph xml:space=""preserve"">«clsDoklad/Polozky» </Paragraph>" &
      "<Paragraph>«clsDoklad/Aviza»</Paragraph>" &
     "<Paragraph TextAlignment=""Right""><Run FontWeight=""Bold"" xml:space=""preserve"">Celkem: </Run>" &
     "<Run FontWeight=""Bold"" FontSize=""14"">«clsDoklad/CelkemSDPHSMenou»</Run></Paragraph>" &
      "<Paragraph TextAlignment=""Right"">«clsDoklad/RekapDPH»</Paragraph>" &
     "<Paragraph>V případě prodlení se zaplacením budeme účtovat úrok z prodlení ve výši 0,05% z dlužné částky za každý započatý den prodlení.</Paragraph>" &
     "<Paragraph />" &
     "<Paragraph xml:space=""preserve"">Vystavil(a): «clsDoklad/UzivatelVystavil/CeleJmeno»  </Paragraph>" &
     "</FlowDocument>"
        Else
            ' A character printer gets the placeholder template.
            Return DefPrazdnaSablona(True)
        End If
    End Function

    ''' <summary>
    ''' povinná defaultní šablona
    ''' </summary>
    Friend Shared Function DefSablonaVnitroFaktura(ZnakovaTiskarna As Boolean) As String
        ' Same structure as the other invoices, with its own heading. The date table omits DUZP
        ' and shows only the issue date and the due date.
        If Not ZnakovaTiskarna Then
            ' Only the default XAML namespace is declared, as in DefSablonaDokladOPouziti.
            Return "<FlowDocument PagePadding=""5,0,5,0"" xml:lang=""cs-cz"" AllowDrop=""True"" " &
        "NumberSubstitution.CultureSource=""User"" " &
     "xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""> " &
     "<Paragraph TextAlignment=""Center"">Vnitropodniková faktura číslo: «clsDoklad/CisloDokladu»</Paragraph> " &
     "<Table> " &
     "<TableRowGroup> " &
     "<TableRow> " &
     "<TableCell> " &
     "<Paragraph> " &
     "<Run FontWeight=""Bold"">Dodavatel:</Run> " &
     "</Paragraph> " &
     "<Paragraph xml:space=""preserve"">«clsDoklad/InfoProvozovatele/NazevProvozovatele»<LineBreak />«clsDoklad/InfoProvozovatele/UliceProvozovatele», «clsDoklad/InfoProvozovatele/PSCProvozovatele» «clsDoklad/InfoProvozovatele/ObecProvozovatele»" &
    "<LineBreak />IČ: «clsDoklad/InfoProvozovatele/ICProvozovatele»   DIČ: «clsDoklad/InfoProvozovatele/DICProvozovatele»<LineBreak />Tel: «clsDoklad/InfoProvozovatele/TelProvozovatele»</Paragraph> " &
    "</TableCell> " &
    "<TableCell> " &
    "<Paragraph> " &
    "<Run FontWeight=""Bold"">Odběratel:</Run> " &
    "</Paragraph> " &
    "<Paragraph>«clsDoklad/Odberatel» " &
     "<LineBreak /> " &
      "</Paragraph> " &
    "</TableCell> " &
    "</TableRow> " &
    "</TableRowGroup> " &
    "</Table> " &
    " <Table> " &
    "<TableRowGroup> " &
    "<TableRow> " &
    "<TableCell> " &
    "<Paragraph xml:space=""preserve"">Datum vystavení dokladu:  «clsDoklad/DatumVystaveni»</Paragraph> " &
    "</TableCell> " &
    "<TableCell> " &
    "<Paragraph>Datum splatnosti:   «clsDoklad/DatumSplatnosti»</Paragraph> " &
    "</TableCell> " &
    "</TableRow> " &
    "</TableRowGroup> " &
    "</Table> " &
    "<Paragraph>Fakturujeme služby na základě vaši objednávky «clsDoklad/Objednavka/DopisZnacky» ze dne «clsDoklad/Objednavka/DatumZadani» a našeho potvrzení č. «clsDoklad/Objednavka/Cislo»:</Paragraph> " &
"<Paragraph xml:space=""preserve"">«clsDoklad/Polozky» </Paragraph> <Paragraph>«clsDoklad/RekapDPH»</Paragraph> " &
  "<Paragraph>" &
     "V případě prodlení se zaplacením budeme účtovat úrok z prodlení ve výši 0,05% z dlužné částky za každý započatý den prodlení." &
  "</Paragraph> " &
  "<Paragraph /> " &
  "<Paragraph xml:space=""preserve"">Vystavil(a): «clsDoklad/UzivatelVystavil/CeleJmeno»  </Paragraph> " &
    "</FlowDocument>"
        Else
            ' A character printer gets the placeholder template.
            Return DefPrazdnaSablona(True)
        End If
    End Function

    ''' <summary>
    ''' povinná defaultní šablona
    ''' </summary>
    Friend Shared Function DefSablonaZalolhovaFaktura(ZnakovaTiskarna As Boolean) As String
        ' Follows the DefSablonaFaktura layout with its own heading. There is no Aviza line, and
        ' the right-aligned paragraph after the total is left empty instead of holding the VAT
        ' recap.
        If Not ZnakovaTiskarna Then
            ' Declares the presentation and x namespaces, like DefSablonaFaktura.
            Return "<FlowDocument PagePadding=""5,0,5,0"" xml:lang=""cs-cz"" AllowDrop=""True"" " &
        "NumberSubstitution.CultureSource=""User"" " &
     "xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" " &
     "xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"">" &
     "<Paragraph TextAlignment=""Center"">Zálohový list číslo: «clsDoklad/CisloDokladu»</Paragraph>" &
     "<Table>" &
     "<TableRowGroup>" &
     "<TableRow>" &
     "<TableCell>" &
     "<Paragraph>" &
     "<Run FontWeight=""Bold"">Dodavatel:</Run>" &
     "</Paragraph>" &
     "<Paragraph " &
     "xml:space=""preserve"">«clsDoklad/InfoProvozovatele/NazevProvozovatele»<LineBreak />«clsDoklad/InfoProvozovatele/UliceProvozovatele», «clsDoklad/InfoProvozovatele/PSCProvozovatele» «clsDoklad/InfoProvozovatele/ObecProvozovatele»" &
      "<LineBreak />IČ: «clsDoklad/InfoProvozovatele/ICProvozovatele»   DIČ: «clsDoklad/InfoProvozovatele/DICProvozovatele»<LineBreak />Tel: «clsDoklad/InfoProvozovatele/TelProvozovatele»" &
    "</Paragraph>" &
    "</TableCell>" &
    "<TableCell>" &
    "<Paragraph>" &
    "<Run FontWeight=""Bold"">Odběratel:</Run>" &
    "</Paragraph>" &
    "<Paragraph>«clsDoklad/Odberatel»" &
     "<LineBreak />" &
      "</Paragraph>" &
    "</TableCell>" &
    "</TableRow>" &
    "</TableRowGroup>" &
    "</Table>" &
    "<Table>" &
    "<TableRowGroup>" &
    "<TableRow>" &
    "<TableCell>" &
    "<Paragraph xml:space=""preserve"">Datum vystavení dokladu:  «clsDoklad/DatumVystaveni»<LineBreak />DUZP:    «clsDoklad/DUZP»<LineBreak />" &
    "</Paragraph>" &
    "</TableCell>" &
    "<TableCell>" &
    "<Paragraph>Datum splatnosti: «clsDoklad/DatumSplatnosti»" &
    "</Paragraph></TableCell></TableRow></TableRowGroup></Table>" &
      "<Paragraph>Fakturujeme služby na základě vaši objednávky «clsDoklad/Objednavka/DopisZnacky» ze dne «clsDoklad/Objednavka/DatumZadani» a našeho potvrzení č. «clsDoklad/Objednavka/Cislo»:</Paragraph>" &
     "<Paragraph xml:space=""preserve"">«clsDoklad/Polozky» </Paragraph>" &
     "<Paragraph TextAlignment=""Right""><Run FontWeight=""Bold"" xml:space=""preserve"">Celkem: </Run>" &
     "<Run FontWeight=""Bold"" FontSize=""14"">«clsDoklad/CelkemSDPHSMenou»</Run></Paragraph>" &
"<Paragraph TextAlignment=""Right""></Paragraph>" &
"<Paragraph></Paragraph>" &
     "<Paragraph />" &
     "<Paragraph xml:space=""preserve"">Vystavil(a): «clsDoklad/UzivatelVystavil/CeleJmeno»  </Paragraph>" &
     "</FlowDocument>"
        Else
            ' A character printer gets the placeholder template.
            Return DefPrazdnaSablona(True)
        End If
    End Function

#End Region

#Region " MaximalniDelka "

    ''' <summary>
    ''' Every instance returns the same shared DelkyRetezcu object, so these limits do not depend on
    ''' any row.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Created once for the class. The Friend constructor of DelkyRetezcu means only code in this
    ''' assembly can create more.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Publishes column lengths, for example so that a UI can limit input. The string limits match
    ''' the Left() cuts in the setters below: Nazev 300, CiselnaRada 20 and Jazyk 5.
    ''' </summary>
    Public Class DelkyRetezcu

        ''' <summary>
        ''' Friend, so code outside the assembly reaches the limits only through MaximalniDelka.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' The same 300 that the Nazev setter cuts to.
        ''' </summary>
        Public ReadOnly Property Nazev As Integer
            Get
                Return 300
            End Get
        End Property

        ''' <summary>
        ''' A length of 1, matching the single Chr character that IDkTypySablony writes to its
        ''' column.
        ''' </summary>
        Public ReadOnly Property IDkTypySablony As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' A length of 1, because IDkZpusobyOdeslani is also stored as one character through Chr.
        ''' </summary>
        Public ReadOnly Property IDkZpusobyOdeslani As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' The same 20 that the CiselnaRada setter cuts to.
        ''' </summary>
        Public ReadOnly Property CiselnaRada As Integer
            Get
                Return 20
            End Get
        End Property

        ''' <summary>
        ''' A length of 1, because IDkKategorieSablon is stored as one character through Chr.
        ''' </summary>
        Public ReadOnly Property IDkKategorieSablon As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Five characters fits culture codes such as the Values in JazykySablony, and matches the
        ''' Jazyk setter's cut.
        ''' </summary>
        Public ReadOnly Property Jazyk As Integer
            Get
                Return 5
            End Get
        End Property

    End Class

#End Region

#Region " Generovaný kód "


#Region " Nastaveni a inicializace "

    ''' <summary>
    ''' Prekryje dedenou metodu pro nacitani
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' Fills in the defaults for this table. UpravLoadParams is called on the same object just
        ' before it is returned, so it can change any of these values.
        Dim params As New DataRowBasedObject.LoadParams
        ' "WHERE 1=1" is always true, so this query loads every row, cancelled ones included.
        params.LoadCommandForAllMembers = ("SELECT * FROM DopisySablony WHERE 1=1")
        ' TOP 0 returns no rows. UpravLoadParams replaces this query with one for the rows that
        ' are not cancelled.
        params.LoadCommandForInitialLoad = ("SELECT TOP 0 * FROM DopisySablony")
        ' ID is the key column. The ID property reads it as a Short, and GetItem takes a Short
        ' too.
        params.PrimaryKeyNameForQuery = ("ID")
        params.SharedCollectionLoadType = (SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible)
        ' Loads from the connection named "System".
        params.ConnectionName = ("System")
        params.TableName = ("DopisySablony")
        ' These flags say the table has the columns they name. Zmenil and Zmeneno are exposed
        ' below only as read-only properties.
        params.HasValue = (True)
        params.HasColumnZmenil = (True)
        params.HasColumnZmeneno = (True)
        ' Must match the collection through which instances are fetched, colDopisySablony, which
        ' is also used for the predecessor lookup.
        params.CollectionName = ("colDopisySablony")
        ' Called last so that the class-specific changes win over the defaults above.
        UpravLoadParams(params)
        Return params
    End Function


    ''' <summary>
    ''' Konstruktor pro kolekci. Pouzij kolekci: colDopisySablony.GetItem()
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

#End Region



#Region " Vlastnosti "

    ''' <summary>
    ''' A string column cut to 20 characters on write, the same limit as DelkyRetezcu.CiselnaRada.
    ''' </summary>
    Public Property CiselnaRada As String
        Get
            Return CStr(Me.Item("CiselnaRada"))
        End Get
        Set(value As String)
            ' When MenimHodnotuPropertky returns False, the column is not written at all. The
            ' check is made on the value before it is cut to length.
            If MenimHodnotuPropertky("CiselnaRada", value) = False Then Return
            'osetreni maximalni delky retezce pro vlastnost Cislenaradav databazi
            If Not value Is Nothing Then value = Left(value, 20)
            Me.Item("CiselnaRada") = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, because it is the key column named in GetLoadParams. CShort means IDs must fit a
    ''' 16-bit signed integer.
    ''' </summary>
    Public ReadOnly Property ID As Short
        Get
            Return CShort(Me.Item("ID"))
        End Get
    End Property

    ''' <summary>
    ''' Links to another template by its ID and resolves it through colDopisySablony.
    ''' </summary>
    Public Property DopisSablonaPredchudce As clsDopisSablona
        Get
            ' An unset link returns Nothing before the CShort conversion runs.
            If Me.Item("IDDopisySablonyPredchudce") Is Nothing Then Return Nothing
            Return colDopisySablony.GetItem(CShort(Me.Item("IDDopisySablonyPredchudce")))
        End Get
        Set(value As clsDopisSablona)
            If value Is Nothing Then
                ' Clearing the link writes DBNull.Value to the column. Otherwise the predecessor's
                ' ID is stored.
                Me.Item("IDDopisySablonyPredchudce") = DBNull.Value
            Else
                Me.Item("IDDopisySablonyPredchudce") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' The full list of category descriptions from colKategorieSablon. It is also the source that
    ''' KategorieSablonPopis searches.
    ''' </summary>
    Public ReadOnly Property kKategorieSablon As ReadOnlyCollection(Of clsPopisEnumu(Of KategorieSablon))
        Get
            Return colKategorieSablon.DejKolekci
        End Get
    End Property

    Public ReadOnly Property KategorieSablonPopis As String
        Get
            ' SingleOrDefault gives Nothing when no entry matches, for example the cleared
            ' category 0. It throws if two entries share the same ID.
            Dim Prvek = kKategorieSablon.SingleOrDefault(Function(x) x.ID = IDkKategorieSablon)
            ' An unknown or cleared category shows as an empty description instead of failing.
            If Prvek Is Nothing Then Return ""
            Return Prvek.Popis
        End Get
    End Property

    ''' <summary>
    ''' The enum is stored as a single character. Asc turns the first character back into the
    ''' number, and Chr writes the number as a character, so a value of 3 is stored as Chr(3) and
    ''' read back as 3.
    ''' </summary>
    Public Property IDkKategorieSablon As KategorieSablon
        Get
            Return Asc(Me.Item("IDkKategorieSablon"))
        End Get
        Set(value As KategorieSablon)
            Me.Item("IDkKategorieSablon") = Chr(value)
        End Set
    End Property

    ''' <summary>
    ''' The list of type descriptions that TypySablonyPopis searches.
    ''' </summary>
    Public ReadOnly Property kTypySablony As ReadOnlyCollection(Of clsPopisEnumu(Of TypySablony))
        Get
            Return colTypySablony.DejKolekci
        End Get
    End Property

    Public ReadOnly Property TypySablonyPopis As String
        Get
            ' The same lookup as KategorieSablonPopis: an empty string when nothing matches, and
            ' an exception if an ID occurs twice.
            Dim Prvek = kTypySablony.SingleOrDefault(Function(x) x.ID = IDkTypySablony)
            If Prvek Is Nothing Then Return ""
            Return Prvek.Popis
        End Get
    End Property

    ''' <summary>
    ''' Stored as one character through Chr and read back with Asc, like IDkKategorieSablon. A
    ''' change here triggers the category adjustment in OnPropertyChanged.
    ''' </summary>
    Public Property IDkTypySablony As TypySablony
        Get
            Return Asc(Me.Item("IDkTypySablony"))
        End Get
        Set(value As TypySablony)
            Me.Item("IDkTypySablony") = Chr(value)
        End Set
    End Property

    ''' <summary>
    ''' The list of sending-method descriptions that ZpusobyOdeslaniPopis searches.
    ''' </summary>
    Public ReadOnly Property kZpusobyOdeslani As ReadOnlyCollection(Of clsPopisEnumu(Of ZpusobyOdeslani))
        Get
            Return colZpusobyOdeslani.DejKolekci
        End Get
    End Property

    Public ReadOnly Property ZpusobyOdeslaniPopis As String
        Get
            ' An empty string when no entry has the current IDkZpusobyOdeslani. SingleOrDefault
            ' throws on duplicate IDs.
            Dim Prvek = kZpusobyOdeslani.SingleOrDefault(Function(x) x.ID = IDkZpusobyOdeslani)
            If Prvek Is Nothing Then Return ""
            Return Prvek.Popis
        End Get
    End Property

    ''' <summary>
    ''' Stored as one character, the same as the other IDk properties.
    ''' </summary>
    Public Property IDkZpusobyOdeslani As ZpusobyOdeslani
        Get
            Return Asc(Me.Item("IDkZpusobyOdeslani"))
        End Get
        Set(value As ZpusobyOdeslani)
            Me.Item("IDkZpusobyOdeslani") = Chr(value)
        End Set
    End Property

    ''' <summary>
    ''' An optional link that is resolved through colRucniPohledavky. It reads Nothing when the
    ''' column is unset, and setting Nothing writes DBNull.Value.
    ''' </summary>
    Public Property RucniPohledavka As clsRucniPohledavka
        Get
            If Me.Item("IDRucniPohledavky") Is Nothing Then Return Nothing
            Return colRucniPohledavky.GetItem(CShort(Me.Item("IDRucniPohledavky")))
        End Get
        Set(value As clsRucniPohledavka)
            If value Is Nothing Then
                Me.Item("IDRucniPohledavky") = DBNull.Value
            Else
                Me.Item("IDRucniPohledavky") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' An optional link to the user who cancelled the template. It has the same Nothing and
    ''' DBNull.Value handling as the other links.
    ''' </summary>
    <PopisParametru(1430)>
    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return colUzivatele.GetItem(CShort(Me.Item("IDUzivateleZrusil")))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds a Value from JazykySablony. Values longer than 5 characters are cut, which none of the
    ''' listed codes are.
    ''' </summary>
    Public Property Jazyk As String
        Get
            Return CStr(Me.Item("Jazyk"))
        End Get
        Set(value As String)
            ' A False result leaves the column unchanged. The cut to 5 characters happens only
            ' after this check.
            If MenimHodnotuPropertky("Jazyk", value) = False Then Return
            'osetreni maximalni delky retezce pro vlastnost Jazykv databazi
            If Not value Is Nothing Then value = Left(value, 5)
            Me.Item("Jazyk") = value
        End Set
    End Property

    ''' <summary>
    ''' Required by ValidaceNeprazdneVlastnosti and checked for uniqueness in Validace. The value is
    ''' cut to 300 characters.
    ''' </summary>
    Public Property Nazev As String
        Get
            Return CStr(Me.Item("Nazev"))
        End Get
        Set(value As String)
            ' The uniqueness check in Validace compares against the value stored after the cut,
            ' not the value the caller passed in.
            If MenimHodnotuPropertky("Nazev", value) = False Then Return
            'osetreni maximalni delky retezce pro vlastnost Nazevv databazi
            If Not value Is Nothing Then value = Left(value, 300)
            Me.Item("Nazev") = value
        End Set
    End Property

    ''' <summary>
    ''' The value is written as given, with no range check. It is read back with CShort.
    ''' </summary>
    Public Property PocetVytisku As Short
        Get
            Return CShort(Me.Item("PocetVytisku"))
        End Get
        Set(value As Short)
            If MenimHodnotuPropertky("PocetVytisku", value) = False Then Return
            Me.Item("PocetVytisku") = value
        End Set
    End Property

    ''' <summary>
    ''' A plain Boolean column with the same change check as the other setters.
    ''' </summary>
    Public Property PodepsatCertifikatem As Boolean
        Get
            Return CBool(Me.Item("PodepsatCertifikatem"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("PodepsatCertifikatem", value) = False Then Return
            Me.Item("PodepsatCertifikatem") = value
        End Set
    End Property

    ''' <summary>
    ''' A free-text column with no length cut, unlike the other string properties.
    ''' </summary>
    Public Property PridanaPole As String
        Get
            Return CStr(Me.Item("PridanaPole"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("PridanaPole", value) = False Then Return
            Me.Item("PridanaPole") = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the template's XAML text. It has no length cut, so a full FlowDocument like the shared
    ''' defaults fits.
    ''' </summary>
    Public Property Sablona As String
        Get
            Return CStr(Me.Item("Sablona"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Sablona", value) = False Then Return
            Me.Item("Sablona") = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, because HasColumnZmeneno in GetLoadParams marks it as a column of the table.
    ''' </summary>
    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me.Item("Zmeneno"))
        End Get
    End Property

    ''' <summary>
    ''' Read-only, like Zmeneno, and resolved to a user through colUzivatele by its Short ID.
    ''' </summary>
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Chooses between the full default layouts and the placeholder template when the Def*
    ''' functions are given this value.
    ''' </summary>
    Public Property ZnakovaTiskarna As Boolean
        Get
            Return CBool(Me.Item("ZnakovaTiskarna"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("ZnakovaTiskarna", value) = False Then Return
            Me.Item("ZnakovaTiskarna") = value
        End Set
    End Property

    Public Property ZobrazitVCarkovaci As Boolean
        Get
            Return CBool(Me.Item("ZobrazitVCarkovaci"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("ZobrazitVCarkovaci", value) = False Then Return
            Me.Item("ZobrazitVCarkovaci") = value
        End Set
    End Property

    Public Property Zobrazovat As Boolean
        Get
            Return CBool(Me.Item("Zobrazovat"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("Zobrazovat", value) = False Then Return
            Me.Item("Zobrazovat") = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means active. The initial load query and the uniqueness check in Validace both count
    ''' only rows where this has no value.
    ''' </summary>
    Public Property Zruseno As Date?
        Get
            Return CType(Item("Zruseno"), Date?)
        End Get
        Set(value As Date?)
            ' Setting a date cancels the template, so it drops out of the name-uniqueness check
            ' for other templates.
            If MenimHodnotuPropertky("Zruseno", value) = False Then Return
            Me.Item("Zruseno") = value
        End Set
    End Property

#End Region

#Region " Překlad názvů sloupců na názvy vlastností "

    ''' <summary>
    ''' Vrátí pole názvů vlastností v rámci tohoto objektu. Podle TranslateColumnNameToProperty(ColumnName).
    ''' </summary>
    ''' <param name="ColumnName">Název sloupce.</param>
    ''' <returns>Název vlastnosti.</returns>
    ''' <remarks>Je to kvůli tomu, aby se dalo automaticky vyvolávat jen send notifikace 
    ''' pro všechny navázané vlastnosti a nebylo třeba to dělat ručně. Lze přidat více 
    ''' názvu, prostě vytvořit pole.</remarks>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

        ' Foreign-key and enum columns map to the properties built on them, so one column change
        ' notifies every property bound to it. A change to IDkTypySablony, for example, notifies
        ' IDkTypySablony and TypySablonyPopis.
        Select Case ColumnName
            Case "IDDopisySablonyPredchudce" : Return {"DopisSablonaPredchudce"}
            ' The description property is listed along with the ID, because KategorieSablonPopis
            ' is computed from IDkKategorieSablon and has no column of its own.
            Case "IDkKategorieSablon" : Return {"IDkKategorieSablon", "KategorieSablonPopis"}
            Case "IDkTypySablony" : Return {"IDkTypySablony", "TypySablonyPopis"}
            Case "IDkZpusobyOdeslani" : Return {"IDkZpusobyOdeslani", "ZpusobyOdeslaniPopis"}
            Case "IDRucniPohledavky" : Return {"RucniPohledavka"}
            Case "IDUzivateleZrusil" : Return {"UzivatelZrusil"}

            ' Every other column has a property of the same name, such as Nazev or Sablona, so its
            ' own name is returned as a one-element array.
            Case Else
                Return {ColumnName}

        End Select

    End Function

#End Region


#End Region

End Class
