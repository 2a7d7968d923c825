Imports cz.solrovan.common

''' <summary>
''' Třída reprezentující jeden řádek z tabulky UzivateleSkupiny.
'''    Připravovaný Write.vb
'''    Vytvořen k dnešnímu datu 14.2.2013 9:18:39
'''    Na základě MasterSqlTable UzivateleSkupiny dostupném z databáze.
''' </summary>
Public Class clsUzivateleSkupina
    Inherits DataRowBasedObject

#Region "Overrides"
    ''' <summary>
    ''' Upravuje nastavovačem LoadParams, který se bude používat pro load
    ''' </summary>
    ''' <param name="LoadParams"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' Overrides the defaults from GetLoadParams. The shared collection is loaded from the
        ' whole table as AllSharedLocal.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM UzivateleSkupiny"
    End Sub

    ''' <summary>
    ''' Property-specific checks come first. Other properties fall through to the base validation.
    ''' </summary>
    Protected Overrides Function Validace(PropertyName As String) As String
        Select Case PropertyName
            ' In VB string comparison, Nothing equals "", so a missing name is rejected too.
            Case "Nazev" : If Me.Nazev = "" Then Return Roos.GRS(3734) ' Název uživatelské skupiny nesmí být prázdný.
        End Select
        Return MyBase.Validace(PropertyName)
    End Function
#End Region


#Region "ToStringy"

    ''' <summary>
    ''' Toto je postačující text, téměř jako button caption
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' An unsaved group has no name yet, so a fixed resource text is shown instead.
            If Me.IsNew Then Return Roos.GRS(41)
            Return Me.Nazev
        End Get
    End Property

    ''' <summary>
    ''' Toto je text doporučený pro objekty, kterými jsou v ideálním světě spravovány tohoto 
    ''' Jen k tomu připraveným kódem.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            ' The resource text is prefixed to the group name, with ": " passed as the second
            ' argument.
            Return Roos.GRS(40, ": ") & Me.Nazev
        End Get
    End Property


    ''' <summary>
    ''' Built on first read and cached in a Static local.
    ''' </summary>
    Public ReadOnly Property Uzivatele As vcolUzivatele
        Get
            Static mUzivatele As vcolUzivatele = Nothing
            ' Stays Nothing while the group is new, because there is no ID to filter by yet.
            ' Cancelled members are included.
            If Not (Me.IsNew OrElse mUzivatele IsNot Nothing) Then mUzivatele = New vcolUzivatele(Me.ID, True)
            Return mUzivatele
        End Get
    End Property

    Public ReadOnly Property PlatniUzivatele As vcolUzivatele
        Get
            Static mPlatniUzivatele As vcolUzivatele = Nothing
            ' Same caching as Uzivatele, but cancelled members are excluded.
            If Not (Me.IsNew OrElse mPlatniUzivatele IsNot Nothing) Then mPlatniUzivatele = New vcolUzivatele(Me.ID, False)
            Return mPlatniUzivatele
        End Get
    End Property

#End Region

#Region "Max délky a LoadParams"
    '-----------------------------------------------------------------------------------------
    '--------------------------------------- LOAD PARAMS -------------------------------------
    '-----------------------------------------------------------------------------------------
    ''' <summary>
    ''' konstanty pro určení maximální délky jednotlivých položek typu string
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' Struktura s délkami textových polí
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' = 100
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Nazev As Integer
            Get
                ' Matches the nvarchar(100) column. The Nazev setter truncates to this length.
                Return 100
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Vrací LoadParams
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' Defaults on the implicit return value. UpravLoadParams must run after them.
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM UzivateleSkupiny WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UzivateleSkupiny"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "System"
            .TableName = "UzivateleSkupiny"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colUzivateleSkupiny"
        End With
        UpravLoadParams(GetLoadParams)
    End Function
#End Region

#Region "Constructorz"
    ''' <summary>
    ''' Constructor a destructor jsou jen pro zobrazení v Intellisense, žádné zde nejsou!
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        ' Instances are meant to come from the collection's GetItem.
        MyBase.new()
    End Sub

#End Region

#Region "Properties"



    ''' <summary>
    ''' vrací strukturu s maximálními délkami textů
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    ''' <summary>
    ''' hodnota primárního a současně identity klíče nad sloupcem ID (smallint, IDENTITY)
    ''' </summary>
    Public ReadOnly Property ID() As Short
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Sloupec Nazev (nvarchar(100))
    ''' </summary>
    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal Value As String)
            ' The change check gets the untruncated value.
            If Not Me.MenimHodnotuPropertky("Nazev", Value) Then Exit Property
            ' Nothing is stored unchanged. For example, 120 characters become the first 100.
            If Value IsNot Nothing Then Value = Left(Value, MaximalniDelka.Nazev)
            Me("Nazev") = Value
        End Set
    End Property

    ''' <summary>
    ''' Sloupec Zmeneno (datetime)
    ''' </summary>
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    ''' <summary>
    ''' Sloupec Zmenil (smallint)
    ''' </summary>
    <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The column holds a user ID, which is resolved through the shared user collection.
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

#End Region
End Class
