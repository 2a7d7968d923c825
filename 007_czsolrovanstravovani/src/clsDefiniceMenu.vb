' Maps rows of the DefiniceMenu table onto clsDefiniceMenu objects, each linking a Jidelnicek to a
' Produkt under a TypMenu, with every property reading and writing the underlying row through the
' inherited indexer. GetLoadParams builds the table description and then passes it by reference to
' UpravLoadParams, whose later assignments win, so the initial shared load reads every row instead
' of the TOP 0 query. Foreign-key properties resolve stored IDs through the shared
' TableBasedCollection of the target type, and TranslateColumnNameToProperty maps those key
' columns back to property names. colDefiniceMenu adds shared helpers that forward adding,
' removing and listing the items of one Jidelnicek to StravovaniDB.
Imports cz.solrovan.common

Public Class clsDefiniceMenu
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs the base adjustments first, then replaces the initial-load command so the whole table
    ''' is read, overriding the TOP 0 query set in GetLoadParams.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
	    MyBase.UpravLoadParams(LoadParams)
	    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
	    LoadParams.LoadCommandForInitialLoad="SELECT * FROM DefiniceMenu"
    End Sub

    ''' <summary>
    ''' Fills a fresh LoadParams with table, connection, key and audit-column settings, then lets
    ''' UpravLoadParams change it; because that argument is ByRef, its changes reach the returned
    ''' value.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim lp As LoadParams
        lp.LoadCommandForAllMembers="SELECT * FROM DefiniceMenu WHERE 1=1"
        lp.LoadCommandForInitialLoad="SELECT TOP 0 * FROM DefiniceMenu"
        lp.PrimaryKeyNameForQuery="ID"
        lp.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        lp.ConnectionName = "Stravovani"
        lp.TableName = "DefiniceMenu"
        lp.HasValue = False
        lp.HasColumnZmenil = True
        lp.HasColumnZmeneno = True
        lp.CollectionName = "colDefiniceMenu"
	    UpravLoadParams(lp)
        Return lp
    End Function

    ''' <summary>
    ''' Kept only so the collection can create instances; the attribute marks direct calls as
    ''' obsolete, and items should be obtained through the collection's GetItem instead.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property ID As Integer
		Get
			Return me("ID")
		End Get
	End Property

	<PopisParametru(3219)>
	Public Property Jidelnicek As clsJidelnicek
		Get
			If me("IDJidelnicky") Is Nothing Then Return Nothing
			' The key type given to TableBasedCollection must match the target's ID type: Integer
			' here, Short for the TypMenu and user lookups.
			Return TableBasedCollection(Of clsJidelnicek, Integer).GetItem(me("IDJidelnicky"))
		End Get
		Set(value As clsJidelnicek)
			' Clearing the link stores DBNull.Value in the row; a non-null value stores only its
			' ID, so the object is looked up again on the next read.
			if value is Nothing then
				me("IDJidelnicky") = DBNull.Value
			else
				me("IDJidelnicky") = value.ID
			end if
		End Set
	End Property

	<PopisParametru(2071)>
	Public Property Produkt As clsProdukt
		Get
			If me("IDProdukty") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of clsProdukt, Integer).GetItem(me("IDProdukty"))
		End Get
		Set(value As clsProdukt)
			if value is Nothing then
				me("IDProdukty") = DBNull.Value
			else
				me("IDProdukty") = value.ID
			end if
		End Set
	End Property

	Public Property TypMenu As clsTypMenu
		Get
			If me("IDTypyMenu") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of clsTypMenu, Short).GetItem(me("IDTypyMenu"))
		End Get
		Set(value As clsTypMenu)
			if value is Nothing then
				me("IDTypyMenu") = DBNull.Value
			else
				me("IDTypyMenu") = value.ID
			end if
		End Set
	End Property

	<PopisParametru(1430)>
	Public Property UzivatelZrusil As cz.solrovan.sys.clsUzivatel
		Get
			If me("IDUzivateleZrusil") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(me("IDUzivateleZrusil"))
		End Get
		Set(value As cz.solrovan.sys.clsUzivatel)
			if value is Nothing then
				me("IDUzivateleZrusil") = DBNull.Value
			else
				me("IDUzivateleZrusil") = value.ID
			end if
		End Set
	End Property

	Public ReadOnly Property Zmeneno As Date
		Get
			Return me("Zmeneno")
		End Get
	End Property

	<PopisParametru(102)>
	Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
		Get
			Return TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(me("Zmenil"))
		End Get
	End Property

	Public Property Zruseno As Date?
		Get
			Return me("Zruseno")
		End Get
		Set(value As Date?)
			' The new value is stored only when MenimHodnotuPropertky returns True; otherwise the
			' setter leaves the row untouched.
			if not MenimHodnotuPropertky("Zruseno", value) then return
			me("Zruseno") = value
		End Set
	End Property


''' <summary>
''' Reports which property a changed column affects: key columns map to their object property, so
''' "IDProdukty" yields {"Produkt"}, while any other column such as "Zruseno" or "Zmenil" already
''' equals its property name and is returned unchanged.
''' </summary>
Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
	Select Case ColumnName
		Case "IDJidelnicky"
			Return New String() {"Jidelnicek"}
		Case "IDProdukty"
			Return New String() {"Produkt"}
		Case "IDTypyMenu"
			Return New String() {"TypMenu"}
		Case "IDUzivateleZrusil"
			Return New String() {"UzivatelZrusil"}
	End Select
	Return New String() {ColumnName}
End Function

End Class

Public Class colDefiniceMenu
    Inherits TableBasedCollection(Of clsDefiniceMenu, Integer)

    ''' <summary>
    ''' Forwards unchanged to StravovaniDB; the single TypMenu is passed along with the whole list
    ''' of added products.
    ''' </summary>
    Public Shared Sub PridejPolozkyDoDefiniceMenu(ByVal IDJidelnicky As Integer, ByVal TypMenu As clsTypMenu, ByVal PridaneProdukty As List(Of clsProdukt))
        StravovaniDB.PridejPolozkyDoDefiniceMenu(IDJidelnicky, TypMenu, PridaneProdukty)
    End Sub

    Public Shared Sub OdeberPolozkyZDefiniceMenu(ByVal IDJidelnicky As Integer, ByVal OdebraneProdukty As List(Of clsProdukt))
        StravovaniDB.OdeberPolozkyZDefiniceMenu(IDJidelnicky, OdebraneProdukty)
    End Sub

    ''' <summary>
    ''' Overload without a product list; only the Jidelnicek ID is forwarded to StravovaniDB.
    ''' </summary>
    Public Shared Sub OdeberPolozkyZDefiniceMenu(ByVal IDJidelnicky As Integer)
        StravovaniDB.OdeberPolozkyZDefiniceMenu(IDJidelnicky)
    End Sub

    ' Metoda pro načtení definice menu ze zadaného Jídelníčku
    Public Shared Function VratPolozkyMenu(ByVal IDJidelnicky As Integer) As DataTable
        Return StravovaniDB.VratPolozkyMenu(IDJidelnicky)
    End Function

    ' Metoda pro načtení definice menu ze zadaného Jídelníčku
    Public Shared Function VratPolozkyMenuText(ByVal IDJidelnicky As Integer) As DataTable
        Return StravovaniDB.VratPolozkyMenuText(IDJidelnicky)
    End Function

    ''' <summary>
    ''' Wraps a DataTable supplied by the caller, such as a query result, instead of the shared
    ''' table.
    ''' </summary>
    Public Sub New(DT As DataTable)
		MyBase.new(DT)
    End Sub


End Class
