' Wraps rows of LOCObjednavkyJednorazove, one-off orders that link a catalogue entry and a client
' by ID and record an Objednano time and an optional Odebrano time. The initial load reads only
' the 200 newest orders by Objednano. Zobrazeno and Karta live only on the object, not in the row.
' The link properties translate between IDs in the row and objects from the shared collections.
' TranslateColumnNameToProperty names those properties for their ID columns.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsLOCObjednavkaJednorazova
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs the base adjustments first, then replaces the initial load with the 200 newest orders
    ''' by Objednano. GetLoadParams calls this last, so these values override the ones set there.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 200 * FROM LOCObjednavkyJednorazove  ORDER BY Objednano DESC"
    End Sub

    ''' <summary>
    ''' In-memory flag only; unlike the row-backed setters elsewhere, it raises no change
    ''' notification.
    ''' </summary>
    Private mZobrazeno As Boolean = False
    Public Property Zobrazeno As Boolean
        Get
            Return mZobrazeno
        End Get
        Set(value As Boolean)
            mZobrazeno = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-property held on the object; nothing in this class fills it from the row.
    ''' </summary>
    Public Property Karta As clsLOCKarta
    
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        With GetLoadParams

            .LoadCommandForAllMembers = "SELECT * FROM LOCObjednavkyJednorazove WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCObjednavkyJednorazove"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

            .ConnectionName = "Local"
            .TableName = "LOCObjednavkyJednorazove"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCObjednavkyJednorazove"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub


    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property
    ''' <summary>
    ''' The getter resolves IDLOCKatalogObjednavek through colLOCKatalogObjednavek. The setter
    ''' stores DBNull.Value for Nothing and otherwise the catalogue item's ID.
    ''' </summary>
    Public Property LOCKatalogObjednavky() As clsLOCKatalogObjednavky
        Get
            If Me("IDLOCKatalogObjednavek") Is Nothing Then Return Nothing
            Return colLOCKatalogObjednavek.GetItem(CInt(Me("IDLOCKatalogObjednavek")))
        End Get
        Set(Value As clsLOCKatalogObjednavky)
            If Value Is Nothing Then
                Me("IDLOCKatalogObjednavek") = DBNull.Value
            Else
                Me("IDLOCKatalogObjednavek") = Value.ID
            End If
        End Set
    End Property
    Public Property PohledavkyID As Guid
        Get
            Return CType(Me("PohledavkyID"), Guid)
        End Get
        Set(ByVal Value As Guid)
            Me("PohledavkyID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Same ID-to-object pattern for the client: assigning Nothing clears the link with
    ''' DBNull.Value.
    ''' </summary>
    Public Property LOCKlient() As clsLOCKlient
        Get
            If Me("IDLOCKlienti") Is Nothing Then Return Nothing
            Return colLOCKlienti.GetItem(CInt(Me("IDLOCKlienti")))
        End Get
        Set(Value As clsLOCKlient)
            If Value Is Nothing Then
                Me("IDLOCKlienti") = DBNull.Value
            Else
                Me("IDLOCKlienti") = Value.ID
            End If
        End Set
    End Property
    
    ''' <summary>
    ''' Nullable Short written straight to the row; no lookup object is built for it.
    ''' </summary>
    Public Property IDOmezeni() As Short?
        Get
            Return CType(Me("IDOmezeni"), Short?)
        End Get
        Set(value As Short?)
            Me("IDOmezeni") = value
        End Set
    End Property
    Public Property Objednano As Date
        Get
            Return CDate(Me("Objednano"))
        End Get
        Set(ByVal Value As Date)
            Me("Objednano") = Value
        End Set
    End Property
    Public Property Odebrano As DateTime?
        Get
            Return CType(Me("Odebrano"), DateTime?)
        End Get
        Set(ByVal Value As DateTime?)
            Me("Odebrano") = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only here, so this class never writes the column.
    ''' </summary>
    Public ReadOnly Property VlozenoDoBurzy As DateTime?
        Get
            Return CType(Me("VlozenoDoBurzy"), DateTime?)
        End Get
    End Property

    ''' <summary>
    ''' Maps both ID columns to the properties that wrap them, for example IDLOCKlienti to
    ''' LOCKlient; other columns map to themselves.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCKatalogObjednavek"
                Return {"LOCKatalogObjednavky"}
            Case "IDLOCKlienti"
                Return {"LOCKlient"}
            Case Else
                Return {ColumnName}
        End Select
    End Function
End Class
