' Wraps one row of the Objednavky table as an object built on DataRowBasedObject. Each column
' property reads and writes through Item, and most setters first ask MenimHodnotuPropertky whether
' to write at all. Reference columns (IDFirmy, IDKlienti, IDAdresyKontakt, IDUzivateleZadal)
' become objects by looking up the shared collections by ID on every read. Derived read-only
' values (Objednatel, PopisNeboObjednatel, JePlatna) stay current for bindings in two ways:
' OnPropertyChanged raises follow-up notifications, and handlers are hooked onto the current Firma
' or Klient whenever Objednatel is read. GetLoadParams describes the table and its queries, then
' hands them to UpravLoadParams for final adjustment. Prices and invoicing data are fetched from
' SystemDB on each call, with nothing cached.
Imports cz.solrovan.common
Imports System.Text
Imports System.Collections.ObjectModel

Public Class clsObjednavka
    Inherits DataRowBasedObject
    Implements IComparable
    ''' <summary>
    ''' Uprava LoadParams hodnot SharedCollectionLoadType a LoadCommandForInitialLoad, aby selectoval vsechny radky, coz tady prednastavene nechci.
    ''' </summary>
    ''' <param name="LoadParams"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' The base adjustments run first, so the two values set below override anything the base
        ' set. Both initial-load queries, this one and the TOP 0 one in GetLoadParams, return no
        ' rows.
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Objednavky WHERE 0=1"
    End Sub
    ''' <summary>
    ''' Checks the date pair whenever either end is validated, so editing either end re-checks the
    ''' range. For example, Zacatek on the 10th and Konec on the 9th gives "Chyba". Equal dates
    ''' pass, and a pair with one end empty is not checked here.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "Konec", "Zacatek"
                If Konec.HasValue AndAlso Zacatek.HasValue Then
                    ' Both values are known to be set here, so this compares two real dates rather
                    ' than a Nothing.
                    If Konec < Zacatek Then
                        Return "Chyba"
                    End If
                End If
        End Select

        ' Other properties, and a valid date pair, fall through to the base validation.
        Return MyBase.Validace(PropertyName)
    End Function

    ''' <summary>
    ''' ToStringP
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompareTo(ByVal Obj As Object) As Integer Implements IComparable.CompareTo
        Try
            ' Nothing sorts before any order. If Obj is not a clsObjednavka, DirectCast throws;
            ' the exception is logged and passed on to the caller.
            ' The comparison is on text, so the Cislo "10" sorts before "9".
            If Obj Is Nothing Then Return 1
            ' ToStringP is Cislo, optionally followed by " | Popis", so two objects with the same
            ' Cislo are ordered by their Popis. A Nothing ToStringP (Cislo Nothing and no Popis)
            ' sorts before any text.
            CompareTo = String.Compare(Me.ToStringP, DirectCast(Obj, clsObjednavka).ToStringP)
        Catch ex As Exception
            ' The exception is logged and then rethrown with a bare Throw, which keeps the
            ' original stack trace.
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Při změně Objednatele vygeneruje volání PropertyChanged pro virtuální Objednatel
    ''' </summary>
    ''' <param name="PropertyName"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        ' The base raises the notification for the given name first, and then one follow-up may be
        ' raised. That follow-up passes back through this override, so "Firma" yields Firma,
        ' Objednatel and PopisNeboObjednatel in that order. The recursion stops because
        ' PopisNeboObjednatel and JePlatna match no group. Each Exit Sub stops after one match,
        ' and the groups share no names, so each name triggers at most one follow-up.
        MyBase.OnPropertyChanged(PropertyName)
        Dim Pom As Boolean
        Select Case PropertyName
            'Pokud se změnilo IDFirmy nebo IDKlient, tak se mìní objednatel.
            Case "Firma", "Klient"
                Pom = True
            Case Else
                Pom = False
        End Select
        If Pom Then
            OnPropertyChanged("Objednatel")
            Exit Sub
        End If
        Select Case PropertyName
            'Pokud se změnilo Popis nebo Objednatel, tak se mìní PopisNeboObjednatel.
            Case "Objednatel", "Popis"
                Pom = True
            Case Else
                Pom = False
        End Select
        If Pom Then
            OnPropertyChanged("PopisNeboObjednatel")
            Exit Sub
        End If
        'Pokud se změnilo Zacatek nebo Konec, může se změnit JePlatna.
        Select Case PropertyName
            ' Either date end can flip JePlatna, so both trigger the same follow-up.
            Case "Zacatek", "Konec"
                Pom = True
            Case Else
                Pom = False
        End Select
        If Pom Then
            OnPropertyChanged("JePlatna")
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Vrátí buï Firma.NazevBezEnteru, nebo Klient.CeleJmeno, co je zrovna naplněno.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Objednatel() As String
        Get
            ' Firma takes precedence: when both Firma and Klient are set, the firm's name is
            ' returned. Calling RemoveHandler before AddHandler keeps exactly one subscription per
            ' object, however often this getter runs. Delegates for the same method and target
            ' compare equal, so the removal drops the handler added by the previous read. Without
            ' it, each read would add another handler and each name change would notify several
            ' times.
            If Firma IsNot Nothing Then
                RemoveHandler CType(Firma, clsPropertyChangedBase).PropertyChanged, AddressOf FirmaPropertyChanged
                AddHandler CType(Firma, clsPropertyChangedBase).PropertyChanged, AddressOf FirmaPropertyChanged
                Return Firma.NazevBezEnteru
            ElseIf Klient IsNot Nothing Then
                ' Same one-subscription pattern as for Firma, hooked to the client so that
                ' CeleJmeno changes relay as Objednatel.
                RemoveHandler CType(Klient, clsPropertyChangedBase).PropertyChanged, AddressOf KlientPropertyChanged
                AddHandler CType(Klient, clsPropertyChangedBase).PropertyChanged, AddressOf KlientPropertyChanged
                Return Klient.CeleJmeno
            Else
                ' With neither reference set, the value is empty text, and PopisNeboObjednatel is
                ' then empty too when Popis is empty.
                Return ""
            End If
        End Get
    End Property


    ''' <summary>
    ''' Vrátí odkaz typu AdresaFaktur nebo Sidlo vêetnê názvu a tel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ObjednatelSAdresou() As String
        Get
            ' Builds multi-line text. For a Firma it writes the name, then AdresaFaktur if present
            ' or else AdresaSidlo, then an IČ/DIČ line and a Tel. line, both always written. For a
            ' Klient it writes the name, then the address, and a Tel. line only when Mobil is
            ' filled. With neither set the result is empty text.
            Dim sb As New StringBuilder

            If Firma IsNot Nothing Then
                With Firma
                    sb.AppendLine(.NazevBezEnteru)
                    If .AdresaFaktur IsNot Nothing Then
                        sb.AppendLine(.AdresaFaktur.Ulice)
                        ' The PSC gets a trailing space and no line break, so it shares one line
                        ' with the town, as in "PSCSFormatem Mesto".
                        If .AdresaFaktur.PSC IsNot Nothing Then sb.Append(.AdresaFaktur.PSC.PSCSFormatem & " ")
                        If .AdresaFaktur.Obec IsNot Nothing Then
                            sb.AppendLine(.AdresaFaktur.Obec.Mesto)
                        Else
                            ' Ends the line even without an Obec, so a PSC written just before it
                            ' is not joined to the IČ line.
                            sb.AppendLine()
                        End If
                        ' The ?. guards a missing Obec, and the country line is added only when a
                        ' Stat is known.
                        If .AdresaFaktur.Obec?.Stat IsNot Nothing Then sb.AppendLine(.AdresaFaktur.Obec.Stat.Nazev)
                    ' AdresaSidlo is used only when AdresaFaktur is missing. With both missing, no
                    ' address lines are written.
                    ElseIf .AdresaSidlo IsNot Nothing Then
                        sb.AppendLine(.AdresaSidlo.Ulice)
                        If .AdresaSidlo.PSC IsNot Nothing Then sb.Append(.AdresaSidlo.PSC.PSCSFormatem & " ")
                        If .AdresaSidlo.Obec IsNot Nothing Then
                            sb.AppendLine(.AdresaSidlo.Obec.Mesto)
                        Else
                            sb.AppendLine()
                        End If
                        If .AdresaSidlo.Obec?.Stat IsNot Nothing Then sb.AppendLine(.AdresaSidlo.Obec.Stat.Nazev)
                    End If
                    ' Always written, even when IC or DIC is empty, which leaves just the labels.
                    sb.AppendLine("IČ: " & .IC & " DIČ: " & .DIC)

                    ' Joins the two phones with ", " only when both are present. "111" and "222"
                    ' give "111, 222", only Telefon2 gives "222", and none gives a bare "Tel.: ".
                    Dim s As String = ""
                    If Not String.IsNullOrWhiteSpace(.Telefon1) Then
                        s = .Telefon1
                    End If
                    If Not String.IsNullOrWhiteSpace(.Telefon2) Then
                        s &= If(s = "", "", ", ") & .Telefon2
                    End If
                    sb.AppendLine("Tel.: " & s)
                End With
            ElseIf Klient IsNot Nothing Then
                With Klient
                    sb.AppendLine(.CeleJmeno)
                    If .Adresa IsNot Nothing Then
                        sb.AppendLine(.Adresa.Ulice)
                        If .Adresa.PSC IsNot Nothing Then sb.Append(.Adresa.PSC.PSCSFormatem & " ")
                        If .Adresa.Obec IsNot Nothing Then
                            sb.AppendLine(.Adresa.Obec.Mesto)
                        Else
                            sb.AppendLine()
                        End If
                        If .Adresa.Obec?.Stat IsNot Nothing Then sb.AppendLine(.Adresa.Obec.Stat.Nazev)
                    End If
                    ' The client variant omits the phone line entirely when Mobil is blank or
                    ' whitespace, unlike the firm variant.
                    If Not String.IsNullOrWhiteSpace(.Mobil) Then
                        sb.AppendLine("Tel.: " & .Mobil)
                    End If
                End With
            End If

            ' Every non-empty path finishes with AppendLine, so the text ends with a line break.
            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Vrací položky aviza které se váží k dané objednávce. Pokud je položka Nothing, je to nová objednávka.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Aviza() As colAviza
        Get
            ' An object whose IsNew is true gets Nothing instead of an empty collection, so
            ' callers must test for Nothing before iterating.
            If Me.IsNew Then
                Return Nothing
            Else
                Return colAviza.DejAviza(Me)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Vrací položky aviza které se váží k dané objednávce. Pokud je položka Nothing, je to nová objednávka.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AvizaNepouzita() As colAviza
        Get
            ' Same rule as Aviza: Nothing while IsNew is true, otherwise the list from
            ' DejNepouzitaAviza for this object.
            If Me.IsNew Then
                Return Nothing
            Else
                Return colAviza.DejNepouzitaAviza(Me)
            End If
        End Get
    End Property

    Public ReadOnly Property PopisNeboObjednatel() As String
        Get
            ' In VB, a Nothing string equals "", so a Popis that was never set also falls back to
            ' Objednatel.
            If Me.Popis = "" Then
                Return Me.Objednatel
            Else
                Return Me.Popis
            End If
        End Get
    End Property

    Public ReadOnly Property DatumZadaniBezCasu() As String
        Get
            If Me.DatumZadani Is Nothing Then
                Return ""
            Else
                ' Drops the time and always gives a two-digit day and month and a four-digit year,
                ' separated by dots.
                Return Me.DatumZadani.Value.ToString("dd.MM.yyyy")
            End If
        End Get
    End Property

    Public ReadOnly Property ProcentaDoZalohovkyProTisk() As String
        Get
            If Me.ProcentaDoZalohovky Is Nothing Then
                Return "0 %"
            Else
                ' The % in the format multiplies by 100, so the value is stored as a fraction.
                ' 0.15 prints "15 %" and 0.125 prints "12.5 %" with the culture's decimal
                ' separator, while a stored 15 would print "1500 %".
                Return Me.ProcentaDoZalohovky.Value.ToString("0.## %")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only a "Nazev" change of the hooked firm is relayed. It goes out as Objednatel and from
    ''' there as PopisNeboObjednatel.
    ''' </summary>
    Private Sub FirmaPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Nazev"
                Me.OnPropertyChanged("Objednatel")
        End Select
    End Sub

    ''' <summary>
    ''' Only "CeleJmeno" is relayed, because that is the client value Objednatel returns.
    ''' </summary>
    Private Sub KlientPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "CeleJmeno"
                Me.OnPropertyChanged("Objednatel")
        End Select
    End Sub

    Overrides ReadOnly Property ToStringP() As String
        Get
            ' Cislo "A1" with Popis "Test" gives "A1 | Test". With an empty Popis the result is
            ' just Cislo. CompareTo sorts on this text.
            Dim s As String = Cislo
            If Not String.IsNullOrEmpty(Me.Popis) Then s &= " | " & Me.Popis

            Return s
        End Get
    End Property

    ''' <summary>
    ''' Vrátí data z Fakturace (strediska, známky, aktivity, objednávky, modul a jejich datum a částka).
    ''' Pokud se zadá true, tak pouze hotelova, pokud false tak pouze neubytovaci a pokud Nothing, tak vse.
    ''' </summary>
    ''' <param name="DatumDo"></param>
    ''' <param name="Hotelove"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Fakturace(ByVal DatumDo As Date, Optional ByVal Hotelove As Boolean? = Nothing) As DataTable
        ' DatumDo is passed as both bounds. A Nothing Hotelove is forwarded unchanged and selects
        ' everything, as the summary describes.
        Return SystemDB.KFakturaci(DatumDo, DatumDo, Hotelove)
    End Function

    ''' <summary>
    ''' Vrátí data z Fakturace (strediska, známky, aktivity, objednávky, modul a jejich datum a částka).
    ''' Pokud se zadá true, tak pouze hotelova, pokud false tak pouze neubytovaci a pokud Nothing, tak vse.
    ''' </summary>
    ''' <param name="DatumDo"></param>
    ''' <param name="Hotelove"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Fakturace(ByVal DatumOd As Date, ByVal DatumDo As Date, Optional ByVal Hotelove As Boolean? = Nothing) As DataTable
        ' Forwards both bounds and the optional filter unchanged to SystemDB.KFakturaci.
        Return SystemDB.KFakturaci(DatumOd, DatumDo, Hotelove)
    End Function

    Public Function CastkaKFakturaci(ByVal DatumOd As Date, ByVal DatumDo As Date) As Decimal
        ' Delegates to SystemDB with this object and the date bounds, and returns its amount as
        ' is.
        Return SystemDB.KFakturaciProObjednavku(Me, DatumOd, DatumDo)
    End Function

    Public ReadOnly Property JeStravovaci() As Boolean
        Get
            ' The database question is asked only when a module with this DLL name is installed;
            ' otherwise the result is False without a query. The single quotes are part of the
            ' string argument itself. Each read repeats both calls.
            If colModuly.DejInstalovaneModulyPodleDLL("'Stravovani'").Count > 0 Then
                Return SystemDB.JeObjednavkaVStravovani(Me)
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Vrátí Celkovou částku v Hotelovce - obdoba procedury SpočítejCenu
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CelkovaCastkaUbytovaci() As Decimal?
        Get
            ' Computed by SystemDB on every read, with nothing cached. The result is nullable, so
            ' callers must handle Nothing.
            Return SystemDB.DejCenuUbytovaci(Me)
        End Get
    End Property

    ''' <summary>
    ''' Přepočítá cenu a vloží do obdoby SpočítejCenu
    ''' </summary>
    ''' <param name="Objednavka"></param>
    ''' <remarks></remarks>
    Public Shared Sub PrepocitejCenu(ByVal Objednavka As clsObjednavka)
        ' Shared, so it can run on any instance passed in. It forwards that instance to
        ' SystemDB.PrepocitejCenu.
        SystemDB.PrepocitejCenu(Objednavka)
    End Sub
    ''' <summary>
    ''' Pokud má platnost od či do, kontroluje jestli je platná. Pokud nemá ani platnost od ani do, tak je platná.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property JePlatna() As Boolean
        Get
            ' Compares against Today, which is midnight. Konec today counts as valid, while a
            ' Zacatek later today with a time of day is already greater than Today and counts as
            ' not yet valid. With both ends empty the result is True.
            Return Not ((Zacatek IsNot Nothing AndAlso Zacatek.Value > Today) OrElse (Konec IsNot Nothing AndAlso Konec.Value < Today))
        End Get
    End Property


    ''' <summary>
    ''' Object pro poskytování maximálních délek řetězců
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' The setters truncate with the same numbers written as literals in their Left calls, so a
    ''' limit changed here does not change truncation. Both places must be edited together.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Cislo() As Integer
            Get
                Return 30
            End Get
        End Property
        Public ReadOnly Property Popis() As Integer
            Get
                Return 1000
            End Get
        End Property
        Public ReadOnly Property KontaktOsoba() As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property KontaktTelefon() As Integer
            Get
                Return 30
            End Get
        End Property
        Public ReadOnly Property KontaktEmail() As Integer
            Get
                Return 200
            End Get
        End Property
        Public ReadOnly Property Poznamka() As Integer
            Get
                Return 500
            End Get
        End Property
        ''' <summary>
        ''' Matches the single character the IDkStavyObjednavky setter stores through Chr.
        ''' </summary>
        Public ReadOnly Property IDkStavyObjednavky() As Integer
            Get
                Return 1
            End Get
        End Property
        Public ReadOnly Property DopisZnacky() As Integer
            Get
                Return 30
            End Get
        End Property
        Public ReadOnly Property Fax() As Integer
            Get
                Return 30
            End Get
        End Property
        Public ReadOnly Property Zakazka() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property Pracoviste() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property Cinnost() As Integer
            Get
                Return 20
            End Get
        End Property
    End Class

    Protected Overrides Function GetLoadParams() As LoadParams
        ' Built fresh on every call. The initial-load query returns no rows, while
        ' LoadCommandForAllMembers returns every row of the table.
        Dim LoadParams As New LoadParams
        With LoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Objednavky WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Objednavky"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "System"
            .TableName = "Objednavky"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colObjednavky"
        End With
        ' Runs last so an override can replace any value above. The override in this class swaps
        ' the initial-load query for its own zero-row query.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    ''' <summary>
    ''' Marked Obsolete so that direct calls produce a compiler warning, while the collection can
    ''' still use the public parameterless constructor.
    ''' </summary>
    <System.Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu 'Pro zjištìní maximální délky řetìzce
        Get
            ' Always returns the same shared DelkyRetezcu instance, regardless of which object is
            ' asked.
            Return mDelky
        End Get
    End Property

    Public Overloads Property Barva() As Integer
        Get
            Return CInt(Me.Item("Barva"))
        End Get
        Set(ByVal value As Integer)
            ' A value is written only when MenimHodnotuPropertky returns True. The scalar setters
            ' below follow this pattern, while the reference and state setters write
            ' unconditionally.
            If Me.MenimHodnotuPropertky("Barva", value) Then
                Me.Item("Barva") = value
            End If
        End Set
    End Property
    Public Overloads Property CenikKeDni() As Date?
        Get
            Return CType(Me.Item("CenikKeDni"), Date?)
        End Get
        Set(ByVal value As Date?)
            If Me.MenimHodnotuPropertky("CenikKeDni", value) Then
                Me.Item("CenikKeDni") = value
            End If
        End Set
    End Property
    Public Overloads Property Cinnost() As String
        Get
            Return CType(Me.Item("Cinnost"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("Cinnost", value) Then
                ' Truncation happens after MenimHodnotuPropertky, so the check sees the full
                ' value. A 25-character Cinnost is stored as its first 20 characters. The Nothing
                ' guard keeps an unset value as Nothing instead of passing it to Left.
                If value IsNot Nothing Then value = Left(value, 20)
                Me.Item("Cinnost") = value
            End If
        End Set
    End Property
    Public Overloads Property Cislo() As String
        Get
            Return CType(Me.Item("Cislo"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("Cislo", value) Then
                ' Cislo is cut to 30 characters, matching DelkyRetezcu.Cislo. It is also the
                ' leading part of ToStringP.
                If value IsNot Nothing Then value = Left(value, 30)
                Me.Item("Cislo") = value
            End If
        End Set
    End Property
    Public Overloads Property DatumZadani() As Date?
        Get
            Return CType(Me.Item("DatumZadani"), Date?)
        End Get
        Set(ByVal value As Date?)
            If Me.MenimHodnotuPropertky("DatumZadani", value) Then
                Me.Item("DatumZadani") = value
            End If
        End Set
    End Property
    Public Overloads Property DopisZeDne() As Date?
        Get
            Return CType(Me.Item("DopisZeDne"), Date?)
        End Get
        Set(ByVal value As Date?)
            If Me.MenimHodnotuPropertky("DopisZeDne", value) Then
                Me.Item("DopisZeDne") = value
            End If
        End Set
    End Property
    Public Overloads Property DopisZnacky() As String
        Get
            Return CType(Me.Item("DopisZnacky"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("DopisZnacky", value) Then
                If value IsNot Nothing Then value = Left(value, 30)
                Me.Item("DopisZnacky") = value
            End If
        End Set
    End Property
    Public Overloads Property Fax() As String
        Get
            Return CType(Me.Item("Fax"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("Fax", value) Then
                If value IsNot Nothing Then value = Left(value, 30)
                Me.Item("Fax") = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read-only here, because the object never sets its own key. It is the key that
    ''' PrimaryKeyNameForQuery names.
    ''' </summary>
    Public ReadOnly Property ID() As Integer
        Get
            Return CType(Me.Item("ID"), Integer)
        End Get
    End Property
    Public Property AdresaKontakt() As clsAdresa
        Get
            ' An empty IDAdresyKontakt gives Nothing; otherwise the address is looked up in
            ' colAdresy on each read. Setting Nothing stores DBNull.Value, and setting an object
            ' stores only its ID.
            If Me.Item("IDAdresyKontakt") Is Nothing Then Return Nothing
            Return colAdresy.GetItem(CType(Me.Item("IDAdresyKontakt"), Integer))
        End Get
        Set(ByVal value As clsAdresa)
            If value Is Nothing Then
                Me.Item("IDAdresyKontakt") = DBNull.Value
            Else
                Me.Item("IDAdresyKontakt") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(600)> Public Property Firma() As clsFirma
        Get
            If Me.Item("IDFirmy") Is Nothing Then Return Nothing
            ' Each read looks up colFirmy again. Objednatel and ObjednatelSAdresou read Firma
            ' several times, so each of those reads repeats the lookup.
            Return colFirmy.GetItem(CType(Me.Item("IDFirmy"), Integer))
        End Get
        Set(ByVal value As clsFirma)
            If value Is Nothing Then
                Me.Item("IDFirmy") = DBNull.Value
            Else
                ' Only the ID is kept in the row. The object shown later is whatever colFirmy
                ' returns for that ID.
                Me.Item("IDFirmy") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(600)> Public Property Klient() As clsKlient
        Get
            If Me.Item("IDKlienti") Is Nothing Then Return Nothing
            ' Same lookup pattern as Firma, keyed by the IDKlienti column in colKlienti.
            Return colKlienti.GetItem(CType(Me.Item("IDKlienti"), Integer))
        End Get
        Set(ByVal value As clsKlient)
            If value Is Nothing Then
                Me.Item("IDKlienti") = DBNull.Value
            Else
                Me.Item("IDKlienti") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property kStavyObjednavky() As ReadOnlyCollection(Of clsPopisEnumu(Of StavyObjednavky))
        Get
            ' The description list comes from colStavyObjednavky, the same for every object.
            Return colStavyObjednavky.DejKolekci
        End Get
    End Property
    Public ReadOnly Property StavyObjednavkyPopis() As String
        Get
            ' SingleOrDefault throws if two descriptions share the ID, and returns Nothing when
            ' none matches, which yields "".
            Dim StavObjednavky As clsPopisEnumu(Of StavyObjednavky) = kStavyObjednavky.SingleOrDefault(Function(PopisEnumu) PopisEnumu.ID = IDkStavyObjednavky)
            If StavObjednavky IsNot Nothing Then Return StavObjednavky.Popis
            Return ""
        End Get
    End Property

    Public Overloads Property IDkStavyObjednavky() As StavyObjednavky
        Get
            ' The column holds one character, and its character code becomes the enum value. The
            ' setter stores Chr of the value, so an enum value of 65 round-trips as "A".
            Return Asc(Me.Item("IDkStavyObjednavky"))
        End Get
        Set(ByVal value As StavyObjednavky)
            ' Writes without MenimHodnotuPropertky, unlike the scalar setters.
            Me.Item("IDkStavyObjednavky") = Chr(value)
        End Set
    End Property
    <PopisParametru(596)> Public Overloads Property UzivatelZadal() As clsUzivatel
        Get
            If Me.Item("IDUzivateleZadal") Is Nothing Then Return Nothing
            ' Users are looked up by a Short key, so the column value is cast to Short before the
            ' lookup.
            Return colUzivatele.GetItem(CType(Me.Item("IDUzivateleZadal"), Short))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZadal") = DBNull.Value
            Else
                Me.Item("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property
    Public Overloads Property Konec() As Date?
        Get
            Return CType(Me.Item("Konec"), Date?)
        End Get
        Set(ByVal value As Date?)
            ' A change here also raises JePlatna through OnPropertyChanged, and Validace checks it
            ' against Zacatek.
            If Me.MenimHodnotuPropertky("Konec", value) Then
                Me.Item("Konec") = value
            End If
        End Set
    End Property
    Public Overloads Property KontaktEmail() As String
        Get
            Return CType(Me.Item("KontaktEmail"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("KontaktEmail", value) Then
                If value IsNot Nothing Then value = Left(value, 200)
                Me.Item("KontaktEmail") = value
            End If
        End Set
    End Property
    Public Overloads Property KontaktOsoba() As String
        Get
            Return CType(Me.Item("KontaktOsoba"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("KontaktOsoba", value) Then
                If value IsNot Nothing Then value = Left(value, 50)
                Me.Item("KontaktOsoba") = value
            End If
        End Set
    End Property
    Public Overloads Property KontaktTelefon() As String
        Get
            Return CType(Me.Item("KontaktTelefon"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("KontaktTelefon", value) Then
                If value IsNot Nothing Then value = Left(value, 30)
                Me.Item("KontaktTelefon") = value
            End If
        End Set
    End Property
    Public Overloads Property PlatbaFakturou() As Boolean
        Get
            Return CType(Me.Item("PlatbaFakturou"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            If Me.MenimHodnotuPropertky("PlatbaFakturou", value) Then
                Me.Item("PlatbaFakturou") = value
            End If
        End Set
    End Property
    Public Overloads Property Popis() As String
        Get
            Return CType(Me.Item("Popis"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("Popis", value) Then
                ' Popis feeds PopisNeboObjednatel and ToStringP, so a change affects display text
                ' and sort order.
                If value IsNot Nothing Then value = Left(value, 1000)
                Me.Item("Popis") = value
            End If
        End Set
    End Property
    Public Overloads Property PotvrditDo() As Date?
        Get
            Return CType(Me.Item("PotvrditDo"), Date?)
        End Get
        Set(ByVal value As Date?)
            If Me.MenimHodnotuPropertky("PotvrditDo", value) Then
                Me.Item("PotvrditDo") = value
            End If
        End Set
    End Property
    Public Overloads Property Poznamka() As String
        Get
            Return CType(Me.Item("Poznamka"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("Poznamka", value) Then
                If value IsNot Nothing Then value = Left(value, 500)
                Me.Item("Poznamka") = value
            End If
        End Set
    End Property
    Public Overloads Property Pracoviste() As String
        Get
            Return CType(Me.Item("Pracoviste"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("Pracoviste", value) Then
                If value IsNot Nothing Then value = Left(value, 20)
                Me.Item("Pracoviste") = value
            End If
        End Set
    End Property
    Public Overloads Property ProcentaDoZalohovky() As Decimal?
        Get
            Return CType(Me.Item("ProcentaDoZalohovky"), Decimal?)
        End Get
        Set(ByVal value As Decimal?)
            If Me.MenimHodnotuPropertky("ProcentaDoZalohovky", value) Then
                Me.Item("ProcentaDoZalohovky") = value
            End If
        End Set
    End Property
    Public Overloads Property Sleva() As Decimal?
        Get
            Return CType(Me.Item("Sleva"), Decimal?)
        End Get
        Set(ByVal value As Decimal?)
            If Me.MenimHodnotuPropertky("Sleva", value) Then
                Me.Item("Sleva") = value
            End If
        End Set
    End Property
    Public Overloads Property SrazetZeMzdy() As Boolean
        Get
            Return CType(Me.Item("SrazetZeMzdy"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            If Me.MenimHodnotuPropertky("SrazetZeMzdy", value) Then
                Me.Item("SrazetZeMzdy") = value
            End If
        End Set
    End Property
    Public Overloads Property TextNaFakturu() As String
        Get
            Return CType(Me.Item("TextNaFakturu"), String)
        End Get
        Set(ByVal value As String)
            ' No truncation here, and DelkyRetezcu has no limit for this column.
            If Me.MenimHodnotuPropertky("TextNaFakturu", value) Then
                Me.Item("TextNaFakturu") = value
            End If
        End Set
    End Property
    Public Overloads Property Zacatek() As Date?
        Get
            Return CType(Me.Item("Zacatek"), Date?)
        End Get
        Set(ByVal value As Date?)
            If Me.MenimHodnotuPropertky("Zacatek", value) Then
                ' Like Konec, a change raises JePlatna and is checked against the other end by
                ' Validace.
                Me.Item("Zacatek") = value
            End If
        End Set
    End Property
    Public Overloads Property Zakazka() As String
        Get
            Return CType(Me.Item("Zakazka"), String)
        End Get
        Set(ByVal value As String)
            If Me.MenimHodnotuPropertky("Zakazka", value) Then
                If value IsNot Nothing Then value = Left(value, 20)
                Me.Item("Zakazka") = value
            End If
        End Set
    End Property
    Public Overloads Property ZaplatitDo() As Date?
        Get
            Return CType(Me.Item("ZaplatitDo"), Date?)
        End Get
        Set(ByVal value As Date?)
            If Me.MenimHodnotuPropertky("ZaplatitDo", value) Then
                Me.Item("ZaplatitDo") = value
            End If
        End Set
    End Property
    Public ReadOnly Property Zmeneno() As Date?
        Get
            ' Read-only. This class only reads the Zmeneno column and never writes it.
            Return CType(Me.Item("Zmeneno"), Date?)
        End Get
    End Property
    <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(CType(Me.Item("Zmenil"), Short))
        End Get
    End Property

    '''<summary>
    ''' Pokud rozšířím, přidávám zde.
    ''' </summary>
    ''' <param name="ColumnName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Turns a changed column name into the property names to notify. Key columns map to their
        ' object properties. IDkStavyObjednavky yields two names, so the displayed description
        ' refreshes along with the state. Any other column maps to itself. The "Firma" and
        ' "Klient" names returned here are the ones OnPropertyChanged expands into Objednatel and
        ' PopisNeboObjednatel.
        Select Case ColumnName
            Case "IDAdresyKontakt"
                Return New String() {"AdresaKontakt"}
            Case "IDFirmy"
                Return New String() {"Firma"}
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDkStavyObjednavky"
                Return New String() {"IDkStavyObjednavky", "StavyObjednavkyPopis"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
End Class
