' Represents one hotel room over a row of the Pokoje table on the Hotel connection, exposing its
' columns as typed properties and resolving stored foreign-key IDs to shared-collection objects
' through TableBasedCollection.GetItem. Price group, room type and bed count have no column of
' their own; they are read through the Kapacita link, and setting price group or type searches all
' capacities for the matching pair and swaps Kapacita. Occupancy counts, existing stays and group
' assignment are delegated to HotelDB, and out-of-service checks go to colObdobiMimoProvozPokoju.
' Obsazenost is read from whichever occupancy statistic last called OnObsazenostChanged.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsPokoj
	Inherits DataRowBasedObject

	Private Shared ReadOnly mDelky As New DelkyRetezcu

#Region "Překryté metody rodičovské třídy"

	''' <summary>
	''' Runs last in GetLoadParams, so these two values replace the defaults set there: the load
	''' type becomes SmallStatic instead of LargeOnDemandUpdateIfPossible, and the initial load
	''' reads every row of Pokoje instead of the empty TOP 0 result.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
		LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Pokoje"
	End Sub

	Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
		MyBase.OnPropertyChanged(PropertyName)

		' CenovaSkupina and TypPokoje are both read through Kapacita, so a Kapacita change also
		' raises notifications for them; those nested calls match no case here, so the chain stops
		' after one level.
		Select Case PropertyName
			Case NameOf(Kapacita)
				OnPropertyChanged(NameOf(CenovaSkupina))
				OnPropertyChanged(NameOf(TypPokoje))
		End Select
	End Sub

	Protected Overrides Sub OnNewItem()
		MyBase.OnNewItem()

		' A new room starts with Pohlavi set to the one-character code "0" and floor 0.
		Me.Pohlavi = "0"
		Me.Patro = 0
	End Sub

	''' <summary>
	''' CenovaSkupina and TypPokoje are listed although they have no column; both are Nothing
	''' whenever Kapacita is Nothing.
	''' </summary>
	Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
		Return {NameOf(ProvozBlok),
				NameOf(Nazev),
				NameOf(Kapacita),
				NameOf(CenovaSkupina),
				NameOf(TypPokoje)}
	End Function

#End Region

#Region "Rodičovská kolekce"

	Private mAtributyPokoje As vcolAtributyPokoju
	''' <summary>
	''' Kolekce atributů k danému pokoji, 0 až n.
	''' </summary>
	Public ReadOnly Property AtributyPokoje As vcolAtributyPokoju
		Get
			' Loaded from colAtributyPokoju on first read and kept in the field; nothing in this
			' class clears it, so later reads return the same collection object.
			If mAtributyPokoje Is Nothing Then mAtributyPokoje = colAtributyPokoju.DejAtributyPokoje(Me)
			Return mAtributyPokoje
		End Get
	End Property

	Private mObdobiMimoProvoz As vcolObdobiMimoProvozPokoju
	Public ReadOnly Property ObdobiMimoProvozPokoje As vcolObdobiMimoProvozPokoju
		Get
			' Cached on first read in the same way as AtributyPokoje.
			If mObdobiMimoProvoz Is Nothing Then mObdobiMimoProvoz = colObdobiMimoProvozPokoju.DejMimoProvozPokoje(Me)
			Return mObdobiMimoProvoz
		End Get
	End Property


#End Region

	Public Overrides ReadOnly Property ToStringP As String
		Get
			If Me.IsNew Then
				Return GRS(753) ' prázdný vzorový objekt typu Pokoje
			Else
				' A saved room gives block name, colon and room name, e.g. block "A" and room
				' "101" give "A:101"; when UzivatelZrusil is set, a separator and a resource text
				' are appended. IIf evaluates both branches, so GRS(36) is looked up even when
				' unused.
				Return ProvozBlok.Nazev & ":" & Nazev & IIf(UzivatelZrusil Is Nothing, "", " - " & GRS(36))
			End If
		End Get
	End Property

#Region "properties pokoje"

	''' <summary>
	''' Cenová skupina pokoje.
	''' </summary>
	Public Property CenovaSkupina As clsCenovaSkupina
		Get
			If Kapacita Is Nothing Then Return Nothing
			Return Kapacita.CenovaSkupina
		End Get
		Set(value As clsCenovaSkupina)
			' Assigning the current value again does nothing and skips the capacity search.
			If value Is CenovaSkupina Then Exit Property
			Dim Kap As clsKapacita
			' Keeps the current room type and looks for the capacity pairing it with the requested
			' price group. SingleOrDefault throws if more than one capacity matches. When none
			' matches, Kapacita stays unchanged and only an error dialog is shown.
			Kap = (From k As clsKapacita In colKapacity.DejVsechnyKapacity Where k.TypPokoje Is TypPokoje And k.CenovaSkupina Is value).SingleOrDefault
			If Kap IsNot Nothing Then
				Kapacita = Kap
			Else
				clsJadroISKAM.GetJadro().ErrorDialog(GRS(3768))
			End If
		End Set
	End Property

	Public ReadOnly Property JeMimoProvoz As Boolean
		Get
			' Same test as JePokojMimoProvoz(Today, Today): True when the period lookup for the
			' single day Today returns any entry.
			If colObdobiMimoProvozPokoju.DejMiMoProvozVObdobi2(Me, Today, Today).Count > 0 Then
				Return True
			End If
			Return False
		End Get
	End Property

	''' <summary>
	''' Vrací kompletní název pokoje pro zobrazení ve stavu pokojů.
	''' </summary>
	Public ReadOnly Property NazevProStafle As String
		Get
			Dim FirstChar As String
			' Uses at most the first five characters of the block name, uppercased; e.g. block
			' "Budova" and room "12" give "BUDOV:12", while a shorter block name is used whole.
			If ProvozBlok.Nazev.Length > 5 Then FirstChar = ProvozBlok.Nazev.Substring(0, 5) Else FirstChar = ProvozBlok.Nazev
			FirstChar = FirstChar.ToUpper
			Return FirstChar & ":" & Nazev
		End Get
	End Property

	''' <summary>
	''' Typ pokoje.
	''' </summary>
	Public Property TypPokoje As clsTypPokoje
		Get
			If Kapacita Is Nothing Then Return Nothing
			Return Kapacita.TypPokoje
		End Get
		Set(value As clsTypPokoje)
			If value Is TypPokoje Then Exit Property
			Dim Kap As clsKapacita
			' Mirror of the CenovaSkupina setter with the roles swapped: the current price group
			' is kept and a capacity with the requested room type is searched for.
			Kap = (From k As clsKapacita In colKapacity.DejVsechnyKapacity Where k.TypPokoje Is value And k.CenovaSkupina Is CenovaSkupina).SingleOrDefault
			If Kap IsNot Nothing Then
				Kapacita = Kap
			Else
				clsJadroISKAM.GetJadro().ErrorDialog(GRS(3768))
			End If
		End Set
	End Property

	''' <summary>
	''' Vrací počet lůžek na daném pokoji.
	''' </summary>
	Public ReadOnly Property PocetLuzek As Short?
		Get
			' The bed count comes from the price group, which itself is taken from Kapacita.
			Return CenovaSkupina.Luzek
		End Get
	End Property

	''' <summary>
	''' Funkce vrací True, pokud je pokoj mimo provoz v určitém období.
	''' </summary>
	''' <param name="Zacatek">Začátek období.</param>
	''' <param name="Konec">Konec období (včetně).</param>
	Public Function JePokojMimoProvoz(ByVal Zacatek As Date, ByVal Konec As Date) As Boolean
		If colObdobiMimoProvozPokoju.DejMiMoProvozVObdobi2(Me, Zacatek, Konec).Count > 0 Then Return True
		Return False
	End Function

	Public Function ExistujeUbytovani(ByVal Zacatek As Date, ByVal Konec As Date) As Boolean
		Return HotelDB.ExistujeUbytovani(Me.ID, Zacatek, Konec)
	End Function

	''' <summary>
	''' Vrací počet obsazených lůžek v určitém časovém období, s případnou výjimkou jednoho ubytování.
	''' </summary>
	''' <param name="Zacatek">Začátek období.</param>
	''' <param name="Konec">Konec období (včetně).</param>
	''' <param name="MimoUbytovani">Nezapočítávat lůžka obsazená ubytovaným v tomto ubytování.</param>
	Public Function PocetObsazenychLuzek(ByVal Zacatek As Date, ByVal Konec As Date, ByVal MimoUbytovani As clsUbytovani) As Integer
		Return HotelDB.PocetObsazenychLuzekNaPokoji(Me, Zacatek, Konec, MimoUbytovani)
	End Function

	''' <summary>
	''' Vrací počet obsazených lůžek v určitém časovém období.
	''' </summary>
	''' <param name="Zacatek">Začátek období.</param>
	''' <param name="Konec">Konec období (včetně).</param>
	Public Function PocetObsazenychLuzek(ByVal Zacatek As Date, ByVal Konec As Date) As Integer
		Return PocetObsazenychLuzek(Zacatek, Konec, Nothing)
	End Function


	Public Function PocetVolnychLuzek(ByVal Zacatek As Date, ByVal Konec As Date, ByVal MimoUbytovani As clsUbytovani) As Integer
		' Free beds are total beds minus beds occupied in the period, leaving MimoUbytovani out of
		' the occupied count; e.g. 4 beds with 3 occupied gives 1. The result is not clamped, so
		' overbooking gives a negative number.
		Dim Obsazenost As Integer = Me.PocetObsazenychLuzek(Zacatek, Konec, MimoUbytovani)

		Return CInt(Me.PocetLuzek - Obsazenost)
	End Function

	Public Sub PridelPokojSkupinam(IDSkupin As String)
		HotelDB.PridejPokojDoSkupin(Me, IDSkupin)
	End Sub


	''' <summary>
	''' Kolik je na pokoji volných lůžek ve zvoleném období, bez výjimky jednoho ubytování.
	''' </summary>
	''' <param name="Zacatek">Začátek obdobní.</param>
	''' <param name="Konec">Konec období (včetně).</param>
	Public Function PocetVolnychLuzek(ByVal Zacatek As Date, ByVal Konec As Date) As Integer
		Return PocetVolnychLuzek(Zacatek, Konec, Nothing)
	End Function

	''' <summary>
	''' Vrací True, pokud je tento pokoj první v bloku nejprve v rámci buňky a potom v rámci provozu
	''' </summary>
	Public ReadOnly Property JePrvniPokojVBunce As Boolean
		Get
			If Bunka Is Nothing Then
				Return False
			End If
			If Bunka.Pokoje.Count <= 0 Then
				Return False
			End If

			' The room counts as first when no room in its cell has a name comparing lower as a
			' string. With names "101", "102" and "110" only "101" qualifies. The comparison is on
			' text, not numbers, so "9" sorts after "10", and two rooms sharing the lowest name
			' are both first.
			Return (From x As clsPokoj In Bunka.Pokoje Where x.Nazev < Nazev).Count = 0
		End Get
	End Property

	''' <summary>
	''' Vrací True, pokud se na buňce, v rámci níž je tento pokoj umístě, nachází alespoň ještě jeden pokoj jiný
	''' </summary>
	Public ReadOnly Property JeNePrvniPokojVBunce As Boolean
		Get
			If Bunka Is Nothing Then
				Return False
			End If
			' True exactly when some room in the cell has a lower name, so for a room inside a
			' cell this is the opposite of JePrvniPokojVBunce; with no cell, both return False.
			If Bunka.Pokoje.Where(Function(p As clsPokoj) p.Nazev < Me.Nazev).Count <= 0 Then
				Return False
			End If

			Return True
		End Get
	End Property

	''' <summary>
	''' Zavolá OnPropertyChanged pro property Obsazenost pokud se Obsazenost změnila
	''' </summary>
	Friend Sub OnObsazenostChanged(ByVal Statistika As clsStatistikaObsazenostiPokoju)
		' The statistic is stored before the notification is raised because listeners that read
		' Obsazenost in response get their value from it.
		mStatistikaObsazenosti = Statistika
		OnPropertyChanged(NameOf(Obsazenost))
	End Sub

	Private mStatistikaObsazenosti As clsStatistikaObsazenostiPokoju

	''' <summary>
	''' The room's occupancy from the statistic that last updated it, or Nothing before any has.
	''' </summary>
	Public ReadOnly Property Obsazenost As Object
		Get
			If mStatistikaObsazenosti Is Nothing Then Return Nothing
			' Nothing is cached; the stored statistic is asked again on every read.
			Return mStatistikaObsazenosti.DejInformaceOObsazenosti(Me)
		End Get
	End Property


	''' <summary>
	''' Enumerate určující filtr vypsaných pokojů u Ubytovány
	''' </summary>
	Public Enum TypObsazeniPokoje
		Vse = 0
		Muzi = 1
		Zeny = 2
		Smisene = 3
		Prazdne = 4
	End Enum


	''' <summary>
	''' Built once on the first call and then shared by all callers as a read-only list. It holds
	''' one entry per enum value in the order 0 to 4, each paired with a text from GRS.
	''' </summary>
	Private Shared lTypyObsazeniPokoju As Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypObsazeniPokoje))
	Private Shared ReadOnly lTypyObsazeniPokojuSync As New Object
	Public Shared Function TypyObsazeniPokoju() As Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypObsazeniPokoje))
		If lTypyObsazeniPokoju Is Nothing Then
			SyncLock lTypyObsazeniPokojuSync
				' Checked again inside the lock so that two threads that both passed the first
				' check do not both build the list.
				If lTypyObsazeniPokoju Is Nothing Then
					Dim List As New List(Of clsPopisEnumu(Of TypObsazeniPokoje))
					List.Add(New clsPopisEnumu(Of TypObsazeniPokoje)(TypObsazeniPokoje.Vse, GRS(1122)))
					List.Add(New clsPopisEnumu(Of TypObsazeniPokoje)(TypObsazeniPokoje.Muzi, GRS(3892)))
					List.Add(New clsPopisEnumu(Of TypObsazeniPokoje)(TypObsazeniPokoje.Zeny, GRS(3893)))
					List.Add(New clsPopisEnumu(Of TypObsazeniPokoje)(TypObsazeniPokoje.Smisene, GRS(1125)))
					List.Add(New clsPopisEnumu(Of TypObsazeniPokoje)(TypObsazeniPokoje.Prazdne, GRS(1126)))

					'Konvertuj do ReadOnly sbírky
					lTypyObsazeniPokoju = List.AsReadOnly
				End If
			End SyncLock
		End If

		Return lTypyObsazeniPokoju
	End Function

#End Region

#Region "Datové vlastnosti"

	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
		Dim Params As DataRowBasedObject.LoadParams = Nothing
		' Defaults for the shared Pokoje collection; the load type and initial-load command set
		' here are replaced by UpravLoadParams below.
		Params.LoadCommandForAllMembers = "SELECT * FROM Pokoje WHERE 1=1"
		Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Pokoje"
		Params.PrimaryKeyNameForQuery = "ID"
		Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		Params.ConnectionName = "Hotel"
		Params.TableName = "Pokoje"
		Params.HasValue = True
		Params.HasColumnZmenil = True
		Params.HasColumnZmeneno = True
		Params.CollectionName = "colPokoje"
		' Called after all defaults so the override's values win; the parameter is ByRef, so its
		' changes land in Params.
		UpravLoadParams(Params)
		Return Params
	End Function

	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
	Public Sub New()
	End Sub

	''' <summary>
	''' Every room returns the same shared instance; its numbers match the truncation lengths used
	''' by the string setters below.
	''' </summary>
	Public ReadOnly Property MaximalniDelka As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property

	Public Property Aktivni As Boolean
		Get
			Return CBool(Me("Aktivni"))
		End Get
		Set(value As Boolean)
			' The column is written only when MenimHodnotuPropertky returns True; every scalar
			' setter below follows this pattern.
			If MenimHodnotuPropertky("Aktivni", value) Then
				Me("Aktivni") = value
			End If
		End Set
	End Property

	Public ReadOnly Property ID As Integer
		Get
			Return CInt(Me("ID"))
		End Get
	End Property

	Public Property Bunka As clsBunka
		Get
			If Me("IDBunky") Is Nothing Then Return Nothing
			' The stored ID is resolved through the shared clsBunka collection on every read.
			Return TableBasedCollection(Of clsBunka, Short).GetItem(CShort(Me("IDBunky")))
		End Get
		Set(value As clsBunka)
			' Stores only the ID, or DBNull.Value for Nothing. Unlike the scalar setters, the link
			' setters write the column without calling MenimHodnotuPropertky.
			If value Is Nothing Then
				Me("IDBunky") = DBNull.Value
			Else
				Me("IDBunky") = value.ID
			End If
		End Set
	End Property

	Public Property Elektromer As clsElektromer
		Get
			If Me("IDElektromery") Is Nothing Then Return Nothing
			' Same lookup pattern as Bunka, for the IDElektromery column.
			Return TableBasedCollection(Of clsElektromer, Short).GetItem(CShort(Me("IDElektromery")))
		End Get
		Set(value As clsElektromer)
			If value Is Nothing Then
				Me("IDElektromery") = DBNull.Value
			Else
				Me("IDElektromery") = value.ID
			End If
		End Set
	End Property

	Public Property Kapacita As clsKapacita
		Get
			If Me("IDKapacity") Is Nothing Then Return Nothing
			' Kapacita is the one stored link from which CenovaSkupina, TypPokoje and PocetLuzek
			' are derived.
			Return TableBasedCollection(Of clsKapacita, Integer).GetItem(CInt(Me("IDKapacity")))
		End Get
		Set(value As clsKapacita)
			If value Is Nothing Then
				Me("IDKapacity") = DBNull.Value
			Else
				Me("IDKapacity") = value.ID
			End If
		End Set
	End Property

	<PopisParametru(386)>
	Public Property ProvozBlok As clsProvoz
		Get
			If Me("IDProvozyBlok") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of clsProvoz, Short).GetItem(CShort(Me("IDProvozyBlok")))
		End Get
		Set(value As clsProvoz)
			If value Is Nothing Then
				Me("IDProvozyBlok") = DBNull.Value
			Else
				Me("IDProvozyBlok") = value.ID
			End If
		End Set
	End Property

	<PopisParametru(1430)>
	Public Property UzivatelZrusil As clsUzivatel
		Get
			If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
		End Get
		Set(value As clsUzivatel)
			If value Is Nothing Then
				Me("IDUzivateleZrusil") = DBNull.Value
			Else
				Me("IDUzivateleZrusil") = value.ID
			End If
		End Set
	End Property

	Public Property MimoProvozDo As Date?
		Get
			Return CType(Me("MimoProvozDo"), Date?)
		End Get
		Set(value As Date?)
			If MenimHodnotuPropertky("MimoProvozDo", value) Then
				Me("MimoProvozDo") = value
			End If
		End Set
	End Property

	Public Property MimoProvozOd As Date?
		Get
			Return CType(Me("MimoProvozOd"), Date?)
		End Get
		Set(value As Date?)
			If MenimHodnotuPropertky("MimoProvozOd", value) Then
				Me("MimoProvozOd") = value
			End If
		End Set
	End Property

	Public Property Nazev As String
		Get
			Return CStr(Me("Nazev"))
		End Get
		Set(value As String)
			If MenimHodnotuPropertky("Nazev", value) Then
				' Truncated to 50 characters, matching DelkyRetezcu.Nazev. MenimHodnotuPropertky
				' sees the untruncated value: a 60-character name is checked whole, then stored as
				' its first 50 characters.
				If value IsNot Nothing Then value = Left(value, 50)
				Me("Nazev") = value
			End If
		End Set
	End Property

	Public Property Patro As Short?
		Get
			Return CType(Me("Patro"), Short?)
		End Get
		Set(value As Short?)
			If MenimHodnotuPropertky("Patro", value) Then
				Me("Patro") = value
			End If
		End Set
	End Property

	Public Property Pohlavi As String
		Get
			Return CStr(Me("Pohlavi"))
		End Get
		Set(value As String)
			If MenimHodnotuPropertky("Pohlavi", value) Then
				' Truncated to one character, matching DelkyRetezcu.Pohlavi; e.g. "01" is stored
				' as "0".
				If value IsNot Nothing Then value = Left(value, 1)
				Me("Pohlavi") = value
			End If
		End Set
	End Property

	Public Property Poznamka As String
		Get
			Return CStr(Me("Poznamka"))
		End Get
		Set(value As String)
			If MenimHodnotuPropertky("Poznamka", value) Then
				' Truncated to 300 characters, matching DelkyRetezcu.Poznamka.
				If value IsNot Nothing Then value = Left(value, 300)
				Me("Poznamka") = value
			End If
		End Set
	End Property

	Public Property Telefon As String
		Get
			Return CStr(Me("Telefon"))
		End Get
		Set(value As String)
			If MenimHodnotuPropertky("Telefon", value) Then
				' Truncated to 4 characters, matching DelkyRetezcu.Telefon; e.g. "123456" is
				' stored as "1234".
				If value IsNot Nothing Then value = Left(value, 4)
				Me("Telefon") = value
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
			' Unlike the other links, this one has no Nothing check; the Zmenil column is
			' converted to Short directly.
			Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
		End Get
	End Property

	Public Property Zruseno As Date?
		Get
			Return CType(Me("Zruseno"), Date?)
		End Get
		Set(value As Date?)
			If MenimHodnotuPropertky("Zruseno", value) Then
				Me("Zruseno") = value
			End If
		End Set
	End Property

	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		' Maps each foreign-key column to the object property that exposes it. Any other column
		' name is returned unchanged, which fits because the scalar properties carry their column
		' names.
		Select Case ColumnName
			Case "IDBunky"
				Return {"Bunka"}
			Case "IDElektromery"
				Return {"Elektromer"}
			Case "IDKapacity"
				Return {"Kapacita"}
			Case "IDProvozyBlok"
				Return {"ProvozBlok"}
			Case "IDUzivateleZrusil"
				Return {"UzivatelZrusil"}
			Case Else
				Return {ColumnName}
		End Select
	End Function

#End Region

#Region "Definice tříd parametrů a vlastností"

	''' <summary>
	''' The Friend constructor limits instances to this assembly; clsPokoj shares a single one
	''' through mDelky.
	''' </summary>
	Public Class DelkyRetezcu
		Friend Sub New()
		End Sub

		Public ReadOnly Property Nazev As Integer
			Get
				Return 50
			End Get
		End Property

		Public ReadOnly Property Poznamka As Integer
			Get
				Return 300
			End Get
		End Property

		Public ReadOnly Property Pohlavi As Integer
			Get
				Return 1
			End Get
		End Property

		Public ReadOnly Property Telefon As Integer
			Get
				Return 4
			End Get
		End Property
	End Class
#End Region

End Class
