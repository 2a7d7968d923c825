Imports cz.solrovan.common
''' <summary>
''' Třída reprezentující jeden řádek z tabulky Zdroje.
'''    Připravovaný Write.vb
'''    Vytvořen k dnešnímu datu 27.9.2013 16:18:34
'''    Na základě MasterSqlTable Zdroje dostupném z databáze.
''' </summary>
Public Class clsZdroj
    Inherits DataRowBasedObject

#Region "Overrides"
    ''' <summary>
    ''' Upravuje nastavovačem LoadParams, který se bude používat pro load
    ''' </summary>
    ''' <param name="LoadParams"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' Runs last in GetLoadParams and overrides its defaults. The shared collection is then
        ' filled from the whole Zdroje table, not the empty TOP 0 result.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Zdroje"
    End Sub

    ''' <summary>
    ''' Names of the properties that validation requires to be non-empty. They must match the
    ''' property names exactly.
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        Return New String() {"Zdroj", "Popis"}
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
            ' A row not yet saved has no code or description, so a fixed resource text is shown
            ' instead.
            If Me.IsNew Then Return Roos.GRS(58)
            Return Me.CisloPopis
        End Get
    End Property

    ''' <summary>
    ''' Popis zdroje
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CisloPopis As String
        Get
            ' Code and description joined by one space. For example, Zdroj "A1" and Popis "Grant"
            ' give "A1 Grant".
            Return Me.Zdroj & " " & Me.Popis
        End Get
    End Property

    ''' <summary>
    ''' Popis zdroje
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return Me.CisloPopis
    End Function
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
        ''' Matches the nvarchar(20) column. The Zdroj setter truncates to this length.
        ''' </summary>
        Public ReadOnly Property Zdroj As Integer
            Get
                Return 20
            End Get
        End Property

        Public ReadOnly Property Popis As Integer
            Get
                ' Matches the nvarchar(200) column. The Popis setter truncates to this length.
                Return 200
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Vrací LoadParams
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        ' Sets the defaults on the implicit return value. UpravLoadParams must run after them,
        ' because it overrides the load type and initial command.
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Zdroje WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Zdroje"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "System"
            .TableName = "Zdroje"
            .HasValue = True
            ' These two flags correspond to the read-only Zmenil and Zmeneno properties below.
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colZdroje"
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
    ''' hodnota primárního a současně identity klíče nad sloupcem ID (int, IDENTITY)
    ''' </summary>
    Public ReadOnly Property ID() As Short
        Get
            ' Returned as Short to match the Short key type of colZdroje.
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Sloupec Popis (nvarchar(200))
    ''' </summary>
    Public Property Popis() As String
        Get
            Return Me("Popis")
        End Get
        Set(ByVal Value As String)
            ' The change check gets the untruncated value, before Left shortens it.
            If Not Me.MenimHodnotuPropertky("Popis", Value) Then Exit Property
            ' Nothing is stored unchanged. Longer text is cut: 250 characters become the first
            ' 200.
            If Value IsNot Nothing Then Value = Left(Value, MaximalniDelka.Popis)
            Me("Popis") = Value
        End Set
    End Property

    ''' <summary>
    ''' Sloupec Uhrazovat (bit)
    ''' </summary>
    Public Property Uhrazovat() As Boolean
        Get
            Return Me("Uhrazovat")
        End Get
        Set(ByVal Value As Boolean)
            If Not Me.MenimHodnotuPropertky("Uhrazovat", Value) Then Exit Property
            Me("Uhrazovat") = Value
        End Set
    End Property

    ''' <summary>
    ''' Sloupec Zdroj (nvarchar(20))
    ''' </summary>
    Public Property Zdroj() As String
        Get
            Return Me("Zdroj")
        End Get
        Set(ByVal Value As String)
            If Not Me.MenimHodnotuPropertky("Zdroj", Value) Then Exit Property
            ' Nothing is stored unchanged. For example, 25 characters become the first 20.
            If Value IsNot Nothing Then Value = Left(Value, MaximalniDelka.Zdroj)
            Me("Zdroj") = Value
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
