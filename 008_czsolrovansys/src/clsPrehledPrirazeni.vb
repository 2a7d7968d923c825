Imports cz.solrovan.common

''' <summary>
''' Přiřazení přehledu skupině uživatelů nebo uživateli (tabulka PrehledyPrirazeni).
''' </summary>
Public Class clsPrehledPrirazeni
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Load settings for DataRowBasedObject. The TOP 0 query returns the table's columns with no
    ''' rows, while the member query with WHERE 1=1 selects every row. UpravLoadParams runs last,
    ''' after every field above is set.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As New DataRowBasedObject.LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM PrehledyPrirazeni WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PrehledyPrirazeni"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "PrehledyPrirazeni"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colPrehledyPrirazeni"
        UpravLoadParams(LP)
        Return LP
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the row's ID column, the same one named as the primary key for queries, and converts
    ''' it to Short.
    ''' </summary>
    Public ReadOnly Property ID As Short
        Get
            Return Me("ID")
        End Get
    End Property
End Class
