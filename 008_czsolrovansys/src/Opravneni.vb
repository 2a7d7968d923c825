' Gives read-only access to permissions and permission groups, with each row wrapped by a
' DataRowBasedObject and kept in shared tables. Both tables are filled from the same XML string
' from clsOpravneni.DejData, and each table's name picks out its own elements. The view
' collections filter these shared tables, permissions by group ID and groups by DLL ordered by
' Poradi. Groups reach their permissions through Prava, and permissions reach back to their group
' through colSkupinyPrav.
Imports cz.solrovan.common

''' <summary>
''' Objekt pro jedno právo
''' </summary>
''' <remarks></remarks>
Public Class clsPravo
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Rows are keyed by ID and loaded as a small static shared collection that has no Zmenil or
    ''' Zmeneno columns. UpravLoadParams adjusts the parameters last.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Try
            GetLoadParams = New LoadParams()
            GetLoadParams.PrimaryKeyNameForQuery = "ID"
            GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStaticNoUpdate
            GetLoadParams.HasValue = True
            GetLoadParams.HasColumnZmenil = False
            GetLoadParams.HasColumnZmeneno = False
            UpravLoadParams(GetLoadParams)
        Catch ex As Exception
            Throw
        End Try
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        SetAutoCommit(True)
    End Sub

    Public ReadOnly Property ID As Int16
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Skupina As clsSkupinaPrav
        Get
            ' Each read resolves the stored IDSkupiny through the shared group collection, so the
            ' group is not cached here.
            Return colSkupinyPrav.GetItem(CInt(Me("IDSkupiny")))
        End Get

    End Property

    Public ReadOnly Property Kod As String
        Get
            Return Me("Kod")
        End Get
    End Property

    Private ReadOnly Property NazevROOS As Integer
        Get
            Return Me("NazevROOS")
        End Get
    End Property

    Public ReadOnly Property Nazev As String
        Get
            ' The row stores only the integer NazevROOS, which is passed to Roos.GRS to get the
            ' returned text.
            Return Roos.GRS(NazevROOS)
        End Get
    End Property

End Class

''' <summary>
''' Kolekce právo
''' </summary>
''' <remarks></remarks>
Public Class colPrava
    Inherits TableBasedCollection(Of clsPravo, Int16)

    Shared Sub New()
        ' Registers NactiPrava as the initializer of the shared permissions table.
        mSharedTableInitializator = AddressOf NactiPrava
    End Sub

    Private Shared Function NactiPrava() As DataTable
        Dim NewTable As New DataTable

        ' The columns are declared before ReadXml so that values are parsed into these types. The
        ' table name Prava decides which elements of the shared XML become rows.
        NewTable.Columns.Add("ID", GetType(Int16))
        NewTable.Columns.Add("IDSkupiny", GetType(Int16))
        NewTable.Columns.Add("NazevROOS", GetType(Integer))
        NewTable.TableName = "Prava"

        Dim reader As System.IO.StringReader = New System.IO.StringReader(clsOpravneni.DejData())
        NewTable.ReadXml(reader)
        ' Marks the loaded rows as unchanged, so they count as original data and not as pending
        ' inserts.
        NewTable.AcceptChanges()

        Return NewTable
    End Function

    Public Shared Sub DoNothing()

    End Sub

End Class

''' <summary>
''' View Kolekce právo
''' </summary>
''' <remarks></remarks>
Public Class vcolPrava
    Inherits ViewBasedCollection(Of clsPravo, Int16)

    Shared Sub New()
        colPrava.DoNothing() 'kvůli jistotě volání shared konstruktoru - jako garance překompilace při změně tabulky!
    End Sub

    Public Sub New(Skupina As clsSkupinaPrav)
        ' Builds a filter on the shared table with no sort order; for example, group ID 3 gives
        ' IDSkupiny=3.
        MyBase.New("IDSkupiny=" & Skupina.ID, "")
    End Sub

End Class

''' <summary>
''' Objekt pro jednu skupinu oprávnění
''' </summary>
''' <remarks></remarks>
Public Class clsSkupinaPrav
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As LoadParams
        Try
            GetLoadParams = New LoadParams()
            GetLoadParams.PrimaryKeyNameForQuery = "ID"
            GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStaticNoUpdate
            GetLoadParams.HasValue = True
            GetLoadParams.HasColumnZmenil = False
            GetLoadParams.HasColumnZmeneno = False
            UpravLoadParams(GetLoadParams)
        Catch ex As Exception
            Throw
        End Try
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        SetAutoCommit(True)
    End Sub

    Public ReadOnly Property ID As Int16
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property DLL As String
        Get
            Return Me("DLL")
        End Get
    End Property

    Public ReadOnly Property Poradi As Byte
        Get
            Return Me("Poradi")
        End Get
    End Property

    Private ReadOnly Property NazevROOS As Integer
        Get
            Return Me("NazevROOS")
        End Get
    End Property

    Public ReadOnly Property Nazev As String
        Get
            Return Roos.GRS(NazevROOS)
        End Get
    End Property

    Public ReadOnly Property Prava As vcolPrava
        Get
            ' A Static local in an instance property exists once per object, so each group creates
            ' its view on first read and returns the same one after that.
            Static NactenaData As vcolPrava = New vcolPrava(Me)
            Return NactenaData
        End Get
    End Property


End Class

''' <summary>
''' Kolekce skupin oprávnění
''' </summary>
''' <remarks></remarks>
Public Class colSkupinyPrav
    Inherits TableBasedCollection(Of clsSkupinaPrav, Int16)

    Shared Sub New()
        ' Registers NactiSkupiny as the initializer of the shared groups table, in the same way as
        ' colPrava.
        mSharedTableInitializator = AddressOf NactiSkupiny
    End Sub

    Private Shared Function NactiSkupiny() As DataTable
        Dim NewTable As New DataTable

        NewTable.Columns.Add("ID", GetType(Int16))
        NewTable.Columns.Add("DLL", GetType(String))
        NewTable.Columns.Add("Poradi", GetType(Byte))
        NewTable.Columns.Add("NazevROOS", GetType(Integer))
        ' Reads the same XML as the permissions, but the table name Skupiny takes only the group
        ' elements.
        NewTable.TableName = "Skupiny"

        Dim reader As System.IO.StringReader = New System.IO.StringReader(clsOpravneni.DejData())
        NewTable.ReadXml(reader)
        NewTable.AcceptChanges()

        Return NewTable
    End Function


    Public Shared Sub DoNothing()

    End Sub

End Class

Public Class vcolSkupinyPrav
    Inherits ViewBasedCollection(Of clsSkupinaPrav, Int16)

    Shared Sub New()
        colSkupinyPrav.DoNothing() 'kvůli jistotě volání shared konstruktoru - jako garance překompilace při změně tabulky!
    End Sub

    Public Sub New(Modul As clsModul)
        ' Single quotes in the DLL name are doubled to keep the filter literal intact, so a'b
        ' becomes DLL='a''b'. Groups come back sorted by Poradi.
        MyBase.New("DLL='" & Replace(Modul.DLL, "'", "''") & "'", "Poradi")
    End Sub

End Class
