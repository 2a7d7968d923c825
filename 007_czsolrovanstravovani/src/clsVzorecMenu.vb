' Maps each row of the VzorceMenu table onto a clsVzorecMenu object that holds two strings,
' VzorecHotove and VzorecFaktura, tied to a product, and serves those rows through colVzorceMenu.
' GetLoadParams sets the table, key and connection, then passes them through UpravLoadParams,
' which changes the shared load type to SmallStaticNoUpdate. The properties read and write columns
' through the base indexer, and TranslateColumnNameToProperty links the IDProdukty column to the
' Produkt property. DejVzorecMenu searches the shared DataTable by product and returns a new item
' when no row matches.
Imports System.Data.SqlClient
Imports cz.solrovan.common
Imports cz.solrovan.database

Public Class clsVzorecMenu
	Inherits cz.solrovan.common.DataRowBasedObject

#Region "Konfigurace objektu"
	''' <summary>
	''' The base adjustment runs first, so the load type set here replaces both its value and the
	''' LargeLoadInAdvance passed in GetLoadParams.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
		MyBase.UpravLoadParams(LoadParams)
		LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate


	End Sub
#End Region

#Region "Maximální délky řetězcových proměnných"
	''' <summary>
	''' Holds the maximum lengths of the two string columns; the Friend constructor keeps creation
	''' inside this assembly, and callers reach the one shared instance through MaximalniDelka.
	''' </summary>
	Public Class DelkyRetezcu
		Friend Sub New()
		End Sub

		''' <summary>
		''' The 500 here and in VzorecFaktura matches the literal passed to Left$ in the matching
		''' setters, so each pair must change together.
		''' </summary>
		Public ReadOnly Property VzorecHotove() As Integer
			Get
				Return 500
			End Get
		End Property

		Public ReadOnly Property VzorecFaktura() As Integer
			Get
				Return 500
			End Get
		End Property
	End Class
#End Region

#Region "Vlastnosti třídy"
	''' <summary>
	''' Shared by all rows, since it carries no per-row state.
	''' </summary>
	Private Shared ReadOnly mDelky As New DelkyRetezcu

	Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property
#End Region

#Region "Konstrukce objektu"
	Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
		' WHERE 1=1 is always true, so further conditions can be appended, each starting with AND.
		Dim cmdTemplate As String = "SELECT * FROM VzorceMenu WHERE 1=1"
		' TOP 0 returns the column layout of VzorceMenu with no rows.
		Dim cmdTemplateForInitialLoad As String = "SELECT TOP 0 * FROM VzorceMenu"

		Dim PKName As String = "ID"
		Dim dataTableName As String = "VzorceMenu"
		Dim connectionName As String = "Stravovani"
		Dim CollectionName As String = "colVzorceMenu"

		Dim hasValue As Boolean = True
		' hasZmenil and hasZmeneno are true, matching the read-only Zmenil and Zmeneno properties
		' below; no setter in this class writes those columns.
		Dim hasZmenil As Boolean = True
		Dim hasZmeneno As Boolean = True

		Dim moLoadParams As New common.DataRowBasedObject.LoadParams(cmdTemplate, cmdTemplateForInitialLoad, PKName, common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance, connectionName, dataTableName, hasValue, hasZmenil, hasZmeneno, CollectionName)
		UpravLoadParams(moLoadParams)
		Return moLoadParams
	End Function

	''' <summary>
	''' Marked Obsolete so any direct call is flagged; the empty body leaves all state to the base
	''' class.
	''' </summary>
	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

	End Sub

#End Region

#Region "Properties objektu"
#Region "ID - Primární klíč"
	Public ReadOnly Property ID() As Short
		Get
			' The key is a Short, the same type as the collection key, so IDs must stay within
			' -32768 to 32767.
			Return CType(Me("ID"), Short)
		End Get
	End Property

#End Region

	Public Property IDAutomatickeProdukty As Integer?
		Get
			Return CType(Me("IDAutomatickeProdukty"), Integer?)
		End Get
		Set(value As Integer?)
			' The check receives the new value, and a False result leaves the column unchanged.
			If Not MenimHodnotuPropertky("IDAutomatickeProdukty", value) Then Exit Property
			Me("IDAutomatickeProdukty") = value
		End Set
	End Property

#Region "Produkt - Cizí klíč na tabulku [Produkty]"
	<PopisParametru(2071)> _
	Public Property Produkt() As clsProdukt
		Get
			' Nothing here means no product; otherwise the stored ID is cast to Integer and looked
			' up in colProdukty.
			If Me("IDProdukty") Is Nothing Then Return Nothing
			Return colProdukty.GetItem(CType(Me("IDProdukty"), Integer))
		End Get
		Set(ByVal Value As clsProdukt)
			If Value Is Nothing Then
				' Clearing writes DBNull.Value into the column rather than Nothing.
				Me("IDProdukty") = DBNull.Value
			Else
				Me("IDProdukty") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "VzorecFaktura - Vzorec pro vystaveni objednavky na fakturu"
	Public Property VzorecFaktura() As String
		Get
			Return CType(Me("VzorecFaktura"), String)
		End Get
		Set(ByVal value As String)
			' The check sees the full value and the cut comes after it, so a 600-character string
			' passes the check whole but is stored as its first 500 characters.
			If Not MenimHodnotuPropertky("VzorecFaktura", value) Then Exit Property
			' Nothing skips the cut and is stored as given.
			If value IsNot Nothing Then value = Left$(value, 500)
			Me("VzorecFaktura") = value
		End Set
	End Property

#End Region

#Region "VzorecHotove - Vzorec pro vydani objednavky v hotovostnim prodeji"
	Public Property VzorecHotove() As String
		Get
			Return CType(Me("VzorecHotove"), String)
		End Get
		Set(ByVal value As String)
			If Not MenimHodnotuPropertky("VzorecHotove", value) Then Exit Property
			If value IsNot Nothing Then value = Left$(value, 500)
			Me("VzorecHotove") = value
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
			' No Nothing check is made: the column is cast straight to Short before the lookup.
			Return cz.solrovan.sys.colUzivatele.GetItem(CType(Me("Zmenil"), Short))
		End Get
	End Property

#End Region

#End Region

#Region "Metody objektu"
#Region "NowTranslateColumnNameToProperty"
	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		' The foreign key IDProdukty maps to Produkt, and every other column maps to a property of
		' the same name, such as IDAutomatickeProdukty.
		Select Case ColumnName
			Case "IDProdukty"
				Return {"Produkt"}
			Case Else
				Return {ColumnName}
		End Select

	End Function
#End Region

#End Region

End Class

Public Class colVzorceMenu
	Inherits cz.solrovan.common.TableBasedCollection(Of clsVzorecMenu, Short)
	''' <summary>
	''' Built over SharedDataTable when the class is first initialized.
	''' </summary>
	Private Shared ReadOnly mMyCollection As New colVzorceMenu(SharedDataTable)

#Region "Metody objektu"
	''' <summary>
	''' For product 42, a shared-table row whose IDProdukty is 42 gives that row's item, and no such
	''' row gives GetNewItem(); with several matches, the first row returned by Select wins.
	''' </summary>
	Public Shared Function DejVzorecMenu(IDProdukt As Integer) As clsVzorecMenu
		Dim dt As DataTable = SharedDataTable
		Dim colRadku As DataRow() = dt.Select("IDProdukty=" & common.clsSQLDatabase.NotNullFiltr(IDProdukt))
		If colRadku.Length = 0 Then
			Return GetNewItem()
		Else
			' The ID is read as an Integer and narrowed to Short, the collection key type, so a
			' value above 32767 would throw OverflowException.
			Return GetItem(CShort(CInt(colRadku(0).Item("ID"))))
		End If
	End Function
#End Region
#Region "Konstruktory"
	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub

#End Region

End Class
