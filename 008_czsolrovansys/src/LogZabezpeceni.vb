Imports cz.solrovan.common

Public Class clsLogZabezpeceni
	Inherits DataRowBasedObject

	''' <summary>
	''' Any failure while building or saving the record is passed to clsLogError.LogError and not
	''' rethrown.
	''' </summary>
	Public Shared Sub NovyZaznam(ByVal Udalost As String, ByVal Data As String, ByVal URL As clsISKAMURL)
		Try
			Dim Zaznam As clsLogZabezpeceni = TableBasedCollection(Of clsLogZabezpeceni, Integer).GetNewItem()
			Zaznam.Data = Data
			Zaznam.Udalost = Udalost
			If URL IsNot Nothing Then
				Zaznam.URLOkna = clsISKAMURL.XML(URL)
			Else
				' A missing URL is stored as an empty string, which the URL property reads back as
				' Nothing.
				Zaznam.URLOkna = ""
			End If
			Zaznam.Terminal = clsJadroISKAM.GetJadro.Terminal
			Zaznam.SaveMe()
		Catch ex As Exception
			clsLogError.LogError(ex)
		End Try
	End Sub

	Public Overrides ReadOnly Property URL() As clsISKAMURL
		Get
			' Each read deserializes URLOkna afresh. An empty value means no URL was given.
			If URLOkna <> "" Then
				Return clsISKAMURL.DeserializeXML(URLOkna)
			Else
				Return Nothing
			End If
		End Get
	End Property

#Region " Popisky "

	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
		MyBase.UpravLoadParams(LoadParams)
		LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
		' GetLoadParams calls this last, so the initial load becomes WHERE 0=1, which brings the
		' table's columns but no rows.
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LogZabezpeceni WHERE 0=1"

	End Sub

	Private Shared ReadOnly mDelky As New DelkyRetezcu
	Public Class DelkyRetezcu
		Friend Sub New()
		End Sub
		Public ReadOnly Property Udalost() As Integer
			Get
				Return 30
			End Get
		End Property
		Public ReadOnly Property URLOkna() As Integer
			Get
				Return 1000
			End Get
		End Property


	End Class

#End Region

	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
		Dim Params As DataRowBasedObject.LoadParams = Nothing
		Params.LoadCommandForAllMembers = "SELECT * FROM LogZabezpeceni WHERE 1=1"
		Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LogZabezpeceni"
		Params.PrimaryKeyNameForQuery = "ID"
		Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
		Params.ConnectionName = "System"
		Params.TableName = "LogZabezpeceni"
		Params.HasValue = True
		Params.HasColumnZmenil = True
		Params.HasColumnZmeneno = True
		Params.CollectionName = "colLogZabezpeceni"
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

	Public Property Data() As String
		Get
			Return CStr(Me("Data"))
		End Get
		Set(ByVal value As String)
			If Not MenimHodnotuPropertky("Data", value) Then Return
			Me("Data") = value
		End Set
	End Property

	Public ReadOnly Property ID() As Integer
		Get
			Return CInt(Me("ID"))
		End Get
	End Property

	Public Property Terminal() As clsTerminal
		Get
			If Me("IDTerminaly") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsTerminal, Short).GetItem(CShort(Me("IDTerminaly")))
			End If
		End Get
		Set(ByVal value As clsTerminal)
			' Nothing is written as DBNull, leaving the terminal column empty; otherwise the
			' terminal's ID is stored.
			If value Is Nothing Then
				Me("IDTerminaly") = DBNull.Value
			Else
				Me("IDTerminaly") = value.ID
			End If
		End Set
	End Property

	Public Property Udalost() As String
		Get
			Return CStr(Me("Udalost"))
		End Get
		Set(ByVal value As String)
			If Not MenimHodnotuPropertky("Udalost", value) Then Return
			' Event names longer than 30 characters are cut, so a 45-character name keeps its
			' first 30, matching DelkyRetezcu.Udalost.
			If value IsNot Nothing Then value = Left(value, 30)
			Me("Udalost") = value
		End Set
	End Property

	Public Property URLOkna() As String
		Get
			Return CStr(Me("URLOkna"))
		End Get
		Set(ByVal value As String)
			If Not MenimHodnotuPropertky("URLOkna", value) Then Return
			If value IsNot Nothing Then value = Left(value, 1000)
			Me("URLOkna") = value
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

	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		Select Case ColumnName
			Case "IDTerminaly"
				Return New String() {"Terminal"}
			Case Else
				Return New String() {ColumnName}
		End Select
	End Function

End Class

Public Class colLogZabezpeceni
	Inherits TableBasedCollection(Of clsLogZabezpeceni, Integer)
	' Jen s Where, nikdy s parametry - v Excelu by to udělalo pěkný zmatek.
	Friend Sub New(ByVal Where As String)
		MyBase.New(Where)
		' Sorts the default view of this collection's table, so every range loaded through
		' DejLogZabezpeceni is presented newest first.
		CType(Me, TableBasedCollection(Of clsLogZabezpeceni, Integer).IHasDataTable).DataTable.DefaultView.Sort = "Zmeneno DESC"
	End Sub

	Public Shared Function DejLogZabezpeceni(ByVal OdData As DateTime, ByVal DoData As DateTime) As colLogZabezpeceni
		' The upper bound is exclusive and one day past DoData, so a midnight DoData includes that
		' whole day. Example: OdData day 1 and DoData day 3 select Zmeneno from day 1 00:00 up to,
		' but not including, day 4 00:00.
		Return New colLogZabezpeceni("Zmeneno>=" & clsSQLDatabase.NotNull(OdData) & " AND Zmeneno<" & clsSQLDatabase.NotNull(DoData.AddDays(1)))
	End Function

	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub
End Class
