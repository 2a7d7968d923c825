' Maps rows of ZamestnanciNaProvozech onto clsZamestnanecNaProvozu. Each row links a clsKlient to
' a Provoz and records the users who entered and cancelled the link along with the dates.
' GetLoadParams builds the load settings, and UpravLoadParams then switches them to
' LargeOnDemandUpdateIfPossible and limits the initial load to rows whose Zruseno is NULL.
' colZamestnanciNaProvozech passes adding and removing a client on a provoz to StravovaniDB. It
' returns vcolZamestnanciNaProvozech, a view of one provoz's rows with no Zruseno, ordered by
' Zadano.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsZamestnanecNaProvozu
	Inherits common.DataRowBasedObject

#Region "Konfigurace objektu"
	''' <summary>
	''' Datová tabulka je načtena přes jeden dotaz pro celou tabulku celá
	''' </summary>
	''' <param name="LoadParams"></param>
	''' <remarks></remarks>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
		' Unlike the other two classes here, this override does not call MyBase.UpravLoadParams,
		' so only these two assignments change the parameters from GetLoadParams.
		LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		' Rows with Zruseno set are left out of the initial load.
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM ZamestnanciNaProvozech WHERE Zruseno IS NULL"
	End Sub

#End Region

#Region "Maximální délky řetězcových proměnných"
#End Region

#Region "Vlastnosti třídy"
#End Region

#Region "Konstrukce objektu"
	Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
		' WHERE 1=1 is always true, so appended conditions can each start with AND.
		Dim cmdTemplate As String = "SELECT * FROM ZamestnanciNaProvozech WHERE 1=1"
		Dim cmdTemplateForInitialLoad As String = "SELECT TOP 0 * FROM ZamestnanciNaProvozech"

		Dim PKName As String = "ID"
		Dim dataTableName As String = "ZamestnanciNaProvozech"
		Dim connectionName As String = "Stravovani"
		Dim CollectionName As String = "colZamestnanciNaProvozech"

		Dim hasValue As Boolean = True
		Dim hasZmenil As Boolean = True
		Dim hasZmeneno As Boolean = True

		' The LargeLoadInAdvance passed here lasts only until UpravLoadParams on the next line
		' sets LargeOnDemandUpdateIfPossible.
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
	Public ReadOnly Property ID() As Integer
		Get
			Return CType(Me("ID"), Integer)
		End Get
	End Property

#End Region

#Region "Klient - "
	<PopisParametru(657)> _
	Public Property Klient() As clsKlient
		Get
			If Me("IDKlienti") Is Nothing Then Return Nothing
			' IDKlienti is looked up as an Integer in sys.colKlienti, while IDProvozy and the user
			' columns below are cast to Short.
			Return sys.colKlienti.GetItem(CType(Me("IDKlienti"), Integer))
		End Get
		Set(ByVal Value As clsKlient)
			If Value Is Nothing Then
				' Clearing writes DBNull.Value rather than Nothing.
				Me("IDKlienti") = DBNull.Value
			Else
				Me("IDKlienti") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "Provoz - "
	<PopisParametru(23)> _
	Public Property Provoz() As clsProvoz
		Get
			If Me("IDProvozy") Is Nothing Then Return Nothing
			Return sys.colProvozy.GetItem(CType(Me("IDProvozy"), Short))
		End Get
		Set(ByVal Value As clsProvoz)
			If Value Is Nothing Then
				Me("IDProvozy") = DBNull.Value
			Else
				Me("IDProvozy") = Value.ID
			End If
		End Set
	End Property
#End Region

#Region "Uzivatel - Cizí klíč na tabulku [Uzivatele]"
	<PopisParametru(596)> _
	Public Property UzivatelZadal() As sys.clsUzivatel
		Get
			If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
			Return sys.colUzivatele.GetItem(CType(Me("IDUzivateleZadal"), Short))
		End Get
		Set(ByVal Value As sys.clsUzivatel)
			If Value Is Nothing Then
				Me("IDUzivateleZadal") = DBNull.Value
			Else
				Me("IDUzivateleZadal") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "UzivatelZrusil - Cizí klíč na tabulku [Uzivatele]"
	<PopisParametru(1430)> _
	Public Property UzivatelZrusil() As sys.clsUzivatel
		Get
			If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
			Return sys.colUzivatele.GetItem(CType(Me("IDUzivateleZrusil"), Short))
		End Get
		Set(ByVal Value As sys.clsUzivatel)
			If Value Is Nothing Then
				Me("IDUzivateleZrusil") = DBNull.Value
			Else
				Me("IDUzivateleZrusil") = Value.ID
			End If
		End Set
	End Property

#End Region

#Region "Zadano - "
	Public Property Zadano() As Date
		Get
			Return CType(Me("Zadano"), Date)
		End Get
		Set(ByVal value As Date)
			' The check receives the new date, and a False result leaves the column unchanged.
			If Not MenimHodnotuPropertky("Zadano", value) Then Exit Property
			Me("Zadano") = value
		End Set
	End Property

#End Region

#Region "Zmeneno - "
	Public ReadOnly Property Zmeneno() As Date
		Get
			Return CType(Me("Zmeneno"), Date)
		End Get
	End Property

#End Region

#Region "Zmenil - Cizí klíč na tabulku [Uzivatele]"
	<PopisParametru(102)> _
	Public ReadOnly Property Zmenil() As sys.clsUzivatel
		Get
			' No Nothing check is made: the column is cast straight to Short.
			Return sys.colUzivatele.GetItem(CType(Me("Zmenil"), Short))
		End Get
	End Property

#End Region

#Region "Zruseno - "
	Public Property Zruseno() As Date?
		Get
			Return CType(Me("Zruseno"), Date?)
		End Get
		Set(ByVal value As Date?)
			' Nothing is accepted and offered to the check like any date; once Zruseno holds a
			' value, the row no longer passes the view filter in vcolZamestnanciNaProvozech.
			If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property
			Me("Zruseno") = value
		End Set
	End Property

#End Region

#End Region

#Region "Metody objektu"
#Region "NowTranslateColumnNameToProperty"
	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		' Each foreign-key column maps to the property that exposes it; any other column maps to a
		' property of the same name.
		Select Case ColumnName
			Case "IDKlienti"
				Return {"Klient"}
			Case "IDProvozy"
				Return {"Provoz"}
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

''' <summary>
''' Unlike the two collections before it, this one declares no shared instance field.
''' </summary>
Public Class colZamestnanciNaProvozech
	Inherits common.TableBasedCollection(Of clsZamestnanecNaProvozu, Integer)

#Region "Metody objektu"
	''' <summary>
	''' The filtering is done in the vcolZamestnanciNaProvozech constructor.
	''' </summary>
	Public Shared Function DejZamestnanceNaProvozu(ByVal IDProvozy As Integer) As vcolZamestnanciNaProvozech
		Return New vcolZamestnanciNaProvozech(IDProvozy)
	End Function

	Public Shared Sub OdeberZamestnanceZProvozu(ByVal VybranyZamestnanec As clsZamestnanecNaProvozu)
		' Removal and addition are done in StravovaniDB; neither method refreshes a collection
		' afterwards.
		StravovaniDB.OdeberZamestnanceZProvozu(VybranyZamestnanec)
	End Sub

	Public Shared Sub PridejZamestnanceNaProvoz(ByVal Zamestnanec As clsKlient, ByVal Provoz As clsProvoz)
		StravovaniDB.PridejZamestnanceNaProvoz(Zamestnanec, Provoz)
	End Sub

#End Region

#Region "Konstruktory"
	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub

#End Region

End Class


Public Class vcolZamestnanciNaProvozech
	Inherits common.ViewBasedCollection(Of clsZamestnanecNaProvozu, Integer)

	Public Sub New(IDProvozy As Integer)
		' The filter is built by joining the number into the text, so IDProvozy 7 gives
		' "IDProvozy=7 AND Zruseno IS NULL", and the rows are sorted by Zadano.
		MyBase.New("IDProvozy=" & IDProvozy & " AND Zruseno IS NULL", "Zadano")

	End Sub


End Class
