' Links a product to a TS tab type through one row of LOCZalozkyTSProduktu, read over the Local
' connection. Both links are stored as IDs and resolved on each read through the shared
' collections: clsLOCProdukt keyed by Integer, and clsLOCTypZalozkyTS keyed by Int16, as
' colLOCTypyZalozekTS is. GetLoadParams builds the load settings, and UpravLoadParams finishes
' them. TranslateColumnNameToProperty maps each ID column to the property that resolves it.
Imports cz.solrovan.common
Public Class clsLOCZalozkaTSProduktu
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Applied last in GetLoadParams. It makes the collection SmallStatic and fully loads
    ''' LOCZalozkyTSProduktu on the initial load.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCZalozkyTSProduktu WHERE 1=1"
    End Sub

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM LOCZalozkyTSProduktu WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCZalozkyTSProduktu"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.ConnectionName = "Local"
        LoadParams.TableName = "LOCZalozkyTSProduktu"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = False
        LoadParams.HasColumnZmeneno = False
        LoadParams.CollectionName = "colLOCZalozkyTSProduktu"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    ''' <summary>
    ''' Marked Obsolete, so any direct call is flagged. Instances are meant to come from the
    ''' collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

    End Sub

    Public ReadOnly Property ID() As Int32
        Get
            Return Me.Item("ID")
        End Get
    End Property

    ''' <summary>
    ''' Produkt, který je povoleno zobrazit v sestavě hodnot objednávek stravování.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LOCProdukt() As clsLOCProdukt
        Get
            ' A missing ID returns Nothing. The lookup runs again on each read, so no resolved
            ' object is kept in this instance.
            If Me.Item("IDLOCProdukty") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsLOCProdukt, Integer).GetItem(Me.Item("IDLOCProdukty"))
        End Get
    End Property

    ''' <summary>
    ''' Typ záložky tabulkové sestavy, ve kterém se tento produkt má zobrazit.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LOCTypZalozkyTS() As clsLOCTypZalozkyTS
        Get
            ' The same null check applies, and the ID is passed to the Int16-keyed collection that
            ' colLOCTypyZalozekTS also uses.
            If Me.Item("IDLOCTypyZalozekTS") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsLOCTypZalozkyTS, Int16).GetItem(Me.Item("IDLOCTypyZalozekTS"))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            ' Each ID column is given the name of the property that resolves it, so bindings on
            ' LOCProdukt and LOCTypZalozkyTS are the ones named when it changes.
            Case "IDLOCProdukty" : Return {"LOCProdukt"}
            Case "IDLOCTypyZalozekTS" : Return {"LOCTypZalozkyTS"}
            ' All other columns, ID included, keep their own name.
            Case Else : Return {ColumnName}
        End Select
    End Function

End Class
