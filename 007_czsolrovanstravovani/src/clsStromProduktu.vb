' Represents one node of a self-referencing product tree stored in the StromProduktu table, where
' IDStromProduktuSkupina points to the parent node and a null parent marks a root. Child nodes and
' products are fetched lazily as filtered views and merged into one observable list, which
' CollectionChanged handlers keep in step. Sibling order lives in Poradi, which the move methods
' swap with the neighbouring node and persist. Property-change notifications are chained so that
' depth, display text and the parent's merged list refresh, and saving also mirrors the node into
' warehouse data when the "Sklady" module is installed.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys


Public Class clsStromProduktu

	Inherits DataRowBasedObject

	Implements IStromProduktuAProdukt
	Implements IStromTypuMenu

	''' <summary>
	''' Backing list for IStromTypuMenu.ProduktyTypuMenu; it starts empty and is replaced only
	''' through the private setter.
	''' </summary>
	Private mProduktyTypuMenu As New ObservableCollection(Of clsProdukt)

	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)

		' Adjusts the defaults built in GetLoadParams: the shared collection switches to large
		' on-demand loading, and the initial load reads the whole table instead of an empty
		' result.
		LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM StromProduktu"

	End Sub

	Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()

		' Names the properties that the base validation requires to be non-empty; NameOf keeps
		' them in step with renames.
		Return New String() { _
			NameOf(Zkratka), _
			NameOf(Nazev) _
		}

	End Function


	ReadOnly Property NazevProTVControll As String Implements IStromProduktuAProdukt.NazevProTVControll, IStromTypuMenu.NazevProTVControll

		Get

			' Joins abbreviation and name with one space, e.g. Zkratka "POL" and Nazev "Soups"
			' give "POL Soups".
			Return Zkratka & " " & Nazev


		End Get

	End Property


	Private Property ProduktyTypuMenu As ObservableCollection(Of clsProdukt) Implements IStromTypuMenu.ProduktyTypuMenu

		Get
			Return mProduktyTypuMenu
		End Get
		Set(value As ObservableCollection(Of clsProdukt))
			mProduktyTypuMenu = value
		End Set
	End Property

	Public Overrides ReadOnly Property ToStringP As String

		Get

			' An unsaved node falls back to the text from GRS(4654) instead of its display name.
			If IsNew Then

				Return GRS(4654)

			Else

				Return NazevProTVControll

			End If

		End Get

	End Property

	'8.1.2014 se mi zdá, že se zjednodušila data. Tzn. že jsem se rozhodl model zjednodušit a to tak, že jak produkt, tak produktová skupina zmizely. Všechny produkty jsou nyní produkty a veškerá iformace o tom jsou v hodnotách klíče IDStromProduktuSkupina

	Private mPodTypy As vcolStromProduktu
	''' <summary>
	''' Cached merged list of child nodes followed by products; it is built once on first read and
	''' then kept in step by ZmenaTypuProduktu and ZmenaProduktu.
	''' </summary>
	Private mPodTypyAProdukty As ObservableCollection(Of IStromProduktuAProdukt)
	Private mProdukty As vcolProdukty

	Public ReadOnly Property PodTypy As vcolStromProduktu
		Get

			If mPodTypy Is Nothing Then

				' Created on first read and cached: non-cancelled direct children of this node,
				' ordered by Poradi and then Zkratka.
				mPodTypy = New vcolStromProduktu("IDStromProduktuSkupina=" & ID & " AND Zruseno IS NULL", "Poradi, Zkratka")

			End If

			Return mPodTypy

		End Get

	End Property

	Public ReadOnly Property PodTypyAProdukty As ObservableCollection(Of IStromProduktuAProdukt)
		Get

			If mPodTypyAProdukty Is Nothing Then

				mPodTypyAProdukty = New ObservableCollection(Of IStromProduktuAProdukt)

				' Initial order is all child nodes first, then all products; items the handlers
				' add later are appended at the end.
				For Each lType In PodTypy

					mPodTypyAProdukty.Add(lType)

				Next

				For Each lProdukt In Produkty

					mPodTypyAProdukty.Add(lProdukt)

				Next

				' Removing before adding leaves at most one subscription per handler, so one
				' change never runs the resync twice.
				RemoveHandler PodTypy.CollectionChanged, AddressOf ZmenaTypuProduktu
				RemoveHandler Produkty.CollectionChanged, AddressOf ZmenaProduktu

				AddHandler PodTypy.CollectionChanged, AddressOf ZmenaTypuProduktu
				AddHandler Produkty.CollectionChanged, AddressOf ZmenaProduktu

			End If

			Return mPodTypyAProdukty

		End Get
	End Property

	''' <summary>
	''' Follows parent links until a node has no parent and returns that top ancestor, e.g. for
	''' chain A &lt;- B &lt;- C it returns A for C; on a root the loop never runs and Nothing is
	''' returned.
	''' </summary>
	Public ReadOnly Property NejvyssiPredchudce As clsStromProduktu
		Get

			Dim lNejvyssiPredchudce As clsStromProduktu = Nothing

			Dim lPredchudce = StromProduktuSkupina

			While Not lPredchudce Is Nothing

				lNejvyssiPredchudce = lPredchudce

				lPredchudce = lPredchudce.StromProduktuSkupina

			End While

			Return lNejvyssiPredchudce


		End Get
	End Property


	''' <summary>
	''' Resyncs the node part of PodTypyAProdukty with PodTypy whatever the event kind: it collects
	''' stale nodes, removes them, then appends missing ones. Removal goes through a separate list
	''' because a collection cannot be modified while it is being enumerated.
	''' </summary>
	Private Sub ZmenaTypuProduktu(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

		Dim lOdeber As New ObservableCollection(Of clsStromProduktu)

		For Each lItem In PodTypyAProdukty

			If TypeOf lItem Is clsStromProduktu AndAlso Not PodTypy.Contains(lItem) Then

				lOdeber.Add(lItem)

			End If

		Next

		While lOdeber.Count > 0

			PodTypyAProdukty.Remove(lOdeber(0))

			lOdeber.RemoveAt(0)

		End While

		For Each lType In PodTypy

			If Not PodTypyAProdukty.Contains(lType) Then

				PodTypyAProdukty.Add(lType)

			End If

		Next

	End Sub

	''' <summary>
	''' Same resync as ZmenaTypuProduktu, but for products against Produkty.
	''' </summary>
	Private Sub ZmenaProduktu(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

		Dim lOdeber As New ObservableCollection(Of clsProdukt)

		For Each lItem In PodTypyAProdukty

			If TypeOf lItem Is clsProdukt AndAlso Not Produkty.Contains(lItem) Then

				lOdeber.Add(lItem)

			End If

		Next

		While lOdeber.Count > 0

			PodTypyAProdukty.Remove(lOdeber(0))

			lOdeber.RemoveAt(0)

		End While

		For Each lProdukt In Produkty

			If Not PodTypyAProdukty.Contains(lProdukt) Then

				PodTypyAProdukty.Add(lProdukt)

			End If

		Next

	End Sub

	''' <summary>
	''' Siblings without this node: other roots when there is no parent, otherwise the non-cancelled
	''' children of the same parent, in the same order as PodTypy.
	''' </summary>
	Public ReadOnly Property SousedniTypy As vcolStromProduktu
		Get

			With Me

				If StromProduktuSkupina Is Nothing Then

					Return New vcolStromProduktu("IDStromProduktuSkupina IS NULL AND Zruseno IS NULL AND ID<>" & ID & "", "Poradi, Zkratka")

				Else

					Return New vcolStromProduktu("IDStromProduktuSkupina=" & clsSQLDatabase.NotNull(.StromProduktuSkupina.ID) & " AND ID<>" & ID & " AND Zruseno IS NULL", "Poradi, Zkratka")

				End If

			End With

		End Get
	End Property

	''' <summary>
	''' Same sibling query, but including this node; OdeberZeSousednichTypu uses it to close the gap
	''' in Poradi.
	''' </summary>
	Public ReadOnly Property SousedniTypyVcetneMne As vcolStromProduktu
		Get

			With Me

				If StromProduktuSkupina Is Nothing Then

					Return New vcolStromProduktu("IDStromProduktuSkupina IS NULL AND Zruseno IS NULL ", "Poradi, Zkratka")

				Else

					Return New vcolStromProduktu("IDStromProduktuSkupina=" & clsSQLDatabase.NotNull(.StromProduktuSkupina.ID) & " AND Zruseno IS NULL", "Poradi, Zkratka")

				End If

			End With

		End Get
	End Property

	''' <summary>
	''' Depth is computed recursively up the parent chain: a root is 0, its child 1 and a grandchild
	''' 2.
	''' </summary>
	Public ReadOnly Property Uroven As Short
		Get
			If StromProduktuSkupina Is Nothing Then
				Return 0
			Else
				Return (StromProduktuSkupina.Uroven + 1)
			End If
		End Get
	End Property


	''' <summary>
	''' Cascades notifications: a new parent changes Uroven; cancelling notifies the parent's merged
	''' list; a name or abbreviation change refreshes both display texts.
	''' </summary>
	Protected Overrides Sub OnPropertyChanged(PropertyName As String)

		MyBase.OnPropertyChanged(PropertyName)

		Select Case PropertyName

			Case NameOf(StromProduktuSkupina)

				OnPropertyChanged(NameOf(Uroven))

			Case NameOf(Uroven)

				For Each lDitko In PodTypy

					' Each child runs this same case for its own children, so the Uroven
					' notification recurses through the whole subtree.
					lDitko.OnPropertyChanged(NameOf(lDitko.Uroven))

				Next


			Case NameOf(Zruseno)

				If Not StromProduktuSkupina Is Nothing Then

					StromProduktuSkupina.OnPropertyChanged(NameOf(PodTypyAProdukty))

				End If

			Case NameOf(Nazev), NameOf(Zkratka)

				OnPropertyChanged(NameOf(NazevProTVControll))
				OnPropertyChanged(NameOf(ToStringP))

		End Select



	End Sub

	Public ReadOnly Property MaPodTypy As Boolean

		Get

			Return PodTypy.Count > 0

		End Get

	End Property

	''' <summary>
	''' True when products hang directly under this node, regardless of child nodes.
	''' </summary>
	Public ReadOnly Property JeUzlova As Boolean

		Get

			Return Produkty.Count > 0

		End Get

	End Property

	Public ReadOnly Property JeRoot As Boolean

		Get

			Return IIf(StromProduktuSkupina Is Nothing, True, False)


		End Get


	End Property

	Public ReadOnly Property JePrazdna As Boolean

		Get

			' Reading either count forces the lazy views to be created.
			Return Produkty.Count = 0 AndAlso PodTypy.Count = 0

		End Get


	End Property


	Public ReadOnly Property Produkty As vcolProdukty
		Get

			If mProdukty Is Nothing Then

				mProdukty = New vcolProdukty("IDStromProduktu=" & ID & " AND Zruseno IS NULL", "Nazev, Zkratka")

			End If

			Return mProdukty

		End Get
	End Property


	''' <summary>
	''' Lowers by one, and saves, every sibling whose Poradi is higher than this node's, closing the
	''' gap; e.g. siblings 0,1,2,3 with this node at 1 leave the others at 0,1,2. This node's own
	''' Poradi is not changed.
	''' </summary>
	Public Sub OdeberZeSousednichTypu()

		For Each lType In SousedniTypyVcetneMne

			If lType.Poradi > Poradi Then

				lType.Poradi = lType.Poradi - 1

				lType.SaveMe()

			End If

		Next

	End Sub

	''' <summary>
	''' Swaps places with the sibling whose Poradi is one lower: e.g. this node at 3 and the sibling
	''' at 2 end as sibling 3 and this node 2, and both rows are saved.
	''' </summary>
	Public Sub MoveUp()

		For Each lType In SousedniTypy

			If lType.Poradi = Poradi - 1 Then

				lType.Poradi = Poradi

				lType.SaveMe()

			End If

		Next

		If Not JeRoot Then

			' Moves this node one slot forward in the parent's merged list so the displayed order
			' follows the swap without reloading; roots have no such list to update.
			Dim lIndex = StromProduktuSkupina.PodTypyAProdukty.IndexOf(Me)

			StromProduktuSkupina.PodTypyAProdukty.Move(lIndex, lIndex - 1)

		End If

		Poradi = Poradi - 1

		SaveMe()

	End Sub

	''' <summary>
	''' Mirror of MoveUp: the sibling one place later takes this node's Poradi, and this node moves
	''' one place later, also in the parent's merged list.
	''' </summary>
	Public Sub MoveDown()

		For Each lType In SousedniTypy

			If lType.Poradi = Poradi + 1 Then

				lType.Poradi = Poradi

				lType.SaveMe()

			End If

		Next

		If Not JeRoot Then

			Dim lIndex = StromProduktuSkupina.PodTypyAProdukty.IndexOf(Me)

			StromProduktuSkupina.PodTypyAProdukty.Move(lIndex, lIndex + 1)

		End If

		Poradi = Poradi + 1

		SaveMe()

	End Sub


	Public Overrides Sub SaveMe()

		' Read before the base save so the flag reflects the state before persisting; it decides
		' between inserting and updating the warehouse copy.
		Dim lJePrvniUloha As Boolean = IsNew

		MyBase.SaveMe()

		' Warehouse sync runs only when exactly one installed module is named "Sklady".
		If colModuly.DejInstalovaneModuly.Where(Function(c As clsModul) c.Nazev = "Sklady").Count = 1 Then

			If lJePrvniUloha Then

				StravovaniDB.UlozNovyStromProduktuDoSkladu(Me)

			Else

				StravovaniDB.AktualizujStromProduktuVeSklade(Me)

			End If

		End If

	End Sub

	Private Shared ReadOnly mDelky As New DelkyRetezcu

	''' <summary>
	''' Builds the default load settings (connection, table, key, audit columns, and a small static
	''' shared collection with an empty initial load), then lets UpravLoadParams override them.
	''' </summary>
	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

		Dim lLoadParams As DataRowBasedObject.LoadParams = Nothing

		lLoadParams.LoadCommandForAllMembers = "SELECT * FROM StromProduktu WHERE 1=1"
		lLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM StromProduktu"
		lLoadParams.PrimaryKeyNameForQuery = "ID"
		lLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
		lLoadParams.ConnectionName = "Stravovani"
		lLoadParams.TableName = "StromProduktu"
		lLoadParams.HasValue = True
		lLoadParams.HasColumnZmenil = True
		lLoadParams.HasColumnZmeneno = True
		lLoadParams.CollectionName = "colStromProduktu"

		' Passed ByRef so that the override's changes reach the returned value.
		UpravLoadParams(lLoadParams)

		Return lLoadParams

	End Function

	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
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

	''' <summary>
	''' Parent link: a null column yields Nothing (a root), otherwise the parent is looked up by ID
	''' in the shared collection; assigning Nothing writes DBNull.
	''' </summary>
	Public Property StromProduktuSkupina As clsStromProduktu
		Get
			If Me("IDStromProduktuSkupina") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsStromProduktu, Integer).GetItem(CInt(Me("IDStromProduktuSkupina")))
			End If
		End Get
		Set(value As clsStromProduktu)
			If value Is Nothing Then
				Me("IDStromProduktuSkupina") = DBNull.Value
			Else
				Me("IDStromProduktuSkupina") = value.ID
			End If
		End Set
	End Property

	<PopisParametru(1430)>
	Public Property UzivatelZrusil As clsUzivatel
		Get
			If Me("IDUzivateleZrusil") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
			End If
		End Get
		Set(value As clsUzivatel)
			If value Is Nothing Then
				Me("IDUzivateleZrusil") = DBNull.Value
			Else
				Me("IDUzivateleZrusil") = value.ID
			End If
		End Set
	End Property

	Public Property Nazev As String
		Get
			Return CStr(Me("Nazev"))
		End Get
		Set(value As String)
			Dim lHodnota As Object = value
			' MenimHodnotuPropertky may replace the incoming value and decides whether the column
			' is written at all; the value is then cut to 64 characters, matching
			' DelkyRetezcu.Nazev.
			Dim lMenim As Boolean = MenimHodnotuPropertky("Nazev", lHodnota)
			value = CStr(lHodnota)
			If lMenim Then
				If value IsNot Nothing Then value = Left(value, 64)
				Me("Nazev") = value
			End If
		End Set
	End Property

	''' <summary>
	''' Sibling order for the move and removal methods; stored as a nullable Byte.
	''' </summary>
	Public Property Poradi As Byte?
		Get
			Return CType(Me("Poradi"), Byte?)
		End Get
		Set(value As Byte?)
			Dim lHodnota As Object = value
			Dim lMenim As Boolean = MenimHodnotuPropertky("Poradi", lHodnota)
			value = CType(lHodnota, Byte?)
			If lMenim Then
				Me("Poradi") = value
			End If
		End Set
	End Property

	Public Property Vyhledavat As Boolean
		Get
			Return CBool(Me("Vyhledavat"))
		End Get
		Set(value As Boolean)
			Dim lHodnota As Object = value
			Dim lMenim As Boolean = MenimHodnotuPropertky("Vyhledavat", lHodnota)
			value = CBool(lHodnota)
			If lMenim Then
				Me("Vyhledavat") = value
			End If
		End Set
	End Property

	Public Property Zkratka As String
		Get
			Return CStr(Me("Zkratka"))
		End Get
		Set(value As String)
			Dim lHodnota As Object = value
			Dim lMenim As Boolean = MenimHodnotuPropertky("Zkratka", lHodnota)
			value = CStr(lHodnota)
			If lMenim Then
				' Cut to 6 characters, matching DelkyRetezcu.Zkratka.
				If value IsNot Nothing Then value = Left(value, 6)
				Me("Zkratka") = value
			End If
		End Set
	End Property

	Public ReadOnly Property Zmeneno As Date
		Get
			Return CDate(Me("Zmeneno"))
		End Get
	End Property

	<PopisParametru(102)>
	Public ReadOnly Property Zmenil As clsUzivatel
		Get
			Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
		End Get
	End Property

	Public Property Zruseno As Date?
		Get
			Return CType(Me("Zruseno"), Date?)
		End Get
		Set(value As Date?)
			Dim lHodnota As Object = value
			Dim lMenim As Boolean = MenimHodnotuPropertky("Zruseno", lHodnota)
			value = CType(lHodnota, Date?)
			If lMenim Then
				Me("Zruseno") = value
			End If
		End Set
	End Property

	''' <summary>
	''' Maps foreign-key column names to the properties that expose them, so that column changes are
	''' reported under the property name; any other column keeps its own name.
	''' </summary>
	Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

		Select Case ColumnName

			Case "IDStromProduktuSkupina"

				Return New String() {"StromProduktuSkupina"}

			Case "IDUzivateleZrusil"

				Return New String() {"UzivatelZrusil"}

			Case Else

				Return New String() {ColumnName}

		End Select

	End Function

	''' <summary>
	''' Maximum string lengths that the Nazev and Zkratka setters enforce; one shared instance is
	''' served through MaximalniDelka.
	''' </summary>
	Public Class DelkyRetezcu

		Friend Sub New()

		End Sub

		Public ReadOnly Property Zkratka As Integer
			Get
				Return 6
			End Get
		End Property

		Public ReadOnly Property Nazev As Integer
			Get
				Return 64
			End Get
		End Property

	End Class
End Class
