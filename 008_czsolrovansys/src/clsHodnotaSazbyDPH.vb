' Maps rows of HodnotySazbyDPH, each of which pairs a SazbyDPH kind with a value Sazba and a start
' date Zacatek. A row is marked cancelled through Zruseno and UzivatelZrusil. The shared
' collection loads only rows whose Zruseno is empty, and colHodnotySazbyDPH.DejHodnotuSazbyDPH
' picks from it the row valid on a given date. Other shared methods hand bulk saving and history
' removal to SystemDB. vcolHodnotySazbyDPH shows the history of one kind ordered by start date, or
' an empty view.
Imports cz.solrovan.common
#If Web Then
Imports cz.solrovan.centralni.web
#End If

''' <summary>
''' Sazba DPH sdružená s datem platnosti.
''' </summary>
Public Class clsHodnotaSazbyDPH
	Inherits DataRowBasedObject

	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
		' Overrides the defaults in GetLoadParams, so the shared table starts with every row whose
		' Zruseno is NULL instead of with no rows.
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM HodnotySazbyDPH WHERE Zruseno IS NULL"
	End Sub

	Shared ReadOnly mDelky As New DelkyRetezcu

	Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
		Dim LoadParams As New LoadParams
		LoadParams.LoadCommandForAllMembers = "SELECT * FROM HodnotySazbyDPH WHERE 1=1"
		LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM HodnotySazbyDPH"
		LoadParams.PrimaryKeyNameForQuery = "ID"
		LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		LoadParams.ConnectionName = "System"
		LoadParams.TableName = "HodnotySazbyDPH"
		LoadParams.HasValue = True
		LoadParams.HasColumnZmenil = True
		LoadParams.HasColumnZmeneno = True
		LoadParams.CollectionName = "colHodnotySazbyDPH"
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

	Public Class DelkyRetezcu
		Friend Sub New()
		End Sub
		''' <summary>
		''' IDkSazbyDPH is stored as a single character, which gives the length of 1.
		''' </summary>
		Public ReadOnly Property IDkSazbyDPH() As Integer
			Get
				Return 1
			End Get
		End Property
	End Class
	Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property
	Public ReadOnly Property ID() As Short
		Get
			Return CShort(Me("ID"))
		End Get
	End Property
	Public ReadOnly Property kSazbyDPH() As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of SazbyDPH))
		Get
			Return colSazbyDPH.DejKolekci
		End Get
	End Property
	Public ReadOnly Property SazbyDPHPopis As String
		Get
			' SingleOrDefault gives Nothing when no description has this ID, and it throws when
			' more than one does.
			Dim SazbaDPHPopis As clsPopisEnumu(Of SazbyDPH) = kSazbyDPH.SingleOrDefault(Function(Poloz) (Poloz.ID = IDkSazbyDPH))
			If SazbaDPHPopis IsNot Nothing Then Return SazbaDPHPopis.Popis
			' An unknown kind yields an empty string rather than Nothing.
			Return ""
		End Get
	End Property
	Public Property IDkSazbyDPH As SazbyDPH
		Get
			' The stored one-character code is turned into its character code, which becomes the
			' enum value. The setter does the reverse with Chr, so the value 65 is stored as "A".
			Return Asc(Me("IDkSazbyDPH"))
		End Get
		Set(ByVal value As SazbyDPH)
			Me("IDkSazbyDPH") = Chr(value)
		End Set
	End Property
	Public Property UzivatelZrusil As clsUzivatel
		Get
			If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
			Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
		End Get
		Set(ByVal Value As clsUzivatel)
			' Nothing clears the column to DBNull; otherwise only the user's ID is stored.
			If Value Is Nothing Then Me("IDUzivateleZrusil") = DBNull.Value Else Me("IDUzivateleZrusil") = Value.ID
		End Set
	End Property
	Public Property Sazba() As Byte?
		Get
			Return DirectCast(Me("Sazba"), Byte?)
		End Get
		Set(ByVal Value As Byte?)
			If Not Me.MenimHodnotuPropertky("Sazba", Value) Then Exit Property
			Me("Sazba") = Value
		End Set
	End Property
	Public Property Zacatek() As Date
		Get
			Return CDate(Me("Zacatek"))
		End Get
		Set(ByVal Value As Date)
			If Not Me.MenimHodnotuPropertky("Zacatek", Value) Then Exit Property
			Me("Zacatek") = Value
		End Set
	End Property
	Public ReadOnly Property Zmeneno() As Date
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
	Public Property Zruseno() As Date?
		Get
			Return DirectCast(Me("Zruseno"), Date?)
		End Get
		Set(ByVal Value As Date?)
			If Not Me.MenimHodnotuPropertky("Zruseno", Value) Then Exit Property
			Me("Zruseno") = Value
		End Set
	End Property
	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		Select Case ColumnName
			Case "IDkSazbyDPH"
				' SazbyDPHPopis is derived from this column, so a change to the column is reported
				' under both property names.
				Return New String() {"IDkSazbyDPH", "SazbyDPHPopis"}
			Case "IDUzivateleZrusil"
				' This column name differs from its property, so it is mapped to UzivatelZrusil.
				Return New String() {"UzivatelZrusil"}
			Case Else
				' Every other column shares its name with its property.
				Return New String() {ColumnName}
		End Select
	End Function

End Class

Public Class colHodnotySazbyDPH
	Inherits TableBasedCollection(Of clsHodnotaSazbyDPH, Short)

	Public Shared Function DejHodnotuSazbyDPH(ByVal SazbaDPH As clsPopisEnumu(Of SazbyDPH), ByVal Datum As DateTime) As clsHodnotaSazbyDPH
		' Keeps rows of the given kind that started on or before Datum and are not cancelled, with
		' the newest start first. For example, with starts on day 1 and day 10 and Datum on day 7,
		' only the day 1 row qualifies, so it is picked.
		Dim HodnotySazbyDPH As DataRow() = SharedDataTable.Select("IDkSazbyDPH=" & clsSQLDatabase.NotNullFiltr(SazbaDPH.ID) & " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) & " AND Zruseno IS NULL", "Zacatek DESC")
		' When no row matches, a new item from GetNewItem is returned rather than Nothing.
		If HodnotySazbyDPH.Length = 0 Then Return GetNewItem()
		' The first row has the latest valid start; its ID cell is converted through Integer to
		' the Short key of the collection.
		Return GetItem(CShort(CInt(HodnotySazbyDPH(0)("ID"))))
	End Function
	Public Shared Sub HromadneUlozeni(ByVal NaplneniTabulkyZmeny As String, ByVal Datum As Date)
		SystemDB.HromadneUlozeniZmenHodnotSazebDPH(NaplneniTabulkyZmeny, Datum)
	End Sub
	Public Shared Function DejHodnotuSazbyDPHHistorie(ByVal IDkSazbyDPH As String) As vcolHodnotySazbyDPH
		Return New vcolHodnotySazbyDPH(IDkSazbyDPH)
	End Function
	Public Shared Sub OdstranZHistorie(ByVal HodnotaSazbyDPH As clsHodnotaSazbyDPH)
		SystemDB.OdstranZHistorie(HodnotaSazbyDPH)
	End Sub
	Public Shared Function DejPrazdnyPohledHodnotySazbyDPH() As vcolHodnotySazbyDPH
		' Uses the Friend constructor, whose 0=1 filter matches no row.
		Return New vcolHodnotySazbyDPH
	End Function

	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub

End Class


Public Class vcolHodnotySazbyDPH
	Inherits ViewBasedCollection(Of clsHodnotaSazbyDPH, Integer)

	Public Sub New(ByVal IDkSazbyDPH As String)
		' The code is quoted in the filter because the column holds a character; rows come sorted
		' by Zacatek ascending, oldest first.
		MyBase.New("IDkSazbyDPH='" & IDkSazbyDPH & "' AND Zruseno IS NULL", "Zacatek")
	End Sub

	Friend Sub New()
		MyBase.New("0=1", "Zacatek") 'prazdny data view
	End Sub
End Class
