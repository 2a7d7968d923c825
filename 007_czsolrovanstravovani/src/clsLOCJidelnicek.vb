' Represents one row of LOCJidelnicky: a produkt offered for a given doba vydeje on a date, with a
' flag for whether it is shown. GetLoadParams sets defaults and then passes them ByRef to
' UpravLoadParams, whose load type and initial query replace them. The two foreign keys resolve
' through colLOCProdukty and colLOCDobyVydeje.
Imports cz.solrovan.common

Public Class clsLOCJidelnicek
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' Keeps loading one row per key, but the initial load reads the whole table instead of the
        ' empty TOP 0 result, and the timer reloads it.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCJidelnicky WHERE 1=1"
    End Sub

    ''' <summary>
    ''' ReturnValue starts empty and every field is filled here before the override is applied.
    ''' Changing either of the two fields that UpravLoadParams sets therefore has no effect here.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim ReturnValue As LoadParams = Nothing
        ReturnValue.LoadCommandForAllMembers = "SELECT * FROM LOCJidelnicky WHERE 1=1"
        ReturnValue.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCJidelnicky"
        ReturnValue.PrimaryKeyNameForQuery = "ID"
        ReturnValue.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ReturnValue.ConnectionName = "Local"
        ReturnValue.TableName = "LOCJidelnicky"
        ReturnValue.HasValue = True
        ReturnValue.HasColumnZmenil = False
        ReturnValue.HasColumnZmeneno = False
        ReturnValue.CollectionName = "colLOCJidelnicky"
        UpravLoadParams(ReturnValue)
        Return ReturnValue
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ID() As Int32
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing if IDLOCProdukty holds Nothing. Otherwise it returns the produkt with that
    ''' key from the shared colLOCProdukty, looked up on each read rather than cached in this
    ''' object.
    ''' </summary>
    Public ReadOnly Property LOCProdukt() As clsLOCProdukt
        Get
            If Me("IDLOCProdukty") Is Nothing Then
                Return Nothing
            Else
                Return colLOCProdukty.GetItem(Me("IDLOCProdukty"))
            End If
        End Get
    End Property

    Public ReadOnly Property LOCDobaVydeje() As clsLOCDobaVydeje
        Get
            If Me("IDLOCDobyVydeje") Is Nothing Then
                Return Nothing
            Else
                Return colLOCDobyVydeje.GetItem(Me("IDLOCDobyVydeje"))
            End If
        End Get
    End Property

    Public ReadOnly Property DatumVydeje() As DateTime
        Get
            Return Me("DatumVydeje")
        End Get
    End Property

    Public ReadOnly Property JeZobrazovano() As Boolean
        Get
            Return Me("JeZobrazovano")
        End Get
    End Property

    ''' <summary>
    ''' Maps IDLOCProdukty to LOCProdukt and IDLOCDobyVydeje to LOCDobaVydeje. DatumVydeje,
    ''' JeZobrazovano and any other column come back as their own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCProdukty" : Return New String() {"LOCProdukt"}
            Case "IDLOCDobyVydeje" : Return New String() {"LOCDobaVydeje"}
        End Select
        Return New String() {ColumnName}
    End Function

End Class
