' Wraps one row of the Karty table as a card object on top of DataRowBasedObject. Each property
' reads or writes its column through Me(...), and most setters first pass through
' MenimHodnotuPropertky. GetLoadParams describes the table and its queries, then hands the result
' to UpravLoadParams, which replaces the initial-load query so that only currently usable cards
' are preloaded. Changes to the date and flag columns also raise notifications for the computed
' Platna and JeZrusena properties. TranslateColumnNameToProperty maps foreign-key columns to the
' object properties built from them.
Option Explicit On

Imports cz.solrovan.common

Public Class clsKarta
    Inherits DataRowBasedObject

    ''' <summary>
    ''' GetLoadParams calls this last, so these settings override its defaults. The initial load
    ''' keeps only cards that are not blocked, not flagged Zrus, already started, end today or later
    ''' (or have no end), and are not cancelled.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' Konec is compared by date only, so a card ending today at 08:00 is still loaded at
        ' 17:00. Zacatek is compared with the full time and must be strictly earlier than now.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Karty WHERE Blokovano=0 AND Zrus=0 AND Zacatek<GetDate() AND CAST(ISNULL(Konec,GetDate()) as DATE)>=CAST(GetDate() as DATE) AND Zruseno IS NULL"
    End Sub
    ''' <summary>
    ''' Returns a message for an invalid TypKarty or CisloCipu. Other properties, and valid values,
    ''' are passed to the base validation.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "TypKarty"
                If TypKarty Is Nothing Then Return Roos.GRS(3729)
            Case "CisloCipu" ' Číslo čipu musí být 10ka nebo HEX číslo
                ' The pattern accepts only digits and A-F in either case, and the * also accepts
                ' an empty string. Nothing fails. For example, "1a2B" passes and "12G4" fails.
                If CisloCipu Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(CisloCipu, "^[0-9A-F]*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return Roos.GRS(3730)
        End Select
        Return MyBase.Validace(PropertyName)
    End Function
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)

        ' Platna depends on Zacatek, Konec, Blokovano and Zruseno, and JeZrusena depends on
        ' Zruseno. Listeners of those derived properties are notified here, after the base
        ' notification for the changed property.
        Select Case PropertyName
            Case "Zacatek", "Konec", "Blokovano"
                OnPropertyChanged("Platna")
            Case "Zruseno"
                OnPropertyChanged("JeZrusena")
                OnPropertyChanged("Platna")
        End Select
    End Sub
    Protected Overrides Sub OnBeforeSaveOfNewItem()
        MyBase.OnBeforeSaveOfNewItem()

        ' Vydal has no setter, so the login of the logged-in user is written straight into the
        ' row. A non-blank value already there is kept.
        If String.IsNullOrWhiteSpace(Vydal) Then mRow("Vydal") = clsJadroISKAM.GetJadro.PrihlasenyUzivatel.Login
    End Sub
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A card not yet saved shows a fixed text from Roos.GRS in place of its number.
            If IsNew Then Return Roos.GRS(2926) Else Return CisloKarty
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            Return Roos.GRS(211, ": ") & CisloKarty
        End Get
    End Property
    Public ReadOnly Property Platna As Boolean
        Get
            ' Dates are checked against today's midnight. A card starting today at 00:00 is valid,
            ' but one starting today at 10:00 gives Zacatek > Today.Date and is not valid until
            ' tomorrow. Konec makes the card invalid only when it falls before today. Any Zruseno
            ' value, or Blokovano, makes it invalid. Unlike the initial-load query, Zrus is not
            ' checked here.
            If Zacatek > Today.Date OrElse (Konec IsNot Nothing AndAlso Konec.Value < Today.Date) OrElse Zruseno IsNot Nothing OrElse Blokovano Then Return False
            Return True
        End Get
    End Property
    Public ReadOnly Property JeZrusena As Boolean
        Get
            Return Zruseno IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property NazevObjednavkyStravovani As String
        Get
            Return SystemDB.DejNazevObjednavkyStravovaniKuKarte(Me)
        End Get
    End Property
    ''' <summary>
    ''' One instance is shared by all cards. Its lengths match the Left truncations in the
    ''' CisloKarty and CisloCipu setters.
    ''' </summary>
    Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim LoadParams As New LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Karty WHERE 1=1"
        ' Loads no rows. UpravLoadParams below replaces this with the filtered query.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Karty"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "Karty"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colKarty"
        ' Must stay last so the values set in UpravLoadParams replace those assigned above.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public Property Blokovano As Boolean
        Get
            Return CBool(Me("Blokovano"))
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("Blokovano", value) Then Me("Blokovano") = value
        End Set
    End Property
    Public Property CisloCipu As String
        Get
            Return CStr(Me("CisloCipu"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("CisloCipu", value) Then
                ' MenimHodnotuPropertky sees the untruncated value, and only then is it cut to 70
                ' characters, which is MaximalniDelka.CisloCipu.
                If value IsNot Nothing Then value = Left(value, 70)
                Me("CisloCipu") = value
            End If
        End Set
    End Property
    Public Property CisloKarty As String
        Get
            Return CStr(Me("CisloKarty"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("CisloKarty", value) Then
                If value IsNot Nothing Then value = Left(value, 20)
                Me("CisloKarty") = value
            End If
        End Set
    End Property
    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property
    Public Property Firma As clsFirma
        Get
            ' Returns Nothing when the indexer yields Nothing for IDFirmy. Otherwise the firm is
            ' fetched from the shared collection by its Integer key.
            If Me("IDFirmy") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsFirma, Integer).GetItem(CInt(Me("IDFirmy")))
        End Get
        Set(ByVal value As clsFirma)
            ' Unlike the scalar setters, this writes the row directly without
            ' MenimHodnotuPropertky, storing DBNull.Value when no firm is given.
            If value Is Nothing Then Me("IDFirmy") = DBNull.Value Else Me("IDFirmy") = value.ID
        End Set
    End Property
    Public Property Klient As clsKlient
        Get
            If Me("IDKlienti") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlienti")))
        End Get
        Set(ByVal value As clsKlient)
            If value Is Nothing Then Me("IDKlienti") = DBNull.Value Else Me("IDKlienti") = value.ID
        End Set
    End Property
    Public Property TypKarty As clsTypKarty
        Get
            If Me("IDTypyKaret") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsTypKarty, Integer).GetItem(CInt(Me("IDTypyKaret")))
        End Get
        Set(ByVal value As clsTypKarty)
            If value Is Nothing Then Me("IDTypyKaret") = DBNull.Value Else Me("IDTypyKaret") = value.ID
        End Set
    End Property
    Public Property UzivatelZrusil As clsUzivatel
        Get
            ' Users are keyed by Short, so the stored ID is converted with CShort before lookup.
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing Else Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then Me("IDUzivateleZrusil") = DBNull.Value Else Me("IDUzivateleZrusil") = value.ID
        End Set
    End Property
    Public Property Konec As Date?
        Get
            Return CType(Me("Konec"), Date?)
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Konec", value) Then Me("Konec") = value
        End Set
    End Property
    Public ReadOnly Property Vydal As String
        Get
            Return CStr(Me("Vydal"))
        End Get
    End Property
    Public ReadOnly Property Vydano As Date
        Get
            Return CDate(Me("Vydano"))
        End Get
    End Property
    Public Property Zacatek As Date
        Get
            Return CDate(Me("Zacatek"))
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Zacatek", value) Then Me("Zacatek") = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' The Zmenil column holds the user key, and it is converted to Short the same way as
            ' UzivatelZrusil.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    Public ReadOnly Property Zrus As Boolean
        Get
            Return CBool(Me("Zrus"))
        End Get
    End Property
    Public Property Zruseno As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
    End Property
    ''' <summary>
    ''' Gives the property names to notify when a column changes. Foreign-key columns map to their
    ''' object property; for example, a change in IDTypyKaret is reported as TypKarty. Any other
    ''' column keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDFirmy"
                Return New String() {"Firma"}
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDTypyKaret"
                Return New String() {"TypKarty"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
    ''' <summary>
    ''' Holds fixed maximum lengths for string columns. The Friend constructor keeps creation inside
    ''' this assembly, where the shared mDelky instance is made.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()

        End Sub
        Public ReadOnly Property CisloKarty As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property CisloCipu As Integer
            Get
                Return 70
            End Get
        End Property
        Public ReadOnly Property Vydal As Integer
            Get
                Return 30
            End Get
        End Property
    End Class
End Class
