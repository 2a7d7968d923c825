' Maps one row of the KartyObjednavek table, which links a card to a meal order, onto an object
' with typed properties. GetLoadParams builds the generated load settings for the Stravovani
' connection and then passes them to UpravLoadParams, which replaces the empty TOP 0 initial load
' with a load of the whole table. The foreign-key columns are exposed as Karta and
' ObjednavkaStravovani objects fetched from their shared collections.
' TranslateColumnNameToProperty ties those columns back to the property names.
Imports cz.solrovan.common

Public Class clsKartaObjednavky
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Does not call the base implementation. It sets the load type and swaps in an initial query
    ''' with no row limit, so the whole table is read up front.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM KartyObjednavek"
    End Sub

    Public Shared Function DejPrirazeniKarty(ByVal KartyIDs As String, ByVal Zacatek As Date?, ByVal Konec As Date?, ByVal ObjednavkaStravovani As clsObjednavkaStravovani) As Data.DataTable
        ' An empty ID list becomes the two-character SQL literal '' so the database layer never
        ' receives empty text. For example, "" becomes "''" while "1,2" is passed unchanged.
        If KartyIDs = "" Then KartyIDs = "''"
        Return StravovaniDB.DejPrirazeniKarty(KartyIDs, Zacatek, Konec, ObjednavkaStravovani)
    End Function

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim pGeneratedLoadParams As New LoadParams
        With pGeneratedLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM KartyObjednavek WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM KartyObjednavek"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
            .ConnectionName = "Stravovani"
            .TableName = "KartyObjednavek"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colKartyObjednavek"
        End With
        ' Runs after the defaults above are set, so any value UpravLoadParams assigns replaces the
        ' generated one.
        UpravLoadParams(pGeneratedLoadParams)
        Return pGeneratedLoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me.Item("ID"))
        End Get
    End Property

    Public Property Karta() As cz.solrovan.sys.clsKarta
        Get
            ' A missing IDKarty value yields Nothing. Otherwise the integer key is looked up in
            ' the shared card collection.
            If Me.Item("IDKarty") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of sys.clsKarta, Integer).GetItem(CInt(Me.Item("IDKarty")))
        End Get
        Set(ByVal value As cz.solrovan.sys.clsKarta)
            ' Clearing the card writes DBNull into the column.
            If value Is Nothing Then
                Me.Item("IDKarty") = DBNull.Value
            Else
                Me.Item("IDKarty") = value.ID
            End If
        End Set
    End Property

    Public Property ObjednavkaStravovani() As clsObjednavkaStravovani
        Get
            If Me.Item("IDObjednavkyStravovani") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsObjednavkaStravovani, Integer).GetItem(CInt(Me.Item("IDObjednavkyStravovani")))
        End Get
        Set(ByVal value As clsObjednavkaStravovani)
            If value Is Nothing Then
                Me.Item("IDObjednavkyStravovani") = DBNull.Value
            Else
                Me.Item("IDObjednavkyStravovani") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me.Item("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Maps a changed column to the property names that depend on it. A change to IDKarty or
    ''' IDObjednavkyStravovani is reported as Karta or ObjednavkaStravovani, and every other column
    ''' keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKarty"
                Return {"Karta"}
            Case "IDObjednavkyStravovani"
                Return {"ObjednavkaStravovani"}
            Case Else
                Return {ColumnName}
        End Select
    End Function
End Class
