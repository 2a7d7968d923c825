' Records which window URLs were opened and when they were closed, one LogHistory row per opening.
' colLogHistory.OtevrenoNoveURL creates a row and stores the URL through ChangeURL, and
' NastavZavreno later stamps the close time. The URL is kept as XML in URLOkna and parsed back
' into a cached object the first time URL is read.
Imports cz.solrovan.common

Public Class clsLogHistory
	Inherits DataRowBasedObject
	Implements IntLogHistory


	Private mURL As clsISKAMURL

	Public Overrides ReadOnly Property URL() As clsISKAMURL
		Get
			If mURL Is Nothing Then
				mURL = clsISKAMURL.DeserializeXML(URLOkna)
			End If
			Return mURL
		End Get
	End Property
	Public Sub ChangeURL(ByVal URL As clsISKAMURL) Implements IntLogHistory.ChangeURL
		URLOkna = clsISKAMURL.XML(URL)
		SaveMe()
		' Clearing the cache after saving makes the next URL read deserialize the XML just
		' written, before listeners are notified.
		mURL = Nothing

		OnPropertyChanged("URL")
	End Sub

	Public Sub NastavZavreno() Implements IntLogHistory.NastavZavreno
		' Full memory barriers on both sides keep the write of Zavreno and the save from being
		' reordered with memory accesses made before or after this call.
		System.Threading.Thread.MemoryBarrier()
		Zavreno = Now
		SaveMe()
		System.Threading.Thread.MemoryBarrier()
	End Sub



#Region " Popisky "

	Private Shared ReadOnly mDelky As New DelkyRetezcu
	Public Class DelkyRetezcu
		Friend Sub New()
		End Sub
		Public ReadOnly Property URLOkna() As Integer
			Get
				Return 1000
			End Get
		End Property

	End Class

#End Region

	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
		Dim Params As DataRowBasedObject.LoadParams = Nothing
		Params.LoadCommandForAllMembers = "SELECT * FROM LogHistory WHERE 1=1"
		Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LogHistory"
		Params.PrimaryKeyNameForQuery = "ID"
		Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
		Params.ConnectionName = "System"
		Params.TableName = "LogHistory"
		Params.HasValue = True
		Params.HasColumnZmenil = True
		Params.HasColumnZmeneno = True
		Params.CollectionName = "colLogHistory"
		UpravLoadParams(Params)
		Return Params
	End Function

	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
	Public Sub New()
	End Sub

	Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property

	Public ReadOnly Property ID() As Integer
		Get
			Return CInt(Me("ID"))
		End Get
	End Property

	Public ReadOnly Property Otevreno() As DateTime
		Get
			Return CDate(Me("Otevreno"))
		End Get
	End Property

	Public Property URLOkna() As String
		Get
			Return CStr(Me("URLOkna"))
		End Get
		Set(ByVal value As String)
			' When MenimHodnotuPropertky returns False, the setter ends without writing. Otherwise
			' the value is cut to 1000 characters, the limit DelkyRetezcu.URLOkna reports.
			If Not MenimHodnotuPropertky("URLOkna", value) Then Return
			If value IsNot Nothing Then value = Left(value, 1000)
			Me("URLOkna") = value
		End Set
	End Property

	Public Property Zavreno() As Nullable(Of DateTime)
		Get
			Return CType(Me("Zavreno"), Nullable(Of DateTime))
		End Get
		Set(ByVal value As Nullable(Of DateTime))
			If Not MenimHodnotuPropertky("Zavreno", value) Then Return
			Me("Zavreno") = value
		End Set
	End Property

	Public ReadOnly Property Zmeneno() As DateTime
		Get
			Return CDate(Me("Zmeneno"))
		End Get
	End Property

	<PopisParametru(102)>
	Public ReadOnly Property Zmenil() As clsUzivatel
		Get
			Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
		End Get
	End Property


End Class

Public Class colLogHistory
	Inherits TableBasedCollection(Of clsLogHistory, Integer)

	Public Shared Function OtevrenoNoveURL(ByVal URL As clsISKAMURL) As clsLogHistory
		Dim Log As clsLogHistory = GetNewItem()
		Log.ChangeURL(URL)
		Log.SaveMe()
		Return Log
	End Function

	Public Sub New(ByVal Where As String)
		MyBase.New(Where)
	End Sub
	Public Sub New(ByVal IDUzivatele As Integer)
		' Loads the user's 200 most recent openings into temp table #LH. It then keeps only rows
		' with no later opening of the same URL and returns up to 30 of them, newest first, with
		' just ID and Zmeneno. Example: A at 10:00, B at 10:05 and A at 10:10 yield A at 10:10 and
		' B.
		MyBase.New("SELECT TOP 200 * INTO #LH FROM LogHistory WHERE Zmenil=" & clsSQLDatabase.NotNull(IDUzivatele) & " ORDER BY Otevreno DESC " & vbNewLine &
															"SELECT TOP 30 LH1.ID, LH1.Zmeneno " & vbNewLine &
															"FROM #LH LH1 " & vbNewLine &
															"LEFT JOIN #LH LH2 ON LH2.Zmenil=LH1.Zmenil AND LH1.URLOkna=LH2.URLOkna AND LH2.Otevreno > LH1.Otevreno " & vbNewLine &
															"WHERE LH1.Zmenil = " & clsSQLDatabase.NotNull(IDUzivatele) & " AND LH2.ID IS NULL " & vbNewLine &
															"ORDER BY LH1.Otevreno DESC")
	End Sub
	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub


End Class
