' Maps a read-only row of LOCTypyObjednavekStravovani on the Local connection to an object with a
' Short ID, an abbreviation and a name, and supplies its Short-keyed collection. GetLoadParams
' hands the queries and table to the base class, and the properties only read columns through its
' default indexer.
Imports cz.solrovan.common
Public Class clsLOCTypObjednavkyStravovani
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim loadParams As New LoadParams
        With loadParams
            ' WHERE 1=1 matches every row; TOP 0 fetches only the column layout.
            .LoadCommandForAllMembers = "SELECT * FROM LOCTypyObjednavekStravovani WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCTypyObjednavekStravovani"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCTypyObjednavekStravovani"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCTypyObjednavekStravovani"
        End With
        UpravLoadParams(loadParams)
        Return loadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Short
        Get
            ' CShort throws an OverflowException if the stored ID lies outside -32768 to 32767.
            Return CShort(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property Zkratka As String
        Get
            Return CStr(Me("Zkratka"))
        End Get
    End Property

    Public ReadOnly Property Nazev As String
        Get
            Return CStr(Me("Nazev"))
        End Get
    End Property

    ''' <summary>
    ''' Column lengths for callers, reached through the shared mDelky instance via MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka As Integer = 6
        Public ReadOnly Property Nazev As Integer = 64
    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu
End Class

Public Class colLOCTypyObjednavekStravovani
    Inherits TableBasedCollection(Of clsLOCTypObjednavkyStravovani, Short)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
