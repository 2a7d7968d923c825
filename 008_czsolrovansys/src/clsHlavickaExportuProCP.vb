' Maps one row of table HlavickyExportuProCP to an object whose properties read and write the
' row's columns by name. GetLoadParams sets the table, key, connection and collection name, and
' UpravLoadParams then overrides the load type and the initial command. Each string setter passes
' its value through MenimHodnotuPropertky and cuts it to the length that the shared DelkyRetezcu
' instance also publishes. colHlavickyExportuProCP holds one shared collection over the shared
' data table, and vcolHlavickyExportuProCP gives filtered, sorted views of the same item type.
Imports cz.solrovan.common

''' <summary>
''' Objekt pro evidovani hlavicek exportu smlouvy predavaci do CP.
''' </summary>
Public Class clsHlavickaExportuProCP
	Inherits DataRowBasedObject

	''' <summary>
	''' GetLoadParams runs this last, so its values win: the initial load becomes the whole table
	''' instead of the empty TOP 0 result set set there.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM HlavickyExportuProCP"
	End Sub

	Public Overrides ReadOnly Property ToStringP() As String
		Get
			' A new object has no stored values yet, so a fixed text from GRS is returned instead
			' of the column values.
			If IsNew Then Return GRS(5154)
			' Joins three columns with single spaces; for IDUB "A1", Zkratka "XY" and
			' KontaktniOsoba "K" the result is "A1 XY K".
			Return Me.IDUB & " " & Zkratka & " " & KontaktniOsoba
		End Get
	End Property

	Public Overrides ReadOnly Property ToStringPvP() As String
		Get
			' Puts the result of GRS(5151, ": ") in front of the ToStringP text.
			Return GRS(5151, ": ") + Me.ToStringP
		End Get
	End Property


	''' <summary>
	''' One instance is shared by all objects of the class and handed out by MaximalniDelka, so the
	''' limits can be read without touching a row.
	''' </summary>
	Shared ReadOnly mDelky As New DelkyRetezcu

	Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
		Dim LoadParams As New LoadParams
		LoadParams.LoadCommandForAllMembers = "SELECT * FROM HlavickyExportuProCP WHERE 1=1"
		' By default the initial load fetches the columns but no rows; UpravLoadParams replaces
		' this command further down.
		LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM HlavickyExportuProCP"
		LoadParams.PrimaryKeyNameForQuery = "ID"
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
		LoadParams.ConnectionName = "System"
		LoadParams.TableName = "HlavickyExportuProCP"
		LoadParams.HasValue = True
		LoadParams.HasColumnZmenil = True
		LoadParams.HasColumnZmeneno = True
		LoadParams.CollectionName = "colHlavickyExportuProCP"
		' This must stay the last step, so that the adjustments in UpravLoadParams overwrite the
		' defaults assigned above.
		UpravLoadParams(LoadParams)
		Return LoadParams
	End Function

	''' <summary>
	''' Nemazat kod z konstruktoru! I kdyz je konstruktor prazdny a vypadá, ze nic nedela,
	''' tak si Visual Basic sám vlozi kod, ktery se smaze pri prepisu konstruktoru generovanym kodem.
	''' </summary>
	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Maximum lengths of the string columns. Each number must match the Left truncation in the
	''' setter of the same name; for example, PSC is 10 in both places.
	''' </summary>
	Public Class DelkyRetezcu
		''' <summary>
		''' The Friend constructor keeps instances inside this assembly; objects expose the single
		''' shared mDelky.
		''' </summary>
		Friend Sub New()
		End Sub
		Public ReadOnly Property IDUB() As Integer
			Get
				Return 50
			End Get
		End Property
		Public ReadOnly Property Zkratka() As Integer
			Get
				Return 50
			End Get
		End Property
		Public ReadOnly Property Nazev() As Integer
			Get
				Return 255
			End Get
		End Property
		Public ReadOnly Property KontaktniOsoba() As Integer
			Get
				Return 255
			End Get
		End Property
		Public ReadOnly Property Okres() As Integer
			Get
				Return 150
			End Get
		End Property
		Public ReadOnly Property Obec() As Integer
			Get
				Return 255
			End Get
		End Property
		Public ReadOnly Property CastObce() As Integer
			Get
				Return 255
			End Get
		End Property
		Public ReadOnly Property Ulice() As Integer
			Get
				Return 255
			End Get
		End Property
		Public ReadOnly Property CisloPopisne() As Integer
			Get
				Return 255
			End Get
		End Property
		Public ReadOnly Property CisloOrientacni() As Integer
			Get
				Return 255
			End Get
		End Property
		Public ReadOnly Property PSC() As Integer
			Get
				Return 10
			End Get
		End Property
	End Class
	Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property
	Public Property CastObce() As String
		Get
			Return CStr(Me("CastObce"))
		End Get
		Set(ByVal Value As String)
			' When MenimHodnotuPropertky returns False, the setter leaves the row untouched, and
			' the truncation and assignment are skipped.
			If Not Me.MenimHodnotuPropertky("CastObce", Value) Then Exit Property
			' Nothing passes through unchanged; a longer string keeps only its first 255
			' characters, matching DelkyRetezcu.CastObce.
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 255)
			Me("CastObce") = Value
		End Set
	End Property
	Public Property CisloOrientacni() As String
		Get
			Return CStr(Me("CisloOrientacni"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("CisloOrientacni", Value) Then Exit Property
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 255)
			Me("CisloOrientacni") = Value
		End Set
	End Property
	Public Property CisloPopisne() As String
		Get
			Return CStr(Me("CisloPopisne"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("CisloPopisne", Value) Then Exit Property
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 255)
			Me("CisloPopisne") = Value
		End Set
	End Property
	Public ReadOnly Property ID() As Short
		Get
			' The ID column is read as Short, matching the Short key type of both collection
			' classes.
			Return CShort(Me("ID"))
		End Get
	End Property
	Public Property IDUB() As String
		Get
			Return CStr(Me("IDUB"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("IDUB", Value) Then Exit Property
			' IDUB and Zkratka use the shorter limit of 50 characters.
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 50)
			Me("IDUB") = Value
		End Set
	End Property
	Public Property KontaktniOsoba() As String
		Get
			Return CStr(Me("KontaktniOsoba"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("KontaktniOsoba", Value) Then Exit Property
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 255)
			Me("KontaktniOsoba") = Value
		End Set
	End Property
	Public Property Nazev() As String
		Get
			Return CStr(Me("Nazev"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("Nazev", Value) Then Exit Property
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 255)
			Me("Nazev") = Value
		End Set
	End Property
	Public Property Obec() As String
		Get
			Return CStr(Me("Obec"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("Obec", Value) Then Exit Property
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 255)
			Me("Obec") = Value

		End Set
	End Property
	Public Property Okres() As String
		Get
			Return CStr(Me("Okres"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("Okres", Value) Then Exit Property
			' Okres is cut to 150 characters, so a 200-character value keeps its first 150.
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 150)
			Me("Okres") = Value
		End Set
	End Property
	Public Property PSC() As String
		Get
			Return CStr(Me("PSC"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("PSC", Value) Then Exit Property
			' PSC has the smallest limit, 10 characters.
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 10)
			Me("PSC") = Value
		End Set
	End Property
	Public Property Ulice() As String
		Get
			Return CStr(Me("Ulice"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("Ulice", Value) Then Exit Property
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 255)
			Me("Ulice") = Value
		End Set
	End Property
	Public Property Zkratka() As String
		Get
			Return CStr(Me("Zkratka"))
		End Get
		Set(ByVal Value As String)
			If Not Me.MenimHodnotuPropertky("Zkratka", Value) Then Exit Property
			If Value IsNot Nothing Then Value = Microsoft.VisualBasic.Left(Value, 50)
			Me("Zkratka") = Value
		End Set
	End Property
	Public ReadOnly Property Zmeneno() As Date
		Get
			' Zmeneno and Zmenil have no setters; the load parameters declare both columns through
			' HasColumnZmeneno and HasColumnZmenil.
			Return CDate(Me("Zmeneno"))
		End Get
	End Property
	<PopisParametru(102)>
	Public ReadOnly Property Zmenil() As clsUzivatel
		Get
			' Resolves the Short user ID in column Zmenil to the matching item of the shared
			' clsUzivatel collection.
			Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
		End Get
	End Property
End Class

Public Class colHlavickyExportuProCP
	Inherits TableBasedCollection(Of clsHlavickaExportuProCP, Short)

	''' <summary>
	''' Built once over SharedDataTable and returned by DejKolekci, so every caller works with the
	''' same items.
	''' </summary>
	Shared ReadOnly mMyCollection As New colHlavickyExportuProCP(SharedDataTable)
	Friend Sub New(ByVal Where As String)
		MyBase.New(Where)
	End Sub
	Public Shared Function DejKolekci() As colHlavickyExportuProCP
		Return mMyCollection
	End Function
	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub
End Class

Public Class vcolHlavickyExportuProCP
	Inherits ViewBasedCollection(Of clsHlavickaExportuProCP, Short)

	''' <summary>
	''' Both arguments go straight to the base view as its row filter and sort expression.
	''' </summary>
	Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
		MyBase.New(RowFilter, Sort)
	End Sub
End Class
