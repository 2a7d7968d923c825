' Business object for one row of the Doklady table: typed access to its columns, links to related
' records through shared collections, creation of new documents through SystemDB, building and
' printing the document's letter, and the data tree that a letter template reads. Most creation
' methods follow one pattern: SystemDB creates the row and returns its ID, colDoklady fetches the
' object, loaded receivables are refreshed and VlozDopis builds the letter. ZpracujCestu answers
' template paths by appending clsUzelDatProSablonu nodes, filled from lists that are loaded once
' and then cached. SaveMe either rebuilds the letter or, for a cancelled document, removes its
' links and refreshes shared tables. Printing chooses between a character receipt printer and
' normal printing, based on the template and this computer.
Option Explicit On
Imports cz.solrovan.common

Partial Public Class clsDoklad
    Inherits DataRowBasedObject
    Implements IObjektProSablonu

    ''' <summary>
    ''' Every instance returns the same shared DelkyRetezcu object, mDelky. Its values are constants
    ''' written in code, not values read from the row.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' The Friend constructor means code outside this assembly cannot create a DelkyRetezcu. It can
    ''' only reach the shared instance through MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property CisloDokladu As Integer
            Get
                Return 20
            End Get
        End Property
    End Class

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' Params is filled field by field without New. That works only because LoadParams is a
        ' value type; a reference type would be Nothing here and the first assignment would throw.
        ' Because it is a value type, UpravLoadParams receives it ByRef so that its changes land
        ' in this local copy before it is returned.
        Dim Params As DataRowBasedObject.LoadParams

        Params.LoadCommandForAllMembers = "SELECT * FROM Doklady WHERE 1=1"
        ' SELECT TOP 0 returns the column layout of Doklady with no rows, so the first load brings
        ' only the schema. Rows are then fetched by the ID primary key named below.
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Doklady"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        Params.ConnectionName = "System"
        Params.TableName = "Doklady"
        Params.HasValue = True
        ' These two flags go with the Zmenil and Zmeneno columns, which the properties of the same
        ' names further down read.
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colDoklady"

        ' GetLoadParams already sets LargeOnDemandUpdateIfPossible. The override sets it again after the base
        ' adjustment, so this class always ends with LargeOnDemandUpdateIfPossible.
        Me.UpravLoadParams(Params)

        Return Params
    End Function
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' The base adjustment runs first, and the next line then overwrites only
        ' SharedCollectionLoadType. Any other change the base makes to LoadParams survives.
        MyBase.UpravLoadParams(LoadParams)
        'Závislé potomstvo to může upravit
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property CelkemBezDPH As Decimal
        Get
            ' The totals are read directly from the row's columns. Nothing in this class
            ' recomputes them from PolozkyDokladu or RekapitulaceDPH, so they are whatever the
            ' database stored.
            Return CDec(Me("CelkemBezDPH"))
        End Get
    End Property
    Public ReadOnly Property CelkemSDPH As Decimal
        Get
            Return CDec(Me("CelkemSDPH"))
        End Get
    End Property
    Public ReadOnly Property CisloDokladu As String
        Get
            Return CStr(Me("CisloDokladu"))
        End Get
    End Property
    Public Property DatumSplatnosti As Date?
        Get
            ' The indexer's value is checked with IsNothing, so an empty column yields a Date?
            ' with no value instead of a failing CDate.
            Dim DB As Object = Me("DatumSplatnosti")
            If IsNothing(DB) Then
                Return Nothing
            Else
                Return CDate(DB)
            End If
        End Get
        Set(value As Date?)
            ' The column is written only when MenimHodnotuPropertky returns True; otherwise the
            ' row stays untouched. DUZP, Exportovan, NeExport and Zrusen use the same guard.
            If Not MenimHodnotuPropertky("DatumSplatnosti", value) Then Exit Property
            Me("DatumSplatnosti") = value
        End Set
    End Property
    Public ReadOnly Property DatumVystaveni As Date
        Get
            Return CDate(Me("DatumVystaveni"))
        End Get
    End Property
    Public Property DUZP As Date
        Get
            Return CDate(Me("DUZP"))
        End Get
        Set(value As Date)
            If Not MenimHodnotuPropertky("DUZP", value) Then Exit Property
            Me("DUZP") = value
        End Set
    End Property
    Public Property Exportovan As Boolean
        Get
            Return CBool(Me("Exportovan"))
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("Exportovan", value) Then Exit Property
            Me("Exportovan") = value
        End Set
    End Property
    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property
    <PopisParametru(870)> _
    Public ReadOnly Property DokladDobropisovany As clsDoklad
        Get
            ' Every reference property follows this pattern: an empty foreign key gives Nothing,
            ' otherwise the record is looked up by its key in the matching shared collection. The
            ' lookup runs again on each read.
            If IsNothing(Me("IDDokladyDobropisovany")) Then Return Nothing Else Return colDoklady.GetItem(CInt(Me("IDDokladyDobropisovany")))
        End Get
    End Property
    <PopisParametru(815)> _
    Public ReadOnly Property DokladPlatba As clsDoklad
        Get
            If IsNothing(Me("IDDokladyPlatba")) Then Return Nothing Else Return colDoklady.GetItem(CInt(Me("IDDokladyPlatba")))
        End Get
    End Property
    Public ReadOnly Property DokladProKoho As clsDokladProKoho
        Get
            If IsNothing(Me("IDDokladyProKoho")) Then Return Nothing Else Return colDokladyProKoho.GetItem(CInt(Me("IDDokladyProKoho")))
        End Get
    End Property
    Public ReadOnly Property Firma As clsFirma
        Get
            If IsNothing(Me("IDFirmy")) Then Return Nothing Else Return colFirmy.GetItem(CInt(Me("IDFirmy")))
        End Get
    End Property
    Public ReadOnly Property Klient As clsKlient
        Get
            If IsNothing(Me("IDKlienti")) Then Return Nothing Else Return colKlienti.GetItem(CInt(Me("IDKlienti")))
        End Get
    End Property
    Public ReadOnly Property kTypyDokladu As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyDokladu))
        Get
            ' Each read hands out colTypyDokladu.DejKolekci afresh. TypyDokladuPopis searches this
            ' list to find the description for IDkTypyDokladu.
            Return colTypyDokladu.DejKolekci
        End Get
    End Property
    Public ReadOnly Property TypyDokladuPopis As String
        Get
            ' SingleOrDefault returns Nothing when no entry has this ID, which gives an empty
            ' string. It throws if two entries share the ID. For example, a document whose type
            ' has an entry with Popis "X" shows "X".
            Dim T As clsPopisEnumu(Of TypyDokladu) = kTypyDokladu.SingleOrDefault(Function(f) f.ID = IDkTypyDokladu)
            If T IsNot Nothing Then Return T.Popis Else Return ""
        End Get
    End Property
    Public ReadOnly Property IDkTypyDokladu As TypyDokladu
        Get
            ' The stored integer is cast to the enum without checking that it is a defined member.
            ' An unknown number still comes back as a TypyDokladu value, which then matches none
            ' of the Select or Contains checks in this class.
            Return CType(CInt(Me("IDkTypyDokladu")), TypyDokladu)
        End Get
    End Property
    Public ReadOnly Property Objednavka As clsObjednavka
        Get
            If IsNothing(Me("IDObjednavky")) Then Return Nothing Else Return colObjednavky.GetItem(CInt(Me("IDObjednavky")))
        End Get
    End Property
    <PopisParametru(873)> _
    Public ReadOnly Property UzivatelVystavil As clsUzivatel
        Get
            ' The user key is converted with CShort, as Zmenil also does, because
            ' colUzivatele.GetItem is called with a Short here.
            If IsNothing(Me("IDUzivateleVystavil")) Then Return Nothing Else Return colUzivatele.GetItem(CShort(Me("IDUzivateleVystavil")))
        End Get
    End Property
    Public Property NeExport As Boolean
        Get
            Return CBool(Me("NeExport"))
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("NeExport", value) Then Exit Property
            Me("NeExport") = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    Public Property Zrusen As Boolean
        Get
            Return CBool(Me("Zrusen"))
        End Get
        Set(value As Boolean)
            ' ZrusMe sets this to True and then saves. SaveMe and SmiBytZrusen both branch on this
            ' value.
            If Not MenimHodnotuPropertky("Zrusen", value) Then Exit Property
            Me("Zrusen") = value
        End Set
    End Property

#Region " TranslateColumnNameToProperty "
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Maps a column name to the names of the properties that read it. Foreign key columns map
        ' to their navigation properties; for example, IDFirmy gives {"Firma"}.
        Select Case ColumnName
            Case "IDDokladyDobropisovany"
                Return New String() {"DokladDobropisovany"}
            Case "IDDokladyPlatba"
                Return New String() {"DokladPlatba"}
            Case "IDDokladyProKoho"
                Return New String() {"DokladProKoho"}
            Case "IDFirmy"
                Return New String() {"Firma"}
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDkTypyDokladu"
                ' The type column feeds two properties, because TypyDokladuPopis is derived from
                ' IDkTypyDokladu.
                Return New String() {"IDkTypyDokladu", "TypyDokladuPopis"}
            Case "IDObjednavky"
                Return New String() {"Objednavka"}
            Case "IDUzivateleVystavil"
                Return New String() {"UzivatelVystavil"}
        End Select
        ' Any column not listed, for example Zrusen, maps to a property of the same name.
        Return New String() {ColumnName}
    End Function
#End Region 'TranslateColumnNameToProperty

#Region "ProtectedProperties"
    ''' <summary>
    ''' These are lazy caches. Each one is filled on the first read of PolozkyDokladu,
    ''' RekapitulaceDPH, PolozkyUbytovani, SluzbyUbytovani or Hoste, and the same list is returned
    ''' afterwards.
    ''' </summary>
    Private mPolozkyDokladu As List(Of PolozkaDokladu)
    Private mRekapDPH As List(Of PolozkaRekapitulaceDPH)
    Private mPolozkyUbytovani As List(Of PolozkaUbytovani)
    Private mSluzbyUbytovani As List(Of SluzbaUbytovani)
    Private mHoste As List(Of String)
#End Region 'ProtectedProperties

#Region "IObjektProSablonu"

    Public ReadOnly Property InfoProvozovatele As clsProvozovatelInfo
        Get
            ' The value comes from clsProvozovatelInfo.DejJedinacka and does not depend on any
            ' column of this document.
            Return clsProvozovatelInfo.DejJedinacka
        End Get
    End Property

    ''' <summary>
    ''' Builds the multi-line customer block. A non-empty DokladProKoho.ProKoho wins outright.
    ''' Otherwise a Firma is used, and a Klient only when there is no Firma. If there is neither,
    ''' the result is an empty string.
    ''' </summary>
    Public ReadOnly Property Odberatel As String
        Get
            Dim RetVal As New System.Text.StringBuilder
            If Me.DokladProKoho IsNot Nothing AndAlso Me.DokladProKoho.ProKoho <> "" Then
                RetVal.AppendLine(Me.DokladProKoho.ProKoho)
            Else
                If Me.Firma IsNot Nothing Then
                    With Me.Firma
                        RetVal.AppendLine(.Nazev)
                        ' The invoicing address takes precedence; the seat address is used only
                        ' when AdresaFaktur is Nothing. If both are missing, only the name line
                        ' and the IČ/DIČ line are written.
                        If .AdresaFaktur IsNot Nothing Then
                            RetVal.AppendLine(.AdresaFaktur.Ulice)
                            ' The postcode is appended without a line break so the city follows on
                            ' the same line. For example, with a PSC but no Obec, the line reads
                            ' the formatted postcode, a space and then the line end written by
                            ' AppendLine().
                            If .AdresaFaktur.PSC IsNot Nothing Then RetVal.Append(.AdresaFaktur.PSC.PSCSFormatem & " ")
                            If .AdresaFaktur.Obec IsNot Nothing Then
                                RetVal.AppendLine(.AdresaFaktur.Obec.Mesto)
                            Else
                                RetVal.AppendLine()
                            End If
                            ' The country line needs both Obec and its Stat. An address with a
                            ' city but no state ends after the city line.
                            If .AdresaFaktur.Obec IsNot Nothing AndAlso .AdresaFaktur.Obec.Stat IsNot Nothing Then RetVal.AppendLine(.AdresaFaktur.Obec.Stat.Nazev)
                        ElseIf .AdresaSidlo IsNot Nothing Then
                            RetVal.AppendLine(.AdresaSidlo.Ulice)
                            If .AdresaSidlo.PSC IsNot Nothing Then RetVal.Append(.AdresaSidlo.PSC.PSCSFormatem & " ")
                            If .AdresaSidlo.Obec IsNot Nothing Then
                                RetVal.AppendLine(.AdresaSidlo.Obec.Mesto)
                            Else
                                RetVal.AppendLine()
                            End If
                            If .AdresaSidlo.Obec IsNot Nothing AndAlso .AdresaSidlo.Obec.Stat IsNot Nothing Then RetVal.AppendLine(.AdresaSidlo.Obec.Stat.Nazev)
                        End If
                        ' This line is always written for a company, even when IC or DIC is empty.
                        ' In that case the labels still appear, with nothing after them.
                        RetVal.AppendLine("IČ: " & .IC & " DIČ: " & .DIC)
                    End With
                ElseIf Me.Klient IsNot Nothing Then
                    With Me.Klient
                        ' For a client no tax identifiers are written. The block is the full name
                        ' followed by the optional address lines.
                        RetVal.AppendLine(.CeleJmeno)

                        If .Adresa IsNot Nothing Then
                            RetVal.AppendLine(.Adresa.Ulice)
                            If .Adresa.PSC IsNot Nothing Then RetVal.Append(.Adresa.PSC.PSCSFormatem & " ")
                            If .Adresa.Obec IsNot Nothing Then
                                RetVal.AppendLine(.Adresa.Obec.Mesto)
                            Else
                                RetVal.AppendLine()
                            End If
                            If .Adresa.Obec IsNot Nothing AndAlso .Adresa.Obec.Stat IsNot Nothing Then RetVal.AppendLine(.Adresa.Obec.Stat.Nazev)
                        End If
                    End With
                End If
            End If
            Return RetVal.ToString
        End Get
    End Property

    Public ReadOnly Property Prijemce As String
        Get
            ' The priority here is the reverse of Odberatel: Klient is checked before Firma. Line
            ' breaks in the client's name become spaces so the recipient fits on one line.
            If Klient IsNot Nothing Then
                Return Klient.CeleJmeno.Replace(ControlChars.NewLine, " ")
            ElseIf Firma IsNot Nothing Then
                Return Firma.NazevBezEnteru
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ESID As String
        Get
            ' ESID uses the same Klient-before-Firma order as Prijemce and falls back to an empty
            ' string.
            If Klient IsNot Nothing Then
                Return Klient.ESID
            ElseIf Firma IsNot Nothing Then
                Return Firma.ESID
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property CelkemSDPHSMenou As String
        Get
            ' This uses the ConvMoney default constructor. The item nodes below use the explicit
            ' "# ### ##0.00" pattern instead, so totals and item amounts can be formatted
            ' differently.
            Dim c As New ConvMoney
            Return c.Convert(CelkemSDPH)
        End Get
    End Property

    Public ReadOnly Property DatumVystaveniBezCasu As String
        Get
            ' The format is a two-digit day and month plus a four-digit year, separated by dots,
            ' with the time part dropped. The tree builders use the same pattern for dates.
            Return DatumVystaveni.ToString("dd.MM.yyyy")
        End Get
    End Property

    Public ReadOnly Property Polozky As Integer
        Get
            ' Polozky and the six properties after it share their names with the path segments
            ' that ZpracujCestu handles, such as clsDoklad/Polozky. They return ID only so that
            ' the path resolves to a value; the real content is produced by the matching Zpracuj
            ' method.
            Return ID 'Jen něco, aby se nemuselo testovat na null
        End Get
    End Property

    Public ReadOnly Property PolozkyBezDPH As Integer
        Get
            Return ID 'Jen něco, aby se nemuselo testovat na null
        End Get
    End Property

    Public ReadOnly Property RekapDPH As Integer
        Get
            Return ID 'Jen něco, aby se nemuselo testovat na null
        End Get
    End Property

    Public ReadOnly Property Aviza As Integer
        Get
            Return ID 'Jen něco, aby se nemuselo testovat na null
        End Get
    End Property

    Public ReadOnly Property UbytovaniSeznam As Integer
        Get
            Return ID 'Jen něco, aby se nemuselo testovat na null
        End Get
    End Property

    Public ReadOnly Property SluzbySeznam As Integer
        Get
            Return ID 'Jen něco, aby se nemuselo testovat na null
        End Get
    End Property

    Public ReadOnly Property SeznamHostu As Integer
        Get
            Return ID 'Jen něco, aby se nemuselo testovat na null
        End Get
    End Property

    ''' <summary>
    ''' Answers clsDoklad/Polozky. It writes one PolozkaDokladu node per item, each carrying the
    ''' description, count, net and gross unit prices, the rate with a percent sign, and the gross
    ''' line total.
    ''' </summary>
    Private Function ZpracujPolozkyDokladu(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Const NazevObjektu As String = "clsDoklad"
        Const NazevKolekce As String = "Polozky"

        Try
            ' This is find-or-create. Every tree builder in this class reuses one child named
            ' clsDoklad under Uzel, so SingleOrDefault never sees more than one when the tree is
            ' built only through these methods.
            Dim RodicKolekce As clsUzelDatProSablonu = Uzel.Potomci.SingleOrDefault(Function(T) T.NazevParametru = NazevObjektu)
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu(NazevObjektu)
                Uzel.Potomci.Add(RodicKolekce)
            End If

            'Vlastní kolekce s označením v Tisk="True", aby se nemusela testovat NULL
            RodicKolekce.Potomci.Add(New clsUzelDatProSablonu(NazevKolekce, "True"))

            'Naplnění kolekce položkami
            Dim CM As New ConvMoney("# ### ##0.00")
            ' Item nodes are added to RodicKolekce next to the "Polozky" marker, not beneath it. A
            ' template therefore finds the marker and the items as siblings.
            For Each Polozka In Me.PolozkyDokladu
                'Vytvoření objektu pro položku z kolekce
                Dim KRodic As New clsUzelDatProSablonu("PolozkaDokladu")
                RodicKolekce.Potomci.Add(KRodic)
                'Naplnění položky daty
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Popis", Polozka.Popis.Popis))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Pocet", CStr(Polozka.Pocet)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("JednotkovaCenaBezDPH", CM.Convert(Polozka.JednotkovaCenaBezDPH)))
                ' SazbaDPH is a nullable Byte. The rate is turned into text and a percent sign is
                ' appended.
                KRodic.Potomci.Add(New clsUzelDatProSablonu("SazbaDPH", CStr(Polozka.SazbaDPH) & "%"))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("JednotkovaCenaSDPH", CM.Convert(Polozka.JednotkovaCenaSDPH)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("CelkemSDPH", CM.Convert(Polozka.CelkemSDPH)))
            Next

            Return True
        Catch ex As Exception
            ' Any failure in this method is replaced by a new Exception that carries only this
            ' fixed message. Callers see the message but not the original exception.
            Throw New Exception("Chyba při vytváření stromu PolozkyDokladu")
        End Try
    End Function

    ''' <summary>
    ''' Answers clsDoklad/PolozkyBezDPH. The structure is the same as ZpracujPolozkyDokladu, and the
    ''' marker is still named "Polozky", but each item node is PolozkaDokladuBezDPH with only net
    ''' values and the net line total.
    ''' </summary>
    Private Function ZpracujPolozkyDokladuBezDPH(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Const NazevObjektu As String = "clsDoklad"
        Const NazevKolekce As String = "Polozky"

        Try
            Dim RodicKolekce As clsUzelDatProSablonu = Uzel.Potomci.SingleOrDefault(Function(T) T.NazevParametru = NazevObjektu)
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu(NazevObjektu)
                Uzel.Potomci.Add(RodicKolekce)
            End If

            'Vlastní kolekce s označením v Tisk="True", aby se nemusela testovat NULL
            RodicKolekce.Potomci.Add(New clsUzelDatProSablonu(NazevKolekce, "True"))

            'Naplnění kolekce položkami
            Dim CM As New ConvMoney("# ### ##0.00")
            For Each Polozka In Me.PolozkyDokladu
                'Vytvoření objektu pro položku z kolekce
                Dim KRodic As New clsUzelDatProSablonu("PolozkaDokladuBezDPH")
                RodicKolekce.Potomci.Add(KRodic)
                'Naplnění položky daty
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Popis", Polozka.Popis.Popis))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Pocet", CStr(Polozka.Pocet)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("JednotkovaCenaBezDPH", CM.Convert(Polozka.JednotkovaCenaBezDPH)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("CelkemBezDPH", CM.Convert(Polozka.CelkemBezDPH)))
            Next

            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu PolozkyDokladu")
        End Try
    End Function

    ''' <summary>
    ''' Answers clsDoklad/RekapDPH with one PolozkaRekapDPH node per VAT rate row. For example, a
    ''' row with Celkem 1210 and ZakladDPH 1000 gives DPH 210 and CenaVcetneDPH 1210, each formatted
    ''' with the same pattern.
    ''' </summary>
    Private Function ZpracujRekapDPH(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Const NazevObjektu = "clsDoklad"
        Const NazevKolekce = "RekapDPH"

        Try
            Dim RodicKolekce As clsUzelDatProSablonu = Uzel.Potomci.SingleOrDefault(Function(T) T.NazevParametru = NazevObjektu)
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu(NazevObjektu)
                Uzel.Potomci.Add(RodicKolekce)
            End If

            'Vlastní kolekce s označením v Tisk="True", aby se nemusela testovat NULL
            RodicKolekce.Potomci.Add(New clsUzelDatProSablonu(NazevKolekce, "True"))

            'Naplnění kolekce položkami
            Dim cm As New ConvMoney("# ### ##0.00")
            For Each Polozka In Me.RekapitulaceDPH
                'Vytvoření objektu pro položku z kolekce
                Dim KRodic As New clsUzelDatProSablonu("PolozkaRekapDPH")
                RodicKolekce.Potomci.Add(KRodic)
                'Naplnění položky daty
                KRodic.Potomci.Add(New clsUzelDatProSablonu("SazbaDPH", CStr(Polozka.SazbaDPH) & "%"))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("ZakladDPH", cm.Convert(Polozka.ZakladDPH)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("DPH", cm.Convert(Polozka.DPH)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("CenaVcetneDPH", cm.Convert(Polozka.CelkemSDPH)))
            Next

            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu RekapDPH")
        End Try
    End Function

    ''' <summary>
    ''' Answers clsDoklad/Aviza. When there are advices it lists each one, then a paid total, an
    ''' amount still to pay or to return, and a breakdown per VAT rate. Unlike the item builders, it
    ''' writes no "True" marker node.
    ''' </summary>
    Private Function ZpracujAviza(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Const NazevObjektu As String = "clsDoklad"
        Const NazevKolekce As String = "Aviza"

        Dim KRodic As clsUzelDatProSablonu

        Try
            Dim RodicKolekce As clsUzelDatProSablonu = Uzel.Potomci.SingleOrDefault(Function(T) T.NazevParametru = NazevObjektu)
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu(NazevObjektu)
                Uzel.Potomci.Add(RodicKolekce)
            End If

            ' AvizaDokladu queries colAviza on every call, so the result is held once here and
            ' used for both the count and the loop.
            Dim Aviza = Me.AvizaDokladu
            ' With no advices the method still creates the clsDoklad parent and returns True, but
            ' adds no Avizo, Uhrazeno or AvizoDan nodes.
            If Aviza.Count > 0 Then
                Dim Uhrazeno As Decimal = 0

                For Each Avizo In Aviza
                    ' Uhrazeno is the running sum of every advice amount, and the later comparison
                    ' with CelkemSDPH uses it.
                    Uhrazeno += Avizo.Castka
                    'Vytvoření objektu pro položku z kolekce
                    KRodic = New clsUzelDatProSablonu("Avizo")
                    RodicKolekce.Potomci.Add(KRodic)
                    'Naplnění položky daty
                    KRodic.Potomci.Add(New clsUzelDatProSablonu("Datum", Avizo.Datum.ToString("dd.MM.yyyy")))
                    KRodic.Potomci.Add(New clsUzelDatProSablonu("Castka", Avizo.Castka.ToString("0.00")))
                    ' The DokladNaPrijatouPlatbu child is added only when the advice has a
                    ' document for the received payment. Templates must cope with nodes that lack
                    ' it.
                    If Avizo.DokladNaPlatbu IsNot Nothing Then KRodic.Potomci.Add(New clsUzelDatProSablonu("DokladNaPrijatouPlatbu", Avizo.DokladNaPlatbu.CisloDokladu))
                Next

                RodicKolekce.Potomci.Add(New clsUzelDatProSablonu("Uhrazeno", Uhrazeno.ToString("0.00")))
                ' Exactly one of Uhradit or Vratit is written. For example, with CelkemSDPH 1000
                ' and advices of 300 and 500, Uhrazeno is 800.00 and Uhradit is 200.00. If the
                ' advices totalled 1200, Vratit would be 200.00. An exact match gives Uhradit
                ' 0.00.
                If Me.CelkemSDPH - Uhrazeno >= 0 Then
                    RodicKolekce.Potomci.Add(New clsUzelDatProSablonu("Uhradit", (Me.CelkemSDPH - Uhrazeno).ToString("0.00")))
                Else
                    RodicKolekce.Potomci.Add(New clsUzelDatProSablonu("Vratit", (Uhrazeno - Me.CelkemSDPH).ToString("0.00")))
                End If

                ' One AvizoDan node is written per entry returned by colDokladySazbyDph.DejSazby
                ' for this document, with the rate, net and gross amounts in "0.00" format.
                For Each d In colDokladySazbyDph.DejSazby(Me)
                    KRodic = New clsUzelDatProSablonu("AvizoDan")
                    RodicKolekce.Potomci.Add(KRodic)
                    KRodic.Potomci.Add(New clsUzelDatProSablonu("Sazba", CStr(d.SazbaDPH) & "%"))
                    KRodic.Potomci.Add(New clsUzelDatProSablonu("CastkaBezDPH", d.BezDPH.ToString("0.00")))
                    KRodic.Potomci.Add(New clsUzelDatProSablonu("CastkaSDPH", d.SDPH.ToString("0.00")))
                Next
            End If

            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu Aviza")
        End Try
    End Function

    ''' <summary>
    ''' Answers clsDoklad/DokladPlatba. It writes one DokladPlatba node with the linked payment
    ''' document's number, gross total and type description.
    ''' </summary>
    Private Function ZpracujDokladPlatba(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Const NazevObjektu As String = "clsDoklad"
        Const NazevKolekce As String = "DokladPlatba"

        Try
            ' The False return comes before the find-or-create step. A document with no linked
            ' payment document therefore leaves the tree completely unchanged.
            If Me.DokladPlatba Is Nothing Then Return False

            Dim RodicKolekce As clsUzelDatProSablonu = Uzel.Potomci.SingleOrDefault(Function(T) T.NazevParametru = NazevObjektu)
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu(NazevObjektu)
                Uzel.Potomci.Add(RodicKolekce)
            End If

            'Vytvoření objektu pro položku z kolekce
            Dim KRodic As New clsUzelDatProSablonu(NazevKolekce)
            RodicKolekce.Potomci.Add(KRodic)
            'Naplnění položky daty
            KRodic.Potomci.Add(New clsUzelDatProSablonu("CisloDokladu", Me.DokladPlatba.CisloDokladu))
            Dim cm As New ConvMoney
            ' Nabito uses the default ConvMoney format, like CelkemSDPHSMenou, rather than the
            ' item pattern.
            KRodic.Potomci.Add(New clsUzelDatProSablonu("Nabito", cm.Convert(Me.DokladPlatba.CelkemSDPH)))
            KRodic.Potomci.Add(New clsUzelDatProSablonu("TypyDokladuPopis", Me.DokladPlatba.TypyDokladuPopis))

            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu Platby")
        End Try
    End Function


    ''' <summary>
    ''' Answers clsDoklad/SeznamHostu. It writes one JmenoHosta node per name in Hoste, each holding
    ''' a CeleJmeno child.
    ''' </summary>
    Private Function ZpracujSeznamHostu(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Dim RodicKolekce As clsUzelDatProSablonu

        Try
            RodicKolekce = Uzel.Potomci.SingleOrDefault(Function(f) f.NazevParametru = "clsDoklad")
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu("clsDoklad")
                Uzel.Potomci.Add(RodicKolekce)
            End If

            ' Unlike the other list markers, this node is created with only a name and no "True"
            ' value.
            RodicKolekce.Potomci.Add(New clsUzelDatProSablonu("SeznamHostu"))

            For Each Host In Me.Hoste
                Dim KRodic As New clsUzelDatProSablonu("JmenoHosta")
                RodicKolekce.Potomci.Add(KRodic)
                KRodic.Potomci.Add(New clsUzelDatProSablonu("CeleJmeno", Host))
            Next

            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu SeznamHostu")
        End Try
    End Function


    ''' <summary>
    ''' Answers clsDoklad/UbytovaniSeznam. It writes one PolozkaUbytovani node per accommodation row
    ''' of the document's order.
    ''' </summary>
    Private Function ZpracujUbytovaniSeznam(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Try
            Dim RodicKolekce As clsUzelDatProSablonu = Uzel.Potomci.SingleOrDefault(Function(T) T.NazevParametru = "clsDoklad")
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu("clsDoklad")
                Uzel.Potomci.Add(RodicKolekce)
            End If
            RodicKolekce.Potomci.Add(New clsUzelDatProSablonu("UbytovaniSeznam", "True"))

            Dim CM As New ConvMoney("# ### ##0.00")
            For Each Polozka In Me.PolozkyUbytovani
                Dim KRodic As New clsUzelDatProSablonu("PolozkaUbytovani")
                RodicKolekce.Potomci.Add(KRodic)
                KRodic.Potomci.Add(New clsUzelDatProSablonu("TypPokoje", Polozka.TypPokoje))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("TypOsoby", Polozka.TypOsoby))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("PocetPokoju", CStr(Polozka.PocetPokoju)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("PocetOsob", CStr(Polozka.PocetOsob)))
                ' A missing start date, end date or price becomes an empty string instead of
                ' failing, so rows with gaps can still be printed.
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Zacatek", If(Polozka.Zacatek.HasValue, Polozka.Zacatek.Value.ToString("dd.MM.yyyy"), "")))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Konec", If(Polozka.Konec.HasValue, Polozka.Konec.Value.ToString("dd.MM.yyyy"), "")))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Cena", If(Polozka.Cena.HasValue, CM.Convert(Polozka.Cena.Value), "")))
            Next
            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu UbytovaniSeznam")
        End Try
    End Function

    ''' <summary>
    ''' Answers clsDoklad/SluzbySeznam. Sluzba.Cena already turns a missing price into 0, so every
    ''' service node gets a formatted price.
    ''' </summary>
    Private Function ZpracujSluzbySeznam(ByRef Uzel As clsUzelDatProSablonu) As Boolean
        Try
            Dim RodicKolekce As clsUzelDatProSablonu = Uzel.Potomci.SingleOrDefault(Function(T) T.NazevParametru = "clsDoklad")
            If RodicKolekce Is Nothing Then
                RodicKolekce = New clsUzelDatProSablonu("clsDoklad")
                Uzel.Potomci.Add(RodicKolekce)
            End If
            RodicKolekce.Potomci.Add(New clsUzelDatProSablonu("SluzbySeznam", "True"))

            Dim CM As New ConvMoney("# ### ##0.00")
            For Each Sluzba In Me.SluzbyUbytovani
                Dim KRodic As New clsUzelDatProSablonu("SluzbaUbytovani")
                RodicKolekce.Potomci.Add(KRodic)
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Nazev", Sluzba.Nazev))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Pocet", CStr(Sluzba.Pocet)))
                KRodic.Potomci.Add(New clsUzelDatProSablonu("Cena", CM.Convert(Sluzba.Cena)))
            Next
            Return True
        Catch ex As Exception
            Throw New Exception("Chyba při vytváření stromu SluzbySeznam")
        End Try
    End Function

    ''' <summary>
    ''' Dispatches a template path to its builder. The helpers return True once they have built
    ''' their part; ZpracujDokladPlatba returns False when the document has no payment document.
    ''' DalsiParametry does not take part in the choice.
    ''' </summary>
    Public Function ZpracujCestu(Cesta As String, ByRef Uzel As clsUzelDatProSablonu, DalsiParametry As Object) As Boolean Implements IObjektProSablonu.ZpracujCestu
        Select Case Cesta

            Case "clsDoklad/Polozky"
                Return Me.ZpracujPolozkyDokladu(Uzel)

            Case "clsDoklad/PolozkyBezDPH"
                Return Me.ZpracujPolozkyDokladuBezDPH(Uzel)

            Case "clsDoklad/RekapDPH"
                Return Me.ZpracujRekapDPH(Uzel)

            Case "clsDoklad/Aviza"
                Return Me.ZpracujAviza(Uzel)

            Case "clsDoklad/DokladPlatba"
                Return Me.ZpracujDokladPlatba(Uzel)

            Case "clsDoklad/UbytovaniSeznam"
                Return Me.ZpracujUbytovaniSeznam(Uzel)

            Case "clsDoklad/SluzbySeznam"
                Return Me.ZpracujSluzbySeznam(Uzel)

            Case "clsDoklad/SeznamHostu"
                Return ZpracujSeznamHostu(Uzel)

            Case Else
                ' Unknown paths return False without touching Uzel.
                Return False
        End Select
    End Function
#End Region 'IObjektProSablonu

    '   VytvorDD ****************************************************************************************************
    Public Shared Function VytvorDD(Klient As clsKlient, DatumOd As Date, DatumDo As Date) As clsDoklad
        ' Every VytvorDD overload creates the DanovyDokladVPredpisu type. The other creation
        ' methods set their own type in ParametryDokladu.
        Dim Par As New SystemDB.ParametryDokladu
        Par.TypDokladu = TypyDokladu.DanovyDokladVPredpisu
        ' SystemDB.VytvorDDKlienta creates the row and returns its ID. When it returns no ID, this
        ' method returns Nothing and neither the collections nor the letter are touched.
        Dim DokladID As Integer? = SystemDB.VytvorDDKlienta(Par, Klient, DatumOd, DatumDo)

        If DokladID Then
            ' The new document is first fetched through colDoklady. Receivables already loaded for
            ' it are then refreshed, and only then is the letter built, so the letter is generated
            ' with the receivables refreshed.
            Dim NovyDoklad As clsDoklad = colDoklady.GetItem(DokladID)
            colPohledavky.ObnovNactenePohledavkyKDokladu(NovyDoklad)
            NovyDoklad.VlozDopis()
            Return NovyDoklad
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function VytvorDD(Klient As clsKlient, IDPohledavky As List(Of Guid), Platba As clsPlatba, ProKoho As String) As clsDoklad
        Dim Par As New SystemDB.ParametryDokladu
        Par.TypDokladu = TypyDokladu.DanovyDokladVPredpisu
        ' This overload takes explicit receivable IDs, a payment and an optional ProKoho text
        ' instead of a date range.
        Dim DokladID As Integer? = SystemDB.VytvorDDKlienta(Par, Klient, IDPohledavky, Platba, ProKoho)

        If DokladID Then
            Dim NovyDoklad As clsDoklad = colDoklady.GetItem(DokladID)
            colPohledavky.ObnovNactenePohledavkyKDokladu(NovyDoklad)
            ' Only Nothing selects the default letter. An empty string goes to VlozDopis(ProKoho),
            ' whereas NastavProKoho tests for an empty string instead.
            If ProKoho Is Nothing Then
                NovyDoklad.VlozDopis()
            Else
                NovyDoklad.VlozDopis(ProKoho)
            End If
            Return NovyDoklad
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function VytvorFakturu(Objednavka As clsObjednavka, DuzpOd As Date, DuzpDo As Date, RozdelitAviza As Boolean) As clsDoklad
        ' A regular invoice is the Faktura case of VystavDokladKObjednavce, with the same DUZP
        ' range and advice-splitting flag.
        Return VystavDokladKObjednavce(Objednavka, DuzpOd, DuzpDo, TypyDokladu.Faktura, RozdelitAviza)
    End Function

    Public Shared Function VytvorDD(Klient As clsKlient) As clsDoklad
        ' Calls the date-range overload with a fixed, very wide range, so the client's whole
        ' history is covered.
        Return VytvorDD(Klient, #1/1/2000#, #1/1/2100#)
    End Function

    Public Sub ZaplatMeHotove()
        ' Only documents of type Faktura can be paid in cash here; for any other type the method
        ' returns without doing anything.
        If IDkTypyDokladu <> TypyDokladu.Faktura Then Exit Sub

        Dim Platce As clsKlient = Nothing
        If Not IsNothing(Klient) Then
            Platce = Klient
        ElseIf Not IsNothing(Firma) Then
            ' For a company invoice the payer is the client record linked to that company. If none
            ' exists, the next block creates one from the company data.
            Platce = colKlienti.DejKlientaFirma(Me.Firma)
            If IsNothing(Platce) Then
                ' The new client stores IC in RC, the company name in Prijmeni and DIC in OP. It
                ' is saved before the payment dialog, so the dialog receives a real ID.
                Platce = colKlienti.GetNewItem
                Platce.RC = Me.Firma.IC
                Platce.Prijmeni = Me.Firma.Nazev
                Platce.Pohlavi = "M" 'Protože p. ... a s. ... a firmy jsou registrovány jako muži
                Platce.OP = Me.Firma.DIC
                Platce.IDkStavyStudia = StavyStudia.Neznamy
                Platce.PovolitVraceniPreplatkuNaUcet = True
                Platce.SaveMe()
            End If
        End If

        If Platce IsNot Nothing Then
            'Uložení platby a přiřazení platby k vytvářenému dokladu
            Dim R As GarmeNixDialog = clsJadroISKAM.GetJadro.ZobrazOkno( _
                clsISKAMURL.AddURL("Jadro", "Nabit") _
                .AddValue("ID", Platce.ID) _
                .AddValue("Castka", CStr(Me.CelkemSDPH)), True)

            ' The payment is recorded only when a dialog came back, it has a DialogResult, and
            ' that result is True. Cancelling or closing the window leaves the invoice unpaid.
            If R IsNot Nothing AndAlso R.DialogResult IsNot Nothing AndAlso CBool(R.DialogResult) Then
                ' SystemDB.ZaplatFakturuHotove returns the Guid of the new payment, or Nothing, in
                ' which case no receipt document is created.
                Dim IDPlatby As Guid? = SystemDB.ZaplatFakturuHotove(Platce, Me)
                If IDPlatby IsNot Nothing Then
                    Dim P As clsPlatba = colPlatby.GetItem(CType(IDPlatby, Guid))
                    Dim PrijmovyDoklad As clsDoklad = VytvorPrijmovyPokladniDoklad(P)

                    ' The receipt is printed before it is saved. Its SaveMe then rebuilds the
                    ' letter, because a new receipt is not cancelled.
                    PrijmovyDoklad.Tisk()

                    PrijmovyDoklad.SaveMe()
                End If
            End If
        End If
    End Sub

    Public Shared Function VystavDokladKObjednavce(Objednavka As clsObjednavka, DuzpOd As Date, DuzpDo As Date, TypDokladu As TypyDokladu, RozdelitAviza As Boolean) As clsDoklad
        ' Only DokladOPouziti, Faktura and Vnitrofaktura are accepted. Any other type, for example
        ' PrijmovyPokladniDoklad, throws ArgumentException before anything is written.
        If Not {TypyDokladu.DokladOPouziti, TypyDokladu.Faktura, TypyDokladu.Vnitrofaktura}.Contains(TypDokladu) Then
            Throw New ArgumentException("Obsahuje neplatný parametr dokladu.", "TypDokladu")
        End If

        Dim Par As New SystemDB.ParametryDokladu
        Par.TypDokladu = TypDokladu

        ' RozdelitAviza is passed unchanged to SystemDB.VytvorFakturuKObjednavce together with the
        ' DUZP range.
        Dim DokladID As Integer? = SystemDB.VytvorFakturuKObjednavce(Par, Objednavka, DuzpOd, DuzpDo, RozdelitAviza)

        If DokladID Then
            Dim NovyDoklad As clsDoklad = colDoklady.GetItem(DokladID)
            colPohledavky.ObnovNactenePohledavkyKDokladu(NovyDoklad)
            NovyDoklad.VlozDopis()
            Return NovyDoklad
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function VytvorDokladNaPrijatouPlatbu(Avizo As clsAvizo) As clsDoklad
        ' This overload always uses SazbyDPH.Zakladni; the overload below lets the caller choose
        ' the rate.
        Return SystemDB.VystavDokladNaPrijatouPlatbu(Avizo, SazbyDPH.Zakladni) '   <---------------------------------------------- Pozor na vnitrní pevně danou hodnotu
    End Function

    Public Shared Function VytvorDokladNaPrijatouPlatbu(Avizo As clsAvizo, SazbaDPH As SazbyDPH) As clsDoklad
        Return SystemDB.VystavDokladNaPrijatouPlatbu(Avizo, SazbaDPH)
    End Function

    Public Shared Function VytvorZalohovouFakturu(Objednavka As clsObjednavka, Castka As Decimal) As clsDoklad
        Dim Doklad As clsDoklad
        ' An advance invoice is issued at SazbyDPH.Snizena. SystemDB returns the finished object,
        ' so there is no ID lookup or receivable refresh, only the letter.
        Doklad = SystemDB.VystavDokladNaZalohovuFakturu(Objednavka, Castka, SazbyDPH.Snizena)
        Doklad.VlozDopis()
        Return Doklad
    End Function

    Public Shared Function VytvorPrijmovyPokladniDoklad(Platba As clsPlatba) As clsDoklad
        Dim Par As New SystemDB.ParametryDokladu
        Par.TypDokladu = TypyDokladu.PrijmovyPokladniDoklad
        ' No letter is built here. It is created later, on the first read of Dopis or on Tisk, for
        ' example in ZaplatMeHotove.
        Dim DokladID As Integer? = SystemDB.VytvorPrijmovyPokladniDoklad(Par, Platba)
        If DokladID Then
            Dim NovyDoklad As clsDoklad = colDoklady.GetItem(DokladID)
            ' A colPlatby is constructed for the new document; the object is not used afterwards.
            Dim P As New colPlatby(NovyDoklad)
            Return NovyDoklad
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function VytvorPotvrzeniKPlatbeKartou(Platba As clsPlatba) As clsDoklad
        ' Looks for the template for the normal printer first and falls back to the character
        ' printer template.
        Dim SablonaPotvrzeni As clsDopisSablona = colDopisySablony.DejSablonuDokladu(TypyDokladu.PotvrzeniKPlatbeKartou, False)
        If SablonaPotvrzeni Is Nothing Then SablonaPotvrzeni = colDopisySablony.DejSablonuDokladu(TypyDokladu.PotvrzeniKPlatbeKartou, True)
        ' When the template asks for zero or fewer copies, no confirmation document is created in
        ' the database at all and Nothing is returned.
        If SablonaPotvrzeni.PocetVytisku <= 0 Then Return Nothing

        Dim Par As New SystemDB.ParametryDokladu
        Par.TypDokladu = TypyDokladu.PotvrzeniKPlatbeKartou
        Dim DokladID As Integer? = SystemDB.VytvorPotvrzeniKPlatbeKartou(Par, Platba)
        If DokladID Then
            Dim NovyDoklad As clsDoklad = colDoklady.GetItem(DokladID)
            Dim P As New colPlatby(NovyDoklad)
            Return NovyDoklad
        Else
            Return Nothing
        End If
    End Function

    Private Function TisknoutNaZnakove() As Boolean
        ' The global parameter for receipt printers must be on; otherwise the character printer is
        ' never chosen.
        If Not clsParametr.Jadro.PouzivatUctenkoveTiskarny.Hodnota Then Return False

        Dim RetVal As Boolean = False
        Dim T As clsTerminal = clsJadroISKAM.GetJadro.Terminal
        ' A terminal that has only a receipt printer uses it for every document type.
        If T.PouzeUctenkovaTiskarna Then
            RetVal = True
        Else
            ' Otherwise the character printer is chosen only if this computer has one and the
            ' document is one of these five types. For example, a Faktura on such a computer still
            ' prints normally.
            If clsComputer.ThisComputer.ZnakovaTiskarna IsNot Nothing Then RetVal = {TypyDokladu.PrijmovyPokladniDoklad, TypyDokladu.VydajovyPokladniDoklad, TypyDokladu.PotvrzeniKPlatbeKartou, TypyDokladu.DanovyDokladVPredpisu, TypyDokladu.Vratka}.Contains(IDkTypyDokladu)
        End If
        Return RetVal
    End Function

    Public Sub Tisk()
        Try
            ' Reading Dopis can already call VlozDopis, when IDDopisy is empty, so this explicit
            ' call matters only when Dopis is still Nothing after that.
            If Me.Dopis Is Nothing Then VlozDopis()

            'Zjištění, jak bude tisk probíhat
            With Me.Dopis.DopisSablonaPouzita.DopisSablona
                ' The character printer flag and the copy count both come from the template the
                ' letter was generated from. Any failure is wrapped in exChybaPriTiskuDokladu with
                ' the original exception inside it.
                Tisk(.ZnakovaTiskarna, .PocetVytisku)
            End With
        Catch ex As Exception
            Throw New exChybaPriTiskuDokladu("Chyba při tisku dokladu", ex)
        End Try
    End Sub
    Public Sub Tisk(PocetKopii As Short)
        ' Unlike Tisk(), this overload does not create a missing letter; it silently prints
        ' nothing. Reading Dopis may still generate one as a side effect.
        If Me.Dopis Is Nothing Then Exit Sub

        '.... Zjištění, jak bude tisk probíhat ....
        With Me.Dopis.DopisSablonaPouzita.DopisSablona
            Dim ZnakovaTiskarna As Boolean = .ZnakovaTiskarna
            Dim MamZnakovou As Boolean = clsComputer.ThisComputer.ZnakovaTiskarna IsNot Nothing

            ' Both flags are already computed Booleans, so And, which evaluates both sides,
            ' behaves the same as AndAlso here.
            If ZnakovaTiskarna And MamZnakovou Then
                Tisk(True, PocetKopii)

            ElseIf ZnakovaTiskarna Then
                ' A character printer template on a computer without a character printer is
                ' printed as a flow document. The preview document is built once and printed
                ' PocetKopii times.
                Dim bb As System.Windows.Documents.FlowDocument = Me.Dopis.DejDopisProNahled
                For i = 1 To PocetKopii
                    clsZpracovaniDokumentu.Tiskni(bb)
                Next

            Else
                Tisk(False, PocetKopii)
            End If
        End With
    End Sub
    Public Sub Tisk(UctenkovaTiskarna As Boolean, PocetKopii As Short)
        If Me.Dopis Is Nothing Then VlozDopis()

        ' Without a character printer on this computer the receipt path is switched off, so
        ' PrintAndCut is never reached through a missing printer.
        If clsComputer.ThisComputer.ZnakovaTiskarna Is Nothing Then UctenkovaTiskarna = False

        If UctenkovaTiskarna Then
            ' The text for the character printer is built once outside the loop, with CrLf
            ' appended, and each copy is printed and cut separately.
            Dim PrintedDocument As String = clsDopis.DejTextProZnakovouTiskarnu(Me.Dopis.DejDopis) & ControlChars.CrLf

            'Cyklus podle toho, kolikrát se bude doklad tisknout
            For i = 1 To PocetKopii
                clsComputer.ThisComputer.ZnakovaTiskarna.PrintAndCut(PrintedDocument)
            Next
        Else
            'Cyklus podle toho, kolikrát se bude doklad tisknout
            For i = 1 To PocetKopii
                ' Each copy is a separate Tiskni call on the letter, which receives ToStringP as
                ' its second argument.
                Me.Dopis.Tiskni(False, ToStringP)
            Next
        End If
    End Sub

#Region "Dopis"
    Public ReadOnly Property Dopis() As clsDopis
        Get
            ' A document with a negative ID gets no letter, and no letter is generated for it.
            If ID < 0 Then Return Nothing

            ' Reading this property has a side effect: with no letter stored, it calls VlozDopis,
            ' which generates the letter and stores its ID, and only then looks it up.
            If Me("IDDopisy") Is Nothing Then VlozDopis()
            Return colDopisy.GetItem(CInt(Me("IDDopisy")))
        End Get
    End Property

    Public ReadOnly Property IDDopisy As Integer?
        Get
            ' Unlike Dopis, this only reports the stored key and never generates a letter.
            If Me("IDDopisy") Is Nothing Then Return Nothing Else Return CInt(Me("IDDopisy"))
        End Get
    End Property

    Public Sub NastavProKoho(ProKoho As String)
        ' ProKoho is stored through SystemDB, and the object is then reloaded so that
        ' DokladProKoho reflects the new value before the letter is rebuilt with it.
        SystemDB.VlozProKohoDoDokladu(Me, ProKoho)
        ReloadMeNasilne()
        If ProKoho <> "" Then
            VlozDopis(ProKoho)
        Else
            VlozDopis()
        End If
    End Sub

    Friend Sub VlozDopis()
        ' TisknoutNaZnakove decides which template kind is preferred for this document and this
        ' computer.
        Dim ZnakovaTiskarna As Boolean = TisknoutNaZnakove()
        Dim Sablona As clsDopisSablona = colDopisySablony.DejSablonuDokladu(Me.IDkTypyDokladu, ZnakovaTiskarna)

        ' A missing template, or one with empty text, falls back to the template for the other
        ' printer kind.
        If Sablona Is Nothing OrElse Sablona.Sablona = "" Then Sablona = colDopisySablony.DejSablonuDokladu(Me.IDkTypyDokladu, Not ZnakovaTiskarna)

        ' When neither kind has a template, the exception names the document type through
        ' TypyDokladuPopis.
        If Sablona Is Nothing Then Throw New ArgumentException("Není nastavena šablona dokladu pro " & TypyDokladuPopis & ".")

        '.... Načtení šablony a poskládání dokumentu ........................................................................................
        Dim NovyDopis As clsDopis
        ' The template data wraps this document and the template properties, so paths such as
        ' clsDoklad/Polozky reach ZpracujCestu on this object.
        NovyDopis = clsDopis.GenerujDopis(Sablona, New clsDataProSablonu(Sablona, Me, clsVlastnostiProSablony.DejVlastnostiSablony))

        If NovyDopis IsNot Nothing Then
            ' The letter is attached to the document through SystemDB, and PropertyChanged for
            ' Dopis lets bound views pick up the new letter. When GenerujDopis returns Nothing,
            ' the existing letter is kept.
            SystemDB.VlozDopisDoDokladu(Me, NovyDopis)
            Me.OnPropertyChanged("Dopis")
        End If
    End Sub

    Friend Sub VlozDopis(ProKoho As String)
        ' Like the overload without ProKoho, a missing or empty template falls back to the other
        ' printer kind, but there is no check for a missing template afterwards.
        Dim Sablona As clsDopisSablona = colDopisySablony.DejSablonuDokladu(Me.IDkTypyDokladu, TisknoutNaZnakove)
        If Sablona Is Nothing OrElse Sablona.Sablona = "" Then Sablona = colDopisySablony.DejSablonuDokladu(Me.IDkTypyDokladu, Not TisknoutNaZnakove())

        ' Here the document and the template properties go in as an object array, together with
        ' the ProKoho text, unlike the single object passed in the overload without ProKoho.
        Dim Data As New clsDataProSablonu(Sablona, New Object() {Me, clsVlastnostiProSablony.DejVlastnostiSablony}, ProKoho)

        Dim NovyDopis As clsDopis = clsDopis.GenerujDopis(Sablona, Data)

        If NovyDopis IsNot Nothing Then
            SystemDB.VlozDopisDoDokladu(Me, NovyDopis)
            Me.OnPropertyChanged("Dopis")
        End If
    End Sub
#End Region 'Dopis

#Region "SaveMe"
    Public Overrides Sub SaveMe()
        'Aby se stávající hodnota uložila do mRows je tu volána
        MyBase.SaveMe()

        If Not Zrusen Then
            ' A non-empty ProKoho on the linked DokladProKoho is carried into the regenerated
            ' letter. Otherwise the default letter is built, the same choice NastavProKoho makes.
            If Me.DokladProKoho IsNot Nothing AndAlso Me.DokladProKoho.ProKoho <> "" Then
                VlozDopis(Me.DokladProKoho.ProKoho)
            Else
                VlozDopis()
            End If
        Else
            ' For a cancelled document SystemDB removes its links and returns a DataSet. Table 0
            ' refreshes the shared receivables and table 1 the shared advices, so that order must
            ' match what SystemDB returns.
            Dim DS As DataSet = SystemDB.ZrusNavaznostiNaDoklad(Me)
            colPohledavky.RefreshSharedTable(DS.Tables(0))
            colAviza.RefreshSharedTable(DS.Tables(1))
        End If
    End Sub
#End Region 'SaveMe

#Region "ZrusMe"
    Public Overrides Sub ZrusMe()
        ' Setting Zrusen before SaveMe sends the save into the cancellation branch. If Zrusen is
        ' already True, the setter guard may skip the write, but SaveMe still runs.
        Zrusen = True
        SaveMe()
    End Sub
    Public ReadOnly Property SmiBytZrusen As Boolean
        Get
            ' AndAlso binds tighter than OrElse, so the result is False when a closing exists and
            ' DUZP is on or before its date, or when the document is exported, or when it is
            ' already cancelled. For example, DUZP after the current closing, not exported and not
            ' cancelled gives True.
            Return Not (colUzaverky.AktualniUzaverka IsNot Nothing AndAlso Me.DUZP <= colUzaverky.AktualniUzaverka.Datum OrElse Me.Exportovan OrElse Me.Zrusen)
        End Get
    End Property
#End Region

#Region "ToStringP"
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' With a document number the text is that number, " | " and Prijemce; without one it
            ' is just Prijemce. A cancelled document gets " - " and the text from Roos.GRS(36)
            ' appended. IIf evaluates both branches every time.
            Return IIf(String.IsNullOrEmpty(CisloDokladu), Prijemce, CisloDokladu & " | " & Prijemce) & IIf(Me.Zrusen, " - " & Roos.GRS(36), "")
        End Get
    End Property
#End Region 'ToStringP

#Region "PolozkyDokladu"
    Public ReadOnly Property PolozkyDokladu As List(Of PolozkaDokladu)
        Get
            ' Items are fetched once through SystemDB.DejPolozkyDokladu. A Nothing table leaves an
            ' empty list, which is then cached as well.
            If mPolozkyDokladu Is Nothing Then
                mPolozkyDokladu = New List(Of PolozkaDokladu)
                Dim DT As DataTable = SystemDB.DejPolozkyDokladu(Me)
                If DT IsNot Nothing Then
                    For Each DR As DataRow In DT.Rows
                        mPolozkyDokladu.Add(New PolozkaDokladu(DR))
                    Next
                End If
            End If
            Return mPolozkyDokladu
        End Get
    End Property
    ''' <summary>
    ''' Read-only wrapper around one item row. The net and tax values are nullable and propagate
    ''' Nothing when the net unit price is missing, while the gross values are always computed.
    ''' </summary>
    Public Class PolozkaDokladu
        Inherits DataRowBasedObject

        Friend Sub New(DR As DataRow)
            MyBase.New(DR)
        End Sub

        Public ReadOnly Property Popis As clsPopisPohledavky
            Get
                ' The description comes from colPopisyPohledavek by the IDPopisyPohledavek key.
                ' The tree builders read its Popis text.
                Return colPopisyPohledavek.GetItem(CInt(mRow("IDPopisyPohledavek")))
            End Get
        End Property

        Public ReadOnly Property Pocet As Integer
            Get
                Return CInt(mRow("Pocet"))
            End Get
        End Property

        Public ReadOnly Property SazbaDPH As Byte?
            Get
                If IsDBNull(mRow("SazbaDPH")) Then
                    Return Nothing
                Else
                    Return CType(mRow("SazbaDPH"), Byte?)
                End If
            End Get
        End Property

        Public ReadOnly Property JednotkovaCenaBezDPH As Decimal?
            Get
                If IsDBNull(mRow("JednBezDPH")) Then
                    Return Nothing
                Else
                    Return CType(mRow("JednBezDPH"), Decimal?)
                End If
            End Get
        End Property

        Public ReadOnly Property JednotkovaCenaSDPH As Decimal
            Get
                Return CDec(mRow("JednSDPH"))
            End Get
        End Property

        Public ReadOnly Property JednotkoveDPH As Decimal?
            Get
                ' The unit tax is the gross unit price minus the net unit price. For example,
                ' JednSDPH 121 and JednBezDPH 100 give 21.
                If JednotkovaCenaBezDPH IsNot Nothing Then
                    Return JednotkovaCenaSDPH - CDec(JednotkovaCenaBezDPH)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        '.... Hodnoty vypočtené ................................................................................................................
        Public ReadOnly Property CelkemBezDPH As Decimal?
            Get
                ' The net line total multiplies the count by the net unit price. With Pocet 3 and
                ' a net price of 100 it is 300; with no net price it is Nothing.
                If JednotkovaCenaBezDPH IsNot Nothing Then
                    Return CDec(Pocet) * CDec(JednotkovaCenaBezDPH)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property CelkemDPH As Decimal?
            Get
                ' The tax line total is the count times the unit tax. In the example it is 3 × 21
                ' = 63, and it is Nothing whenever JednotkoveDPH is.
                If JednotkoveDPH IsNot Nothing Then
                    Return CDec(Pocet) * CDec(JednotkoveDPH)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property CelkemSDPH As Decimal
            Get
                ' The gross line total needs no null check, because JednSDPH is always converted.
                ' In the example it is 3 × 121 = 363, which equals 300 + 63.
                Return CDec(Pocet) * JednotkovaCenaSDPH
            End Get
        End Property

    End Class
#End Region 'PolozkyDokladu

#Region "AvizaDokladu"
    Public Function AvizaDokladu() As colAviza
        ' This is not cached: every call asks colAviza again, so callers that need the list more
        ' than once should keep the result, as ZpracujAviza does.
        Return colAviza.DejAvizaDokladu(Me)
    End Function
#End Region

#Region "Commands"

#Region "ZrobrazDoklad"
    ReadOnly Property ZobrazDokladCommand As System.Windows.Input.ICommand
        Get
            ' A new command object is built on each read. It can run only for a document that is
            ' not new, and running it opens the Jadro/Doklad window with this ID. The object and
            ' the name IsNew are passed along with the test that reads IsNew.
            Return New clsGenericCommand( _
                    Function() Not Me.IsNew, _
                    Sub() clsJadroISKAM.GetJadro.ZobrazOkno(clsISKAMURL.AddURL("Jadro", "Doklad").AddValue("ID", CStr(Me.ID))), _
                    Me, "IsNew")
        End Get
    End Property
#End Region 'ZobrazDokladCommand

#End Region 'Commands

#Region "RekapitulaceDPH"
    Public ReadOnly Property RekapitulaceDPH As List(Of PolozkaRekapitulaceDPH)
        Get
            ' The VAT recap is loaded once through SystemDB.DejRekapitulaciDPH and cached in
            ' mRekapDPH, the same way as the items.
            If mRekapDPH Is Nothing Then
                mRekapDPH = New List(Of PolozkaRekapitulaceDPH)
                Dim DT As DataTable = SystemDB.DejRekapitulaciDPH(Me)
                If DT IsNot Nothing Then
                    For Each DR As DataRow In DT.Rows
                        mRekapDPH.Add(New PolozkaRekapitulaceDPH(DR))
                    Next
                End If
            End If
            Return mRekapDPH
        End Get
    End Property

    Public Class PolozkaRekapitulaceDPH
        Inherits DataRowBasedObject

        Friend Sub New(DR As DataRow)
            MyBase.New(DR)
        End Sub

        Public ReadOnly Property SazbaDPH As Integer?
            Get
                If IsDBNull(mRow("SazbaDPH")) Then
                    Return Nothing
                Else
                    Return CInt(mRow("SazbaDPH"))
                End If
            End Get
        End Property

        Public ReadOnly Property ZakladDPH As Decimal?
            Get
                If IsDBNull(mRow("ZakladDPH")) Then
                    Return Nothing
                Else
                    Return CDec(mRow("ZakladDPH"))
                End If
            End Get
        End Property

        Public ReadOnly Property DPH As Decimal?
            Get
                If ZakladDPH IsNot Nothing Then
                    ' Tax per rate is the total minus the base. For example, Celkem 1210 and
                    ' ZakladDPH 1000 give 210; a missing base gives Nothing.
                    Return CelkemSDPH - CDec(ZakladDPH)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property CelkemSDPH As Decimal
            Get
                Return CDec(mRow("Celkem"))
            End Get
        End Property

    End Class
#End Region 'RekapitulaceDPH


#Region "PolozkyUbytovani"
    Public ReadOnly Property PolozkyUbytovani As List(Of PolozkaUbytovani)
        Get
            If mPolozkyUbytovani Is Nothing Then
                mPolozkyUbytovani = New List(Of PolozkaUbytovani)
                ' Accommodation rows are loaded for the document's Objednavka, not for the
                ' document itself. Documents issued for the same order therefore list the same
                ' rows.
                Dim DT = SystemDB.DejUbytovaniObjednavky(Objednavka)
                If DT IsNot Nothing Then
                    For Each DR As DataRow In DT.Rows
                        mPolozkyUbytovani.Add(New PolozkaUbytovani(DR))
                    Next
                End If
            End If
            Return mPolozkyUbytovani
        End Get
    End Property

    ''' <summary>
    ''' Read-only wrapper around one accommodation row. Every column is nullable, and an empty text
    ''' column comes back as Nothing rather than an empty string.
    ''' </summary>
    Public Class PolozkaUbytovani
        Inherits DataRowBasedObject

        Friend Sub New(DR As DataRow)
            MyBase.New(DR)
        End Sub

        Public ReadOnly Property PocetOsob As Integer?
            Get
                If IsDBNull(mRow("PocetOsob")) Then
                    Return Nothing
                Else
                    Return CInt(mRow("PocetOsob"))
                End If
            End Get
        End Property

        Public ReadOnly Property PocetPokoju As Integer?
            Get
                If IsDBNull(mRow("PocetPokoju")) Then
                    Return Nothing
                Else
                    Return CInt(mRow("PocetPokoju"))
                End If
            End Get
        End Property

        Public ReadOnly Property Zacatek As Date?
            Get
                If IsDBNull(mRow("Zacatek")) Then
                    Return Nothing
                Else
                    Return CDate(mRow("Zacatek"))
                End If
            End Get
        End Property

        Public ReadOnly Property Konec As Date?
            Get
                If IsDBNull(mRow("Konec")) Then
                    Return Nothing
                Else
                    Return CDate(mRow("Konec"))
                End If
            End Get
        End Property

        Public ReadOnly Property TypOsoby As String
            Get
                If IsDBNull(mRow("TypOsoby")) Then
                    Return Nothing
                Else
                    Return mRow("TypOsoby").ToString
                End If
            End Get
        End Property

        Public ReadOnly Property TypPokoje As String
            Get
                If IsDBNull(mRow("TypPokoje")) Then
                    Return Nothing
                Else
                    Return mRow("TypPokoje").ToString
                End If
            End Get
        End Property

        Public ReadOnly Property Cena As Decimal?
            Get
                If IsDBNull(mRow("Cena")) Then
                    Return Nothing
                Else
                    Return CDec(mRow("Cena"))
                End If
            End Get
        End Property

    End Class
#End Region 'PolozkyUbytovani


#Region "SluzbyUbytovani"
    Public ReadOnly Property SluzbyUbytovani As List(Of SluzbaUbytovani)
        Get
            If mSluzbyUbytovani Is Nothing Then
                mSluzbyUbytovani = New List(Of SluzbaUbytovani)
                ' Services, like accommodation and guests, are loaded once per document object
                ' through the linked order.
                Dim DT As DataTable = SystemDB.DejSluzbyUbytovaniObjednavky(Objednavka)
                If DT IsNot Nothing Then
                    For Each DR As DataRow In DT.Rows
                        mSluzbyUbytovani.Add(New SluzbaUbytovani(DR))
                    Next
                End If
            End If
            Return mSluzbyUbytovani
        End Get
    End Property

    Public Class SluzbaUbytovani
        Inherits DataRowBasedObject

        Friend Sub New(DR As DataRow)
            MyBase.New(DR)
        End Sub

        Public ReadOnly Property Nazev As String
            Get
                If IsDBNull(mRow("Nazev")) Then
                    Return Nothing
                Else
                    Return mRow("Nazev").ToString
                End If
            End Get
        End Property

        Public ReadOnly Property Pocet As Integer?
            Get
                If IsDBNull(mRow("Pocet")) Then
                    Return Nothing
                Else
                    Return CInt(mRow("Pocet"))
                End If
            End Get
        End Property

        Public ReadOnly Property Cena As Decimal
            Get
                ' An empty price gives 0 rather than Nothing. That is why Cena is a plain Decimal
                ' and ZpracujSluzbySeznam can format it without a check.
                If IsDBNull(mRow("Cena")) Then
                    Return 0
                Else
                    Return CDec(mRow("Cena"))
                End If
            End Get
        End Property

    End Class
#End Region 'SluzbyUbytovani


#Region "SeznamHostu"
    Public ReadOnly Property Hoste As List(Of String)
        Get
            If mHoste Is Nothing Then
                mHoste = New List(Of String)
                ' Guest names come from the order's guest list. Each row contributes its CeleJmeno
                ' column as one string, in the order the table returns them.
                Dim DT As DataTable = SystemDB.DejSeznamHostuObjednavky(Objednavka)
                If DT IsNot Nothing Then
                    For Each DR As DataRow In DT.Rows
                        mHoste.Add(CStr(DR("CeleJmeno")))
                    Next
                End If
            End If
            Return mHoste
        End Get
    End Property
#End Region 'SeznamHostu

End Class
