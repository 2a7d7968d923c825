' Maps a row of LOCStromProduktu on the Local connection to an object and supplies its
' Integer-keyed collection. Every data property has only a getter, so through this class the table
' is read but not written. IDStromProduktuSkupina and Poradi come back as nullable values.
Imports cz.solrovan.common
Public Class clsLOCStromProduktu
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim loadParams As New LoadParams
        With loadParams
            ' WHERE 1=1 matches every row; TOP 0 fetches the column layout with no rows.
            .LoadCommandForAllMembers = "SELECT * FROM LOCStromProduktu WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCStromProduktu"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCStromProduktu"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCStromProduktu"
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

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property IDStromProduktuSkupina As Integer?
        Get
            ' The column value must be a boxed Integer or Nothing; any other type makes DirectCast
            ' throw.
            Return DirectCast(Me("IDStromProduktuSkupina"), Integer?)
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

    Public ReadOnly Property Poradi As Byte?
        Get
            ' Poradi is a nullable Byte, so it holds values from 0 to 255.
            Return DirectCast(Me("Poradi"), Byte?)
        End Get
    End Property

    ''' <summary>
    ''' Column lengths are shared through MaximalniDelka for callers, since this class has no
    ''' setters to enforce them.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka As Integer = 6
        Public ReadOnly Property Nazev As Integer = 64
    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu
End Class

Public Class colLOCStromProduktu
    Inherits TableBasedCollection(Of clsLOCStromProduktu, Integer)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
