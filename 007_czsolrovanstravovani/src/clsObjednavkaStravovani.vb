''' <summary>
''' Represents one row of table ObjednavkyStravovani, linked to a general order, a price list, an
''' order type and a card type. Three settings choose how cards apply: BezKaret, PouzitSeznamKaret,
''' and TypKarty together with PodleFirmy. VsechTypu is derived from them and is announced again
''' whenever one of them changes. A new item starts with BezKaret set, and just before its first
''' save the flags are reduced to a single mode. Card assignment goes through StravovaniDB, and
''' string length limits come from one shared DelkyRetezcu instance.
''' </summary>
Public Class clsObjednavkaStravovani
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Holds maximum string lengths. The Friend constructor allows creation only inside this
    ''' assembly, and MaximalniDelka exposes the single shared instance.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()

        End Sub
        ''' <summary>
        ''' The Zkratka setter cuts values to this many characters.
        ''' </summary>
        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 6
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs at the end of GetLoadParams, after the base call. WHERE 0=1 matches no row, so the
    ''' initial load fetches nothing, and the load mode becomes LargeOnDemandUpdateIfPossible.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM ObjednavkyStravovani WHERE 0=1"
    End Sub

    ''' <summary>
    ''' An unsaved item shows resource text 4376. A linked item shows its general order's text.
    ''' Without a link, a fixed message about the missing link is shown.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If IsNew Then Return common.Roos.GRS(4376)
            If Objednavka IsNot Nothing Then Return Objednavka.ToStringP
            Return "Chybí vazba na objednávku!"
        End Get
    End Property

    ''' <summary>
    ''' True only when all three inputs are unset: BezKaret False, TypKarty Nothing and
    ''' PouzitSeznamKaret False. Example: a new item has BezKaret True, so VsechTypu stays False
    ''' until BezKaret is cleared. Setting TypKarty then makes it False again.
    ''' </summary>
    Public ReadOnly Property VsechTypu() As Boolean
        Get
            ' tahle složitost umožňuje všechny stavy (i když s jinou objednavkou povolíme nějaký stav, aby
            ' se to nedostalo do podmínky o pár řádků dále.
            Return If(BezKaret OrElse TypKarty IsNot Nothing OrElse PouzitSeznamKaret, False, True)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new view on every call, filtered by this item's ID and sorted by IDKarty. The ID is
    ''' concatenated into the filter, so it must already be loaded.
    ''' </summary>
    Public ReadOnly Property KartyObjednavky() As vcolKartyObjednavek
        Get
            Return New vcolKartyObjednavek("IDObjednavkyStravovani=" & ID, "IDKarty")
        End Get
    End Property
    ''' <summary>
    ''' Gets the cards through colKartyObjednavek.DejKartyObjednavky instead of building a fresh
    ''' view.
    ''' </summary>
    Public ReadOnly Property KartyObjednavkyStatic() As colKartyObjednavek
        Get
            Return colKartyObjednavek.DejKartyObjednavky(Me)
        End Get
    End Property

    Public Sub PriradKarty(ByVal PrirazovaneKarty As ObjectModel.ObservableCollection(Of sys.clsKarta))
        Call StravovaniDB.PriradKartyObjednavce(PrirazovaneKarty, Me)
    End Sub

    Public Sub ZrusPrirazeniKaret()
        Call StravovaniDB.ZrusPrirazeniKaret(Me)
    End Sub

    ''' <summary>
    ''' Defaults a new item to the no-card mode: BezKaret True and PouzitSeznamKaret False, which
    ''' makes VsechTypu False.
    ''' </summary>
    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()
        Me.BezKaret = True
        Me.PouzitSeznamKaret = False
    End Sub

    ''' <summary>
    ''' VsechTypu has no column of its own. Raising it here whenever one of its three inputs changes
    ''' keeps anything bound to it current.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "BezKaret", "TypKarty", "PouzitSeznamKaret"
                Me.OnPropertyChanged("VsechTypu")
        End Select
    End Sub

    ''' <summary>
    ''' Leaves one card mode, and PouzitSeznamKaret takes priority over BezKaret. Example:
    ''' PouzitSeznamKaret True, BezKaret True and a TypKarty set are saved as BezKaret False,
    ''' TypKarty Nothing and PodleFirmy False. This runs only for new items; changes to saved items
    ''' are not normalised here.
    ''' </summary>
    Protected Overrides Sub OnBeforeSaveOfNewItem()
        MyBase.OnBeforeSaveOfNewItem()
        If Me.PouzitSeznamKaret Then
            Me.BezKaret = False
            Me.TypKarty = Nothing
            Me.PodleFirmy = False
        ElseIf Me.BezKaret Then
            Me.TypKarty = Nothing
            Me.PodleFirmy = False
            Me.PouzitSeznamKaret = False
        End If
    End Sub
    ''' <summary>
    ''' These are property names, not column names. They must match the properties below exactly.
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return {"Zkratka", "Cenik", "TypObjednavekStravovani"}
    End Function

    ''' <summary>
    ''' One instance is shared by all items, since the limits do not depend on the row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LoadParams As New common.DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM ObjednavkyStravovani WHERE 1=1"
        ' TOP 0 is replaced in UpravLoadParams by the equally empty WHERE 0=1 query.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM ObjednavkyStravovani"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.ConnectionName = "Stravovani"
        LoadParams.TableName = "ObjednavkyStravovani"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colObjednavkyStravovani"

        UpravLoadParams(LoadParams)

        Return LoadParams
    End Function

    ''' <summary>
    ''' The Obsolete attribute makes a compiler warning appear on direct calls. Instances are meant
    ''' to come from the collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property BezKaret() As Boolean
        Get
            Return CBool(Me.Item("BezKaret"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("BezKaret", value) Then Return
            Me.Item("BezKaret") = value
        End Set
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me.Item("ID"))
        End Get
    End Property
    Public Property Cenik() As clsCenik
        Get
            ' A Nothing from Item means there is no linked price list. Otherwise the CInt key is
            ' looked up in colCeniky. The other link properties work the same way with their own
            ' collections and key types.
            If Me.Item("IDCeniky") Is Nothing Then
                Return Nothing
            Else
                Return colCeniky.GetItem(CInt(Me.Item("IDCeniky")))
            End If
        End Get
        Set(ByVal value As clsCenik)
            ' Clearing the link stores DBNull.Value. Any other value stores only the object's ID.
            If value Is Nothing Then
                Me.Item("IDCeniky") = DBNull.Value
            Else
                Me.Item("IDCeniky") = value.ID
            End If
        End Set
    End Property
    Public Property Objednavka() As sys.clsObjednavka
        Get
            If Me.Item("IDObjednavky") Is Nothing Then
                Return Nothing
            Else
                Return sys.colObjednavky.GetItem(CInt(Me.Item("IDObjednavky")))
            End If
        End Get
        Set(ByVal value As sys.clsObjednavka)
            If value Is Nothing Then
                Me.Item("IDObjednavky") = DBNull.Value
            Else
                Me.Item("IDObjednavky") = value.ID
            End If
        End Set
    End Property
    Public Property TypKarty() As sys.clsTypKarty
        Get
            If Me.Item("IDTypyKaret") Is Nothing Then
                Return Nothing
            Else
                Return sys.colTypyKaret.GetItem(CInt(Me.Item("IDTypyKaret")))
            End If
        End Get
        Set(ByVal value As sys.clsTypKarty)
            If value Is Nothing Then
                Me.Item("IDTypyKaret") = DBNull.Value
            Else
                Me.Item("IDTypyKaret") = value.ID
            End If
        End Set
    End Property
    Public Property TypObjednavekStravovani() As clsTypObjednavekStravovani
        Get
            If Me.Item("IDTypyObjednavekStravovani") Is Nothing Then
                Return Nothing
            Else
                ' Order types are keyed by Short, so the value is converted with CShort.
                Return colTypyObjednavekStravovani.GetItem(CShort(Me.Item("IDTypyObjednavekStravovani")))
            End If
        End Get
        Set(ByVal value As clsTypObjednavekStravovani)
            If value Is Nothing Then
                Me.Item("IDTypyObjednavekStravovani") = DBNull.Value
            Else
                Me.Item("IDTypyObjednavekStravovani") = value.ID
            End If
        End Set
    End Property
    <cz.solrovan.common.PopisParametru(1430)> Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return sys.colUzivatele.GetItem(CShort(Me.Item("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property
    Public Property IDWebService() As Guid
        Get
            ' The stored value is cast directly to Guid, with no check for an empty value.
            Return CType(Me.Item("IDWebService"), Guid)
        End Get
        Set(ByVal value As Guid)
            If Not MenimHodnotuPropertky("IDWebService", value) Then Return
            Me.Item("IDWebService") = value
        End Set
    End Property
    Public Property PodleFirmy() As Boolean
        Get
            Return CBool(Me.Item("PodleFirmy"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("PodleFirmy", value) Then Return
            Me.Item("PodleFirmy") = value
        End Set
    End Property
    Public Property PouzitSeznamKaret() As Boolean
        Get
            Return CBool(Me.Item("PouzitSeznamKaret"))
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("PouzitSeznamKaret", value) Then Return
            Me.Item("PouzitSeznamKaret") = value
        End Set
    End Property
    Public Property Zkratka() As String
        Get
            Return CStr(Me.Item("Zkratka"))
        End Get
        Set(ByVal value As String)
            ' The change check sees the value before it is cut. Cutting to MaximalniDelka.Zkratka,
            ' which is 6, happens afterwards, so "ABCDEFGH" is stored as "ABCDEF". Nothing is
            ' stored without being cut.
            If Not MenimHodnotuPropertky("Zkratka", value) Then Return
            If value IsNot Nothing Then value = Left(value, Me.MaximalniDelka.Zkratka)
            Me.Item("Zkratka") = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me.Item("Zmeneno"))
        End Get
    End Property
    <cz.solrovan.common.PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return sys.colUzivatele.GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property
    Public Property Zruseno() As Nullable(Of Date)
        Get
            Return CType(Me.Item("Zruseno"), Nullable(Of Date))
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("Zruseno", value) Then Return
            Me.Item("Zruseno") = value
        End Set
    End Property
    ''' <summary>
    ''' Maps each key column to its link property, for example IDTypyKaret to TypKarty. Any other
    ''' column maps to a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()

        Select Case ColumnName
            Case "IDCeniky"
                Return New String() {"Cenik"}
            Case "IDObjednavky"
                Return New String() {"Objednavka"}
            Case "IDTypyKaret"
                Return New String() {"TypKarty"}
            Case "IDTypyObjednavekStravovani"
                Return New String() {"TypObjednavekStravovani"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select


    End Function
End Class
