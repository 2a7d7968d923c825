' Maps three tables reached through the "System" connection onto row-backed objects and
' collections: active terminals, card types and account types. Each cls class fills a LoadParams
' in GetLoadParams and then passes it to UpravLoadParams, which adjusts it last. Properties read
' and write columns through Item. Most setters first ask MenimHodnotuPropertky and return without
' writing when it answers False, and every string setter cuts its value to the length that the
' nested DelkyRetezcu also reports. The col classes hand out shared instances over
' SharedDataTable, and the vcol classes add filtered, sorted views of the same rows.
Imports System.Data.SqlClient
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos

Public Class clsTerminalAktivni
    Inherits DataRowBasedObject
#Region "Constructors"
    ''' <summary>
    ''' Column length limits for this class; Rozliseni reports 20, the same number the Rozliseni
    ''' setter passes to Left, so the two must be changed together.
    ''' </summary>
    Class DelkyRetezcu
        Friend Sub New()

        End Sub
        Public ReadOnly Property Rozliseni As Integer
            Get
                Return 20
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A single shared instance serves every object, because the lengths are constants.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

#End Region 'Constructors

#Region "properties"
    'Aktualizovan, ID,IDTerminaly,IDUzivatelePrihlasen,LastChecked,Prihlasen,Rozliseni,SoucasnaVerze,Zmeneno,Zmenil
    Public Property Aktualizovan As Boolean
        Get
            Return Item("Aktualizovan")
        End Get
        Set(value As Boolean)
            ' A False answer from MenimHodnotuPropertky ends the setter with the row untouched;
            ' the same check guards every plain setter below.
            If Not MenimHodnotuPropertky("Aktualizovan", value) Then Exit Property
            Item("Aktualizovan") = value
        End Set
    End Property 'Aktualizovan


    Public ReadOnly Property ID As Short
        Get
            Return Item("ID")
        End Get
    End Property 'ID


    Public Property Terminal As clsTerminal
        Get
            ' When Item yields Nothing no lookup is made; otherwise the stored ID is resolved to
            ' an object through the shared colTerminaly collection.
            If Item("IDTerminaly") Is Nothing Then Return Nothing
            Return colTerminaly.GetItem(Item("IDTerminaly"))
        End Get
        Set(value As clsTerminal)
            ' Clearing the terminal writes DBNull.Value, so the column becomes a database null;
            ' this setter writes without consulting MenimHodnotuPropertky.
            If value Is Nothing Then
                Item("IDTerminaly") = DBNull.Value
            Else
                Item("IDTerminaly") = value.ID
            End If
        End Set
    End Property 'Terminal
    <PopisParametru(Nazvy.Cleny.UzivatelPrihlasen)> _
    Public Property UzivatelPrihlasen As clsUzivatel
        Get
            If Item("IDUzivatelePrihlasen") Is Nothing Then Return Nothing
            ' The stored user ID is resolved through colUzivatele, so the getter returns a live
            ' user object rather than the raw key.
            Return colUzivatele.GetItem(Item("IDUzivatelePrihlasen"))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Item("IDUzivatelePrihlasen") = DBNull.Value
            Else
                Item("IDUzivatelePrihlasen") = value.ID
            End If
        End Set
    End Property 'UzivatelPrihlasen

    Public Property LastChecked As DateTime?
        Get
            Return DirectCast(Item("LastChecked"), DateTime?)
        End Get
        Set(value As DateTime?)
            If Not MenimHodnotuPropertky("LastChecked", value) Then Exit Property
            Item("LastChecked") = value
        End Set
    End Property 'LastChecked

    Public Property Prihlasen As Boolean
        Get
            Return Item("Prihlasen")
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("Prihlasen", value) Then Exit Property
            Item("Prihlasen") = value
        End Set
    End Property 'Prihlasen


    Public Property Rozliseni As String
        Get
            Return Item("Rozliseni")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Rozliseni", value) Then Exit Property
            ' The change check above sees the value as passed; only then is it cut, so a
            ' 25-character resolution string is stored as its first 20 characters.
            If value IsNot Nothing Then value = Left(value, 20)
            Item("Rozliseni") = value
        End Set
    End Property 'Rozliseni

    Public Property SoucasnaVerze As DateTime?
        Get
            Return DirectCast(Item("SoucasnaVerze"), DateTime?)
        End Get
        Set(value As DateTime?)
            If Not MenimHodnotuPropertky("SoucasnaVerze", value) Then Exit Property
            Item("SoucasnaVerze") = value
        End Set
    End Property 'SoucasnaVerze


    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return Item("Zmeneno")
        End Get
    End Property

    <PopisParametru(Nazvy.Cleny.zmeneno_kym)> _
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' The Zmenil column holds the ID of the user who last changed the row, converted to
            ' Short before the colUzivatele lookup.
            Return colUzivatele.GetItem(CShort(Item("Zmenil")))
        End Get
    End Property 'Zmenil


    Public ReadOnly Property OnLine As Boolean
        Get
            ' Online means checked less than 7 minutes ago by local time: checked 5 minutes ago
            ' gives True, 8 minutes ago gives False, and no LastChecked value at all gives False.
            If LastChecked.HasValue AndAlso Now.Subtract(LastChecked.Value).TotalMinutes < 7 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region 'properties

#Region "Metody DB"

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

        ' 1=1 matches every row, and TOP 0 returns the table's columns with no rows, so the
        ' initial load builds an empty table with the right schema.
        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM TerminalyAktivni WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TerminalyAktivni"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"
        GetLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        GetLoadParams.ConnectionName = "System"
        GetLoadParams.TableName = "TerminalyAktivni"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True
        GetLoadParams.CollectionName = "colTerminalyAktivni"
        ' Called last so the override can replace anything set above. Here it changes the load
        ' type to LargeOnDemandUpdateIfPossible, so the value set earlier does not survive.
        UpravLoadParams(GetLoadParams)
    End Function 'GetLoadParams

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' The base adjustments run first and the load type is set afterwards, so this override
        ' decides it whatever the base sets.
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Maps the foreign-key columns to the properties that expose them as objects, e.g. a
        ' change in IDTerminaly is reported as a change of Terminal; any other column name is
        ' returned unchanged.
        Select Case ColumnName
            Case "IDTerminaly"
                Return {"Terminal"}
            Case "IDUzivatelePrihlasen"
                Return {"UzivatelPrihlasen"}
            Case Else
                Return {ColumnName}
        End Select
    End Function


#End Region 'Metody DB

#Region "Konstruktor"

    ''' <summary>
    ''' Public only so the collection can create instances; the Obsolete attribute flags every other
    ''' call site, and objects are meant to come from the collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

#End Region 'Konstruktor
End Class 'clsTerminalAktivni

Public Class colTerminalyAktivni
    Inherits TableBasedCollection(Of clsTerminalAktivni, Short)


    Public Shared Function DejTerminalAktivni(Terminal As clsTerminal) As clsTerminalAktivni
        ' Looks for an already loaded row of the terminal in the shared table; if several match,
        ' the first is taken.
        Dim DR() As DataRow = SharedDataTable.Select("IDTerminaly=" & Terminal.ID)
        Dim ID As Integer
        If DR.Length = 0 Then
            ' No loaded row for this terminal, so the database layer is asked for the ID of its
            ' active-terminal record.
            ID = SystemDB.DejIDTerminalAktivni(Terminal.ID)
        Else
            ID = DR(0)("ID")
        End If
        ' Either path ends in an ID, which GetItem turns into the object.
        Return GetItem(ID)
    End Function

    Public Shared Function DejAktivniTerminaly() As vcolTerminalyAktivni
        ' The Static local is created on the first call and the same view instance is returned on
        ' every later call.
        Static aktivni As New vcolTerminalyAktivni
        Return aktivni
    End Function

#Region "konstruktor"
    Public Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)

    End Sub 'New
#End Region 'konstruktor
End Class 'colTerminalyAktivni

Public Class vcolTerminalyAktivni
    Inherits ViewBasedCollection(Of clsTerminalAktivni, Short)

#Region "konstruktor"

    Friend Sub New()
        ' The view shows only logged-in terminals (Prihlasen=1), newest change first.
        MyBase.New("Prihlasen=1", "Zmeneno DESC")
    End Sub

#End Region 'konstruktor
End Class 'vcolTerminalyAktivni

Public Class clsTypKarty
    Inherits DataRowBasedObject

#Region "Konstruktor"
#Region "parametry a metody DB"
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

        ' The initial-load command set here is replaced in UpravLoadParams.
        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM TypyKaret WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyKaret"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"
        GetLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        GetLoadParams.ConnectionName = "System"
        GetLoadParams.TableName = "TypyKaret"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True
        GetLoadParams.CollectionName = "colTypyKaret"
        UpravLoadParams(GetLoadParams)
    End Function 'GetLoadParams

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        ' Unlike the TOP 0 command in GetLoadParams, this loads every card type at start, which
        ' suits the SmallStatic load type; no base adjustment is called first.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyKaret"
    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' An unsaved object shows the localized new-card-type text instead of its possibly
            ' empty Popis.
            If IsNew Then Return GRS(Nazvy.PopisyPolozekMastru.NovyTypKarty)
            Return Popis
        End Get
    End Property 'ToStringP

    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            ' Prefixes the description with the localized "type" label and ": ".
            Return GRS(Nazvy.Cleny.Typ, ": ") & Popis
        End Get
    End Property 'ToStringPvP

    Protected Overrides Function Validace(PropertyName As String) As String
        Select Case PropertyName
            Case "Zkratka"
                ' Both Nothing and an empty string produce the localized message; any other
                ' property, or a filled Zkratka, falls through to the base validation.
                If Zkratka Is Nothing OrElse Zkratka = "" Then Return GRS(ng.ZkratkaTypuKarty)
        End Select
        Return MyBase.Validace(PropertyName)
    End Function

#End Region 'parametry a metody DB

#Region "Konstruktor"
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub 'New
#End Region 'Konstruktor

#End Region 'konstruktor

#Region "properties"
    ''' <summary>
    ''' Limits for card types: Zkratka 3 and Popis 50, matching the Left calls in the setters.
    ''' </summary>
    Class DelkyRetezcu
        Friend Sub New()

        End Sub
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property Popis As Integer
            Get
                Return 50
            End Get
        End Property
    End Class 'DelkyRetezcu

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return Item("ID")
        End Get
    End Property 'ID

    Public Property Popis As String
        Get
            Return Item("Popis")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Popis", value) Then Exit Property
            ' A description longer than 50 characters is stored cut to its first 50.
            If value IsNot Nothing Then value = Left(value, 50)
            Item("Popis") = value
        End Set
    End Property
    Public Property Zkratka As String
        Get
            Return Item("Zkratka")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Zkratka", value) Then Exit Property
            ' Cut to 3 characters, so "ABCD" is stored as "ABC".
            If value IsNot Nothing Then value = Left(value, 3)
            Item("Zkratka") = value
        End Set
    End Property 'Zkratka
    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return Item("Zmeneno")
        End Get
    End Property 'Zmeneno

    <PopisParametru(Nazvy.Cleny.zmeneno_kym)> _
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' Resolves the stored editor ID, converted to Short, through colUzivatele.
            Return colUzivatele.GetItem(CShort(Item("Zmenil")))
        End Get
    End Property 'Zmenil

#End Region 'properties
End Class 'clsTypKarty

Public Class colTypyKaret
    Inherits TableBasedCollection(Of clsTypKarty, Integer)

#Region "SHARED"

    ''' <summary>
    ''' Created eagerly when the class is first used, over the shared table loaded by clsTypKarty's
    ''' parameters.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colTypyKaret(SharedDataTable)
    Shared ReadOnly Property DejTypyKaret As colTypyKaret
        Get
            Return mMyCollection
        End Get
    End Property

#End Region 'SHARED

#Region "konstruktor"

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub 'New

#End Region 'konstruktor
End Class 'colTypyKaret

Public Class clsTypKonta
    Inherits DataRowBasedObject

#Region "Konstruktor"
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM TypyKont WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyKont"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"
        GetLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        GetLoadParams.ConnectionName = "System"
        GetLoadParams.TableName = "TypyKont"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True
        GetLoadParams.CollectionName = "colTypyKont"
        UpravLoadParams(GetLoadParams)
    End Function 'GetLoadParams

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' Base adjustments run first, then the SmallStatic load type is applied on top of them.
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    End Sub 'UpravLoadParams

#Region "Popisky"

    Public Overrides ReadOnly Property ToStringP As String
        Get
            If IsNew Then Return GRS(Nazvy.DalsiPopisky.NovyTypUctu)
            Return Nazev
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            ' Builds on ToStringP, so an unsaved account type shows the label followed by the
            ' new-type text.
            Return GRS(Nazvy.Cleny.nazev_typu, ": ") & ToStringP
        End Get
    End Property 'ToStringPvP

#End Region 'Popisky

#Region "chovani  objektu"
    Public ReadOnly Property JeUzivatelske As Boolean
        Get
            ' IDs from 10 upward count as user-defined: ID 9 gives False, ID 10 gives True; the
            ' same threshold filters vcolTypyKont.UzivatelskeTypyKont.
            Return ID >= 10
        End Get
    End Property
#End Region 'chovani objektu
    Protected Overrides Function Validace(PropertyName As String) As String
        Select Case PropertyName
            Case "Nazev"
                If Nazev Is Nothing OrElse Nazev = "" Then Return GRS(ng.NazevTypuKonta)
            Case "Zkratka"
                ' The empty-Zkratka case reuses the card-type abbreviation message.
                If Zkratka Is Nothing OrElse Zkratka = "" Then Return GRS(ng.ZkratkaTypuKarty)
        End Select
        Return MyBase.Validace(PropertyName)
    End Function

#End Region 'Konstruktor

#Region "Konstruktor"
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub 'New
#End Region 'Konstruktor

#Region "properties"
    ''' <summary>
    ''' Limits for account types: Zkratka 3, Nazev 50, ProTypySluzeb 40, each matching the Left call
    ''' in its setter.
    ''' </summary>
    Class DelkyRetezcu
        Friend Sub New()

        End Sub
        Public ReadOnly Property Zkratka As Integer
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property ProTypySluzeb As Integer
            Get
                Return 40
            End Get
        End Property
    End Class 'DelkyRetezcu

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property


    Public ReadOnly Property ID As Short
        Get
            Return Item("ID")
        End Get
    End Property 'ID

    Public Property NastavovatInkasemNa As Decimal?
        Get
            ' A database null comes back as an empty Decimal?, meaning no value is set.
            Return DirectCast(Item("NastavovatInkasemNa"), Decimal?)
        End Get
        Set(value As Decimal?)
            If Not MenimHodnotuPropertky("NastavovatInkasemNa", value) Then Exit Property
            Item("NastavovatInkasemNa") = value
        End Set
    End Property 'NastavovatInkasemNa
    Public Property Nazev As String
        Get
            Return Item("Nazev")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 50)
            Item("Nazev") = value
        End Set
    End Property 'Nazev

    Public Property ProTypySluzeb As String
        Get
            Return Item("ProTypySluzeb")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("ProTypySluzeb", value) Then Exit Property
            ' A list longer than 40 characters is stored cut to its first 40.
            If value IsNot Nothing Then value = Left(value, 40)
            Item("ProTypySluzeb") = value
        End Set
    End Property 'ProTypySluzeb

    Public Property Zkratka As String
        Get
            Return Item("Zkratka")
        End Get
        Set(value As String)
            If Not MenimHodnotuPropertky("Zkratka", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 3)
            Item("Zkratka") = value
        End Set
    End Property 'Zkratka

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return Item("Zmeneno")
        End Get
    End Property 'Zmeneno

    <PopisParametru(Nazvy.Cleny.zmeneno_kym)> _
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' Same editor lookup as the other classes: the Zmenil ID is converted to Short and
            ' resolved through colUzivatele.
            Return colUzivatele.GetItem(CShort(Item("Zmenil")))
        End Get
    End Property 'Zmenil

#End Region 'properties
End Class 'clsTypKonta

Public Class colTypyKont
    Inherits TableBasedCollection(Of clsTypKonta, Short)

#Region "SHARED"

    Private Shared mMyCol As colTypyKont = Nothing
    Shared ReadOnly Property DejTypyKont As colTypyKont
        Get
            ' Built lazily on first access and reused after that.
            If mMyCol Is Nothing Then
                mMyCol = New colTypyKont(SharedDataTable)
                ' Sets the shared table's default view to ID order when the collection is first
                ' built.
                SharedDataTable.DefaultView.Sort = "ID"
            End If
            Return mMyCol
        End Get
    End Property

#End Region 'SHARED

#Region "konstruktor"
    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub 'New

#End Region 'konstruktor
End Class 'colTypyKont

Public Class vcolTypyKont
    Inherits ViewBasedCollection(Of clsTypKonta, Short)

    Private Shared mUzivatelskeTypyKont As vcolTypyKont

    Shared ReadOnly Property UzivatelskeTypyKont As vcolTypyKont
        Get
            Return mUzivatelskeTypyKont
        End Get
    End Property

#Region "konstruktor"

    ''' <summary>
    ''' Private, so the only instances are the ones created inside this class.
    ''' </summary>
    Private Sub New(RowFiltr As String)
        MyBase.New(RowFiltr, "ID")
    End Sub 'New

    Shared Sub New()
        ' The shared constructor builds the single user-defined view: rows with ID 10 or more,
        ' sorted by ID.
        mUzivatelskeTypyKont = New vcolTypyKont("ID>=10")
    End Sub

#End Region 'konstruktor
End Class 'vcolTypyKont
