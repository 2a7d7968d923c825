' Gives read-only access to one LOCVzorceMenu row, read over the Local connection: a product link,
' two formula texts and an optional ID. GetLoadParams fills in the settings for the shared
' collection. UpravLoadParams, called at its end, finishes them after first letting the base class
' apply its own changes. TranslateColumnNameToProperty maps the product-ID column to LOCProdukt,
' the property that resolves it.
Imports cz.solrovan.common
Public Class clsLOCVzorecMenu
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' The base adjustments run first, so the two assignments below override anything the base
        ' sets for the load type or the initial query.
        MyBase.UpravLoadParams(LoadParams)

        ' SmallStatic replaces the LargeLoadInAdvance set in
        ' GetLoadParams.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCVzorceMenu WHERE 1=1"
    End Sub

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        ' WHERE 1=1 is always true, so every row of LOCVzorceMenu is selected.
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM LOCVzorceMenu WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCVzorceMenu"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.ConnectionName = "Local"
        LoadParams.TableName = "LOCVzorceMenu"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = False
        LoadParams.HasColumnZmeneno = False
        LoadParams.CollectionName = "colLOCVzorceMenu"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Int16
        Get
            Return Me.Item("ID")
        End Get
    End Property

    ''' <summary>
    ''' Produkt, od kterého je menu odvozeno
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LOCProdukt() As clsLOCProdukt
        Get
            ' A missing product ID means no lookup and returns Nothing. Otherwise the object comes
            ' from the shared clsLOCProdukt collection, keyed by Integer, on every read.
            If Me.Item("IDLOCProdukty") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsLOCProdukt, Integer).GetItem(Me.Item("IDLOCProdukty"))
        End Get
    End Property

    Public ReadOnly Property VzorecHotove() As String
        Get
            Return Me.Item("VzorecHotove")
        End Get
    End Property

    Public ReadOnly Property VzorecFaktura() As String
        Get
            Return Me.Item("VzorecFaktura")
        End Get
    End Property

    Public ReadOnly Property IDAutomatickeProdukty() As Int32?
        Get
            Return Me.Item("IDAutomatickeProdukty")
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            ' LOCProdukt is computed from IDLOCProdukty, so this column is given the property name
            ' that bindings use.
            Case "IDLOCProdukty" : Return {"LOCProdukt"}
            Case Else : Return {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' Both formula columns have a limit of 500, which is only reported through MaximalniDelka. The
    ''' formula properties are read-only, so nothing here trims text to that length.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property VzorecHotove() As Int32
            Get
                Return 500
            End Get
        End Property

        Public ReadOnly Property VzorecFaktura() As Int32
            Get
                Return 500
            End Get
        End Property
    End Class

End Class
