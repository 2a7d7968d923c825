' Maps rows of the TypyBonusu table in the Hotel connection onto clsTypBonusu objects and exposes
' them through a shared table collection and a filtered view. GetLoadParams fills the base class's
' load settings and then calls UpravLoadParams, which switches the shared data to SmallStatic and
' loads the whole table at start-up. Each property reads or writes its same-named column through
' the indexer, and setters pass through MenimHodnotuPropertky first. colTypyBonusu hands out one
' shared instance over SharedDataTable, and DejNezruseneBonusy hands out one reused view of rows
' with an empty Zruseno, sorted by Nazev.
Imports cz.solrovan.common
Imports cz.solrovan.sys


Public Class clsTypBonusu

    Inherits DataRowBasedObject


	' Máme-li něco specifického pro vytvoření v procedurách UpravLoadParams a UpravCreateParams

	' Musí mít parametr LoadParams jako ByRef, protože jinak se jeho změny neprojeví mimo proceduru
	' UpravLoadParams. Funguje to ale i bez "Overrides".

	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
		' GetLoadParams calls this last, so these two values replace its
		' LargeOnDemandUpdateIfPossible setting and its TOP 0 start-up query, and the whole
		' TypyBonusu table is read at once.
		LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
		LoadParams.LoadCommandForInitialLoad = "SELECT * " & _
		 "FROM TypyBonusu"
	End Sub

	''' <summary>
	''' The base class receives exactly these two property names from this hook; both are the string
	''' properties whose setters cut the value to a fixed length.
	''' </summary>
	Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
		Return New String() {"Nazev", "Zkratka"}
	End Function

	Public Overrides ReadOnly Property ToStringP() As String
		Get
			' A new object shows the text GRS returns for 3761 instead of Nazev.
			If Me.IsNew Then
				Return GRS(3761)
			Else
				Return Me.Nazev
			End If
		End Get
	End Property

	Public Sub ObnovMe()
		HotelDB.ObnovZrusenyTypBonusu(Me)
	End Sub

	' Shared velky kousek si pujcim primo z NoRelo clsNorelo
	Private Shared ReadOnly mDelky As DelkyRetezcu = New DelkyRetezcu

	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
		' Kod shodny pro naplneni hodnotami v konstruktoru

		Dim LoadParams As New LoadParams

		LoadParams.LoadCommandForAllMembers = "SELECT * " & _
		"FROM TypyBonusu WHERE 1=1"

		LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * " & _
		 "FROM TypyBonusu"

		LoadParams.PrimaryKeyNameForQuery = "ID" ' Nebo jiny nazev sloupce
		' These are defaults only: UpravLoadParams, called after them, overwrites
		' SharedCollectionLoadType and LoadCommandForInitialLoad, so that call must stay after
		' these assignments.
		LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

		LoadParams.ConnectionName = "Hotel"
		LoadParams.TableName = "TypyBonusu"
		LoadParams.HasValue = True
		LoadParams.HasColumnZmenil = True
		LoadParams.HasColumnZmeneno = True
		LoadParams.CollectionName = "colTypyBonusu"

		' Maly kousek kodu ziskaneho z nastroje
		UpravLoadParams(LoadParams)

		Return LoadParams
	End Function

	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
	Public Sub New()
		' Pokud tu náhodou nebudou žádné parametry a přesto napíšu New(),
		' Intellisense se mi znovu zmate a říkne, že existuje jen konstruktory bez
		' parametrů a proto už nabízet konstruktor s parametry nebude. Tato vlastnost
		' neexistuje v C#, kde Intellisense nabízí prostě vše, včetně parametrizovaných
		' konstruktorů, i když si jimi namotám nohy.

		MyBase.New()
	End Sub

	Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property

	Public Property Body() As Nullable(Of Integer)
		Get
			Return Me("Body")
		End Get
		Set(ByVal Value As Nullable(Of Integer))
            ' MenimHodnotuPropertky sees the new value first, and when it returns False the column
            ' keeps its old value.
            If Me.MenimHodnotuPropertky("Body", Value) = False Then Exit Property

			Me("Body") = Value
		End Set
	End Property

	Public Property Ciselny() As Boolean
		Get
			Return Me("Ciselny")
		End Get
		Set(ByVal Value As Boolean)
            If Me.MenimHodnotuPropertky("Ciselny", Value) = False Then Exit Property

			Me("Ciselny") = Value
		End Set
	End Property


	Public ReadOnly Property ID() As Short
		Get
			Return Me("ID")
		End Get
	End Property


	<PopisParametru(1430)> _
	Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
		Get
			' An empty column gives Nothing without a lookup; otherwise the stored ID is resolved
			' through colUzivatele.GetItem.
			If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing

			Return colUzivatele.GetItem(Me("IDUzivateleZrusil"))

		End Get
		Set(ByVal Value As cz.solrovan.sys.clsUzivatel)
			' Nothing clears the link by storing DBNull.Value, while any other user stores only
			' its ID.
			If Value Is Nothing Then
				Me("IDUzivateleZrusil") = DBNull.Value
			Else
				Me("IDUzivateleZrusil") = Value.ID
			End If
		End Set
	End Property


	Public Property Kopirovat() As Boolean
		Get
			Return Me("Kopirovat")
		End Get
		Set(ByVal Value As Boolean)
			If Me.MenimHodnotuPropertky("Kopirovat", Value) = False Then Exit Property

			Me("Kopirovat") = Value
		End Set
	End Property


	Public Property Nazev() As String
		Get
			Return Me("Nazev")
		End Get
		Set(ByVal Value As String)
			If Me.MenimHodnotuPropertky("Nazev", Value) = False Then Exit Property

			If Value IsNot Nothing Then Value = Left(Value, 50)

			Me("Nazev") = Value
		End Set
	End Property

	Public Property ProcentaDojezdnosti() As Double
		Get
			Return Me("ProcentaDojezdnosti")
		End Get
		Set(ByVal Value As Double)
            If Me.MenimHodnotuPropertky("ProcentaDojezdnosti", Value) = False Then Exit Property

			Me("ProcentaDojezdnosti") = Value
		End Set
	End Property

	Public Property Web() As Boolean
		Get
			Return Me("Web")
		End Get
		Set(ByVal Value As Boolean)
			If Me.MenimHodnotuPropertky("Web", Value) = False Then Exit Property

			Me("Web") = Value
		End Set
	End Property

	Public Property Zkratka() As String
		Get
			Return Me("Zkratka")
		End Get
		Set(ByVal Value As String)
            If Me.MenimHodnotuPropertky("Zkratka", Value) = False Then Exit Property

            ' Cut to 5 characters, the same number DelkyRetezcu.Zkratka reports, after
            ' MenimHodnotuPropertky has seen the full text; for example "ABCDEFG" is stored as
            ' "ABCDE", and shorter strings pass through unchanged.
            If Value IsNot Nothing Then Value = Left(Value, 5)

			Me("Zkratka") = Value
		End Set
	End Property

	Public ReadOnly Property Zmeneno() As Date
		Get
			Return Me("Zmeneno")
		End Get
	End Property

	<PopisParametru(102)> _
	Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
		Get
			Return colUzivatele.GetItem(Me("Zmenil"))
		End Get
	End Property


	Public Property Zruseno() As Nullable(Of Date)
		Get
			Return Me("Zruseno")
		End Get
		Set(ByVal Value As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("Zruseno", Value) = False Then Exit Property

			Me("Zruseno") = Value
		End Set
	End Property


	''' <summary>
	''' Reports the IDUzivateleZrusil column under the UzivatelZrusil property that wraps it; every
	''' other column already shares its name with its property.
	''' </summary>
	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		Select Case ColumnName
			Case "IDUzivateleZrusil"
				Return {"UzivatelZrusil"}

			Case Else
				Return {ColumnName}
		End Select
	End Function


	''' <summary>
	''' Holds the lengths the Nazev and Zkratka setters cut to; the Friend constructor keeps it from
	''' being created outside this assembly, and mDelky is the single instance MaximalniDelka
	''' returns.
	''' </summary>
	Public Class DelkyRetezcu
		Friend Sub New()
			' Nechceme můct vytvořit
		End Sub


		Public ReadOnly Property Zkratka() As Integer
			Get
				Return 5
			End Get
		End Property

		Public ReadOnly Property Nazev() As Integer
			Get
				Return 50
			End Get
		End Property
	End Class

End Class

Public Class colTypyBonusu
	Inherits cz.solrovan.common.TableBasedCollection(Of clsTypBonusu, Short)

	''' <summary>
	''' Built once, when the class is first used, over SharedDataTable; DejTypyBonusu returns this
	''' same instance on every call.
	''' </summary>
	Private Shared ReadOnly mMyCollection As New colTypyBonusu(SharedDataTable)

	Public Shared Function DejTypyBonusu() As colTypyBonusu
		Return mMyCollection
	End Function


	Public Shared Function DejNezruseneBonusy() As vcolTypyBonusu
		' The Static local is created on the first call and returned unchanged afterwards, so all
		' callers share one filtered and sorted view.
		Static Kolekce As vcolTypyBonusu = New vcolTypyBonusu

		Return Kolekce
	End Function


	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub
End Class

Public Class vcolTypyBonusu
	Inherits cz.solrovan.common.ViewBasedCollection(Of clsTypBonusu, Short)

	''' <summary>
	''' Filter and sort are fixed here, rows with a NULL Zruseno ordered by Nazev, and the Friend
	''' constructor keeps code outside the assembly from choosing others.
	''' </summary>
	Friend Sub New()
		MyBase.New("Zruseno IS NULL", "Nazev")
	End Sub
End Class
