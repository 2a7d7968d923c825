' Maps rows of ZalozkyTSProduktu onto clsZalozkaTSProduktu. Each row links a product, a Provoz and
' a clsTypZalozkyTS, and records the users who entered and cancelled it along with the dates.
' GetLoadParams builds the load settings, and UpravLoadParams then makes the shared table
' SmallStaticNoUpdate and replaces the TOP 0 initial query with one that reads every row.
' colZalozkyTSProduktu passes bulk inserts, bulk cancellations and copies to StravovaniDB. It
' builds collections either as a vcolZalozkyTSProduktu view, made from a row filter and sort, or
' over a table that StravovaniDB returns.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsZalozkaTSProduktu
	Inherits common.DataRowBasedObject

#Region "Konfigurace objektu"
	''' <summary>
	''' Datová tabulka je načtena přes jeden dotaz pro celou tabulku celá
	''' </summary>
	''' <param name="LoadParams"></param>
	''' <remarks></remarks>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
		' Base adjustments run first, so the two settings below take precedence over them.
		MyBase.UpravLoadParams(LoadParams)
		LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
		' Replaces the TOP 0 query from GetLoadParams, so the initial load fetches the whole
		' table, including rows that have Zruseno set.
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM ZalozkyTSProduktu"
	End Sub
#End Region

#Region "Maximální délky řetězcových proměnných"
#End Region

#Region "Vlastnosti třídy"
#End Region

#Region "Konstrukce objektu"
	Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
		' WHERE 1=1 is always true, so appended conditions can each start with AND.
		Dim cmdTemplate As String = "SELECT * FROM ZalozkyTSProduktu WHERE 1=1"
		Dim cmdTemplateForInitialLoad As String = "SELECT TOP 0 * FROM ZalozkyTSProduktu"

		Dim PKName As String = "ID"
		Dim dataTableName As String = "ZalozkyTSProduktu"
		Dim connectionName As String = "Stravovani"
		Dim CollectionName As String = "colZalozkyTSProduktu"

		Dim hasValue As Boolean = True
		Dim hasZmenil As Boolean = True
		Dim hasZmeneno As Boolean = True

		' The LargeLoadInAdvance passed here lasts only until UpravLoadParams on the next line
		' sets SmallStaticNoUpdate.
		Dim moLoadParams As New common.DataRowBasedObject.LoadParams(cmdTemplate, cmdTemplateForInitialLoad, PKName, common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance, connectionName, dataTableName, hasValue, hasZmenil, hasZmeneno, CollectionName)
		UpravLoadParams(moLoadParams)
		Return moLoadParams
	End Function

	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

	End Sub

#End Region

#Region "Properties objektu"
#Region "ID - Primární klíč"
	Public ReadOnly Property ID() As Integer
		Get
			Return CType(Me("ID"), Integer)
		End Get
	End Property

#End Region

#Region "Produkt - Cizí klíč na tabulku [Produkty]"
	Public Property Produkt() As clsProdukt
		Get
			' IDProdukty is looked up as an Integer; Nothing means no product.
			If Me("IDProdukty") Is Nothing Then Return Nothing
			Return colProdukty.GetItem(CType(Me("IDProdukty"), Integer))
		End Get
		Set(ByVal Value As clsProdukt)
			If Value Is Nothing Then
				' Clearing writes DBNull.Value rather than Nothing.
				Me("IDProdukty") = DBNull.Value
			Else
				Me("IDProdukty") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "Provoz - Provoz"
	<PopisParametru(23)> _
	Public Property Provoz() As Sys.clsProvoz
		Get
			If Me("IDProvozy") Is Nothing Then Return Nothing
			' IDProvozy is cast to Short for colProvozy, while IDProdukty above is cast to
			' Integer; each cast must match the key type of its collection.
			Return colProvozy.GetItem(CType(Me("IDProvozy"), Short))
		End Get
		Set(ByVal Value As Sys.clsProvoz)
			If Value Is Nothing Then
				Me("IDProvozy") = DBNull.Value
			Else
				Me("IDProvozy") = Value.ID
			End If
		End Set
	End Property
#End Region

#Region "TypZalozkyTS - TypZalozkyTS"
	Public Property TypZalozkyTS() As clsTypZalozkyTS
		Get
			' IDTypyZalozekTS is cast to Short for the lookup in colTypyZalozekTS.
			If Me("IDTypyZalozekTS") Is Nothing Then Return Nothing
			Return colTypyZalozekTS.GetItem(CType(Me("IDTypyZalozekTS"), Short))
		End Get
		Set(ByVal Value As clsTypZalozkyTS)
			If Value Is Nothing Then
				Me("IDTypyZalozekTS") = DBNull.Value
			Else
				Me("IDTypyZalozekTS") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "UzivatelZadal - UzivatelZadal"
	<PopisParametru(596)> _
	Public Property UzivatelZadal() As cz.solrovan.sys.clsUzivatel
		Get
			If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
			' The user columns are cast to Short for colUzivatele, the same type Zmenil uses
			' below.
			Return cz.solrovan.sys.colUzivatele.GetItem(CType(Me("IDUzivateleZadal"), Short))
		End Get
		Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
			If Value Is Nothing Then
				Me("IDUzivateleZadal") = DBNull.Value
			Else
				Me("IDUzivateleZadal") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "UzivatelZrusil - UzivatelZrusil"
	<PopisParametru(1430)> _
	Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
		Get
			If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
			Return cz.solrovan.sys.colUzivatele.GetItem(CType(Me("IDUzivateleZrusil"), Short))
		End Get
		Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
			If Value Is Nothing Then
				Me("IDUzivateleZrusil") = DBNull.Value
			Else
				Me("IDUzivateleZrusil") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "Zadano - Zadano"
	''' <summary>
	''' Zadano is a plain Date and must hold a value, whereas Zruseno below is nullable.
	''' </summary>
	Public Property Zadano() As Date
		Get
			Return CType(Me("Zadano"), Date)
		End Get
		Set(ByVal value As Date)
			If Not MenimHodnotuPropertky("Zadano", value) Then Exit Property
			Me("Zadano") = value
		End Set
	End Property

#End Region

#Region "Zmeneno - Zmeneno"
	Public ReadOnly Property Zmeneno() As Date
		Get
			Return CType(Me("Zmeneno"), Date)
		End Get
	End Property

#End Region

#Region "Zmenil - Cizí klíč na tabulku [Uzivatele]"
	<PopisParametru(102)> _
	Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
		Get
			' No Nothing check is made: the column is cast straight to Short.
			Return cz.solrovan.sys.colUzivatele.GetItem(CType(Me("Zmenil"), Short))
		End Get
	End Property

#End Region

#Region "Zruseno - Zruseno"
	Public Property Zruseno() As Date?
		Get
			Return CType(Me("Zruseno"), Date?)
		End Get
		Set(ByVal value As Date?)
			' Nothing is a valid value here, and the check receives it like any date.
			If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property
			Me("Zruseno") = value
		End Set
	End Property

#End Region

#End Region

#Region "Metody objektu"
#Region "NowTranslateColumnNameToProperty"
	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		' Each foreign-key column maps to the property that reads and writes it; any other column
		' maps to a property of the same name.
		Select Case ColumnName
			Case "IDProdukty"
				Return {"Produkt"}
			Case "IDProvozy"
				Return {"Provoz"}
			Case "IDTypyZalozekTS"
				Return {"TypZalozkyTS"}
			Case "IDUzivateleZadal"
				Return {"UzivatelZadal"}
			Case "IDUzivateleZrusil"
				Return {"UzivatelZrusil"}
			Case Else
				Return {ColumnName}
		End Select

	End Function
#End Region

#End Region

End Class

Public Class colZalozkyTSProduktu
	Inherits common.TableBasedCollection(Of clsZalozkaTSProduktu, Integer)
	''' <summary>
	''' Built over SharedDataTable when the class is first initialized.
	''' </summary>
	Private Shared ReadOnly mMyCollection As New colZalozkyTSProduktu(SharedDataTable)
#Region "Metody objektu"
	''' <summary>
	''' TabulkaProduktuID is a string and is passed unchanged to StravovaniDB along with Provoz and
	''' ZalozkaTS.
	''' </summary>
	Public Shared Sub HromadneVlozeniProduktuDoZalozkyTS(ByVal TabulkaProduktuID As String, ByVal Provoz As clsProvoz, ByVal ZalozkaTS As clsTypZalozkyTS)
		StravovaniDB.HromadneVlozeniProduktuDoZalozkyTS(TabulkaProduktuID, Provoz, ZalozkaTS)

		' After the database insert, UpdateSharedTable is called on the clsProdukt collection
		' type, not on this collection.
		common.TableBasedCollection(Of clsProdukt, Integer).UpdateSharedTable()
	End Sub

	Public Shared Sub HromadneZruseniProduktuZeZalozekTSVProvozu(TabulkaProduktuID As String, Provoz As clsProvoz)
		' Unlike the insert above, no shared table update follows this call.
		StravovaniDB.HromadneZruseniProduktuZeZalozekTS(TabulkaProduktuID, Provoz)
	End Sub

	Public Shared Function DejZalozkyTSProduktuProvozu(pProvoz As clsProvoz) As vcolZalozkyTSProduktu
		' The filter compares numbers, so provoz 5 gives "IDProvozy = 5"; a Nothing pProvoz throws
		' at this line.
		Dim RF As String = "IDProvozy = " & CInt(pProvoz.ID)
		' The view's rows are sorted by IDTypyZalozekTS.
		Return New vcolZalozkyTSProduktu(RF, "IDTypyZalozekTS")
	End Function

	Public Shared Function DejZalozkyTSProdkutuProProvoz(ByVal Provoz As clsProvoz) As colZalozkyTSProduktu
		' The table comes from StravovaniDB, not from SharedDataTable, so the returned collection
		' is separate from the shared one.
		Dim dt As DataTable = StravovaniDB.DejZalozkyTSSProduktyProProvoz(Provoz)

		Return New colZalozkyTSProduktu(dt)
	End Function

	Public Shared Sub ZkopirujZalozkyTSProduktu(Source As clsProdukt, Target As clsProdukt)
		StravovaniDB.ZkopirujZalozkyTSProduktu(Source, Target)
	End Sub

#End Region

#Region "Konstruktory"
	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub

#End Region

End Class

Public Class vcolZalozkyTSProduktu
	Inherits common.ViewBasedCollection(Of clsZalozkaTSProduktu, Integer)

	''' <summary>
	''' RowFilter and Sort are passed unchanged to the base view collection.
	''' </summary>
	Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
		MyBase.new(RowFilter, Sort)
	End Sub

End Class
