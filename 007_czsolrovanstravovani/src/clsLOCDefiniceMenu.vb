' Wraps one row of the LOCDefiniceMenu table as a read-only menu definition that links a menu to a
' jidelnicek, a produkt and a typ menu. GetLoadParams fills in the load settings and then hands
' them to UpravLoadParams, so the override's values win. Each foreign key column resolves to its
' object through the matching shared collection.
Imports cz.solrovan.common

''' <summary>
''' Definice menu
''' </summary>
Public Class clsLOCDefiniceMenu
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs last in GetLoadParams and replaces two defaults: the load type becomes SmallStatic, and
    ''' the initial load reads every row instead of the empty TOP 0 result.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCDefiniceMenu WHERE 1=1"
    End Sub

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim ReturnValue As LoadParams = Nothing
        ReturnValue.LoadCommandForAllMembers = "SELECT * FROM LOCDefiniceMenu WHERE 1=1"
        ReturnValue.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCDefiniceMenu"
        ReturnValue.PrimaryKeyNameForQuery = "ID"
        ReturnValue.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ReturnValue.ConnectionName = "Local"
        ReturnValue.TableName = "LOCDefiniceMenu"
        ReturnValue.HasValue = True
        ReturnValue.HasColumnZmenil = False
        ReturnValue.HasColumnZmeneno = False
        ReturnValue.CollectionName = "colLOCDefiniceMenu"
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
    ''' Each lookup property returns Nothing when its key column holds Nothing. Otherwise it returns
    ''' the object with that key from the matching shared collection.
    ''' </summary>
    Public ReadOnly Property LOCJidelnicek() As clsLOCJidelnicek
        Get
            If Me("IDLOCJidelnicky") Is Nothing Then
                Return Nothing
            Else
                Return colLOCJidelnicky.GetItem(Me("IDLOCJidelnicky"))
            End If
        End Get
    End Property


    Public ReadOnly Property LOCProdukt() As clsLOCProdukt
        Get
            If Me("IDLOCProdukty") Is Nothing Then
                Return Nothing
            Else
                Return colLOCProdukty.GetItem(Me("IDLOCProdukty"))
            End If
        End Get
    End Property


    Public ReadOnly Property LOCTypMenu() As clsLOCTypMenu
        Get
            If Me("IDLOCTypyMenu") Is Nothing Then
                Return Nothing
            Else
                Return colLOCTypyMenu.GetItem(Me("IDLOCTypyMenu"))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tells which property names a column change affects. A key column maps to its object
    ''' property, so IDLOCTypyMenu gives LOCTypMenu, and any other name, such as ID, passes through
    ''' unchanged.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCJidelnicky" : Return New String() {"LOCJidelnicek"}
            Case "IDLOCProdukty" : Return New String() {"LOCProdukt"}
            Case "IDLOCTypyMenu" : Return New String() {"LOCTypMenu"}
        End Select
        Return New String() {ColumnName}
    End Function
End Class
