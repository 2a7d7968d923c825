' Maps a row of the LOCSlozeneVydeje table on the Local connection to an object and supplies its
' Guid-keyed collection. Each row carries its own Guid ID, a raw IDLOCOdbery Guid, a product
' reference resolved from the shared clsLOCProdukt collection, and the JePreneseno flag.
' GetLoadParams hands the queries and table to the base class, which the properties then read
' through.
Imports cz.solrovan.common
Public Class clsLOCSlozenyVydej
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim loadParams As New LoadParams
        With loadParams
            ' WHERE 1=1 matches every row; TOP 0 below fetches only the column layout.
            .LoadCommandForAllMembers = "SELECT * FROM LOCSlozeneVydeje WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCSlozeneVydeje"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCSlozeneVydeje"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCSlozeneVydeje"
        End With
        UpravLoadParams(loadParams)
        Return loadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property ID As Guid
        Get
            Return DirectCast(Me("ID"), Guid)
        End Get
    End Property

    ''' <summary>
    ''' This is kept as a raw Guid; unlike LOCProdukt, it is not resolved to an object.
    ''' </summary>
    Public Property IDLOCOdbery As Guid
        Get
            Return DirectCast(Me("IDLOCOdbery"), Guid)
        End Get
        Set(ByVal value As Guid)
            Me("IDLOCOdbery") = value
        End Set
    End Property

    Public Property LOCProdukt As clsLOCProdukt
        Get
            ' Returns Nothing when the indexer yields Nothing; otherwise the Integer key is looked
            ' up in the shared clsLOCProdukt collection, and the setter stores DBNull.Value for
            ' Nothing.
            If Me("IDLOCProdukty") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsLOCProdukt, Integer).GetItem(CInt(Me("IDLOCProdukty")))
            End If
        End Get
        Set(ByVal value As clsLOCProdukt)
            If value Is Nothing Then
                Me("IDLOCProdukty") = DBNull.Value
            Else
                Me("IDLOCProdukty") = value.ID
            End If
        End Set
    End Property
    Public Property JePreneseno As Boolean
        Get
            Return CBool(Me("JePreneseno"))
        End Get
        Set(ByVal value As Boolean)
            Me("JePreneseno") = value
        End Set
    End Property


    ''' <summary>
    ''' Routes the IDLOCProdukty column to the LOCProdukt property that reads it; every other column
    ''' keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCProdukty" : Return New String() {NameOf(LOCProdukt)}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
End Class

Public Class colLOCSlozeneVydeje
    Inherits TableBasedCollection(Of clsLOCSlozenyVydej, Guid)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
