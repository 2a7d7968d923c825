Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class ParametrPrehledu
	Inherits clsViewModelBase

	''' <summary>
	''' Shared by all instances and built on first read of TypyPopisyStruktura; maps each Typy value
	''' to its own name.
	''' </summary>
	Private Shared mTypy As Dictionary(Of Typy, String)

	''' <summary>
	''' Kolekce s možnými periodami
	''' </summary>
	Public ReadOnly Property VychoziHodnotyDat As ReadOnlyCollection(Of clsPopisEnumu(Of VychoziHodnotyEnum))
		Get
			' Checked once before and once after taking the lock. The list is stored in a Shared
			' field, so once built it is returned to every instance.
			If mVychoziHodnoty Is Nothing Then
				SyncLock mVychoziHodnotySync
					If mVychoziHodnoty Is Nothing Then
						Dim lPeriody As New List(Of clsPopisEnumu(Of VychoziHodnotyEnum))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.Dnes, GRS(201)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.Vcera, GRS(1535)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.Ted, GRS(3984)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.ZacatekPredminulehoMesice, GRS(4494)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.KonecPredminulehoMesice, GRS(4495)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.ZacatekMinulehoMesice, GRS(203)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.KonecMinulehoMesice, GRS(205)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.ZacatekMesice, GRS(202)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.KonecMesice, GRS(204)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.ZacatekPristihoMesice, GRS(3985)))
						lPeriody.Add(New clsPopisEnumu(Of VychoziHodnotyEnum)(VychoziHodnotyEnum.KonecPristihoMesice, GRS(3986)))
						' The order of the Add calls is the order the choices are offered in.
						mVychoziHodnoty = lPeriody.AsReadOnly
					End If
				End SyncLock
				
			End If
			Return mVychoziHodnoty
		End Get

	End Property

	Private Shared mVychoziHodnoty As ReadOnlyCollection(Of clsPopisEnumu(Of VychoziHodnotyEnum))
	Private ReadOnly mVychoziHodnotySync As New Object

	''' <summary>
	''' Built lazily without a lock; the labels are the enum names themselves, not localized texts.
	''' </summary>
	Public ReadOnly Property TypyPopisyStruktura As Dictionary(Of Typy, String)
		Get

			If mTypy Is Nothing Then
				mTypy = New Dictionary(Of Typy, String)
				Dim lTyp As Typy

				For Each lTyp In [Enum].GetValues(GetType(Typy))
					mTypy.Add(lTyp, lTyp.ToString)
				Next
			End If
			Return mTypy
		End Get
	End Property

	Enum Typy
		DateTimeRozsah
		DateRozsah
		DateTimeJeden
		DateJeden
		Text
		CeleCislo
		Money
		Provozy
		Bloky
		Terminaly
		SQLEnum
		IDs
		Logicke
		StavovaciProvozy
		DateMesic
		SkladoveProvozy
	End Enum

	''' <summary>
	''' Default values store these members by name (GetName when written, TryParse when read), so
	''' renaming a member stops older stored texts from resolving.
	''' </summary>
	Enum VychoziHodnotyEnum
		Dnes = 0
		Vcera = 1
		Ted = 2
		ZacatekPredminulehoMesice = 3
		KonecPredminulehoMesice = 4
		ZacatekMinulehoMesice = 5
		KonecMinulehoMesice = 6
		ZacatekMesice = 7
		KonecMesice = 8
		ZacatekPristihoMesice = 9
		KonecPristihoMesice = 10
	End Enum

	Private mPrehled As clsPrehled

	''' <summary>
	''' A parameter always belongs to one overview; the setters and the delete command go through
	''' it.
	''' </summary>
	Friend Sub New(Prehled As clsPrehled)
		mPrehled = Prehled
	End Sub

	''' <summary>
	''' Returns the serialized XML form.
	''' </summary>
	Public Overrides Function ToString() As String
		Return XML
	End Function


	Private mTyp As Typy
	Public Property Typ As Typy
		Get
			Return mTyp
		End Get
		Set(value As Typy)
			If mTyp <> value Then
				mTyp = value
				' The stored default is parsed by type, so a text written for the old type is
				' cleared rather than reinterpreted.
				mVychoziHodnota = ""
				OnPropertyChanged("Typ")
				ZapisParametryPrehleduDoXML()
				' Switching to or from SQLEnum reloads or re-announces the lookup collection.
				obnovKolekciSQLEnum()
			End If

		End Set
	End Property

	Private mNazev As String
	Public Property Nazev As String
		Get
			Return mNazev
		End Get
		Set(value As String)
			If mNazev <> value Then
				mNazev = value
				OnPropertyChanged("Nazev")
				ZapisParametryPrehleduDoXML()
			End If
		End Set
	End Property


	Private mTabulka As String
	Public Property Tabulka As String
		Get
			Return mTabulka
		End Get
		Set(value As String)
			' Unlike the other setters there is no equality check, so assigning the same value
			' still notifies and rewrites the overview XML.
			mTabulka = value
			OnPropertyChanged("Tabulka")
			ZapisParametryPrehleduDoXML()
		End Set
	End Property

	Private mPrompt As String
	Public Property Prompt As String
		Get
			' Falls back to Nazev when no prompt is set, so a parameter without an explicit prompt
			' is shown with its name.
			Return IIf(String.IsNullOrEmpty(mPrompt), Nazev, mPrompt)
		End Get
		Set(value As String)
			If mPrompt <> value Then
				mPrompt = value
				OnPropertyChanged("Prompt")
				ZapisParametryPrehleduDoXML()
			End If
		End Set
	End Property

	Private mSQLEnumDotaz As String
	Public Property SQLEnumDotaz As String
		Get
			Return mSQLEnumDotaz
		End Get
		Set(value As String)
			If mSQLEnumDotaz <> value Then
				mSQLEnumDotaz = value
				OnPropertyChanged("SQLEnumDotaz")
				ZapisParametryPrehleduDoXML()

				obnovKolekciSQLEnum()
			End If
		End Set
	End Property

	''' <summary>
	''' Only Nazev is validated; an empty string means no error for any property.
	''' </summary>
	Protected Overrides Function Validace(PropertyName As String) As String
		Select Case PropertyName
			Case "Nazev"
				If String.IsNullOrEmpty(Nazev) Then
					Return GRS(3979)
				End If

		End Select
		Return ""
	End Function

	''' <summary>
	''' Stays Nothing until a query succeeds with at least one row.
	''' </summary>
	Private mKolekceSQLEnum As ReadOnlyCollection(Of clsSQLEnum)

	''' <summary>
	''' Runs only for the SQLEnum type with a non-empty query. In every other case, and when the
	''' query returns no rows, the earlier collection is left in place and only the change
	''' notification is raised.
	''' </summary>
	Private Sub obnovKolekciSQLEnum()
		Dim lKolekceSQLEnum As List(Of clsSQLEnum)
		If Typ = Typy.SQLEnum AndAlso Not String.IsNullOrEmpty(SQLEnumDotaz) Then

			Dim lTabulka As DataTable
			Try
				' The query text first goes through VlozNazvyJoinovanychDatabazi before it is
				' executed.
				lTabulka = clsSQLDatabase.GetDatabase("System").SQL(clsPrehledVysledek.VlozNazvyJoinovanychDatabazi(SQLEnumDotaz))
			Catch ex As Exception
				' A failing query is logged and clears the collection, so the editor shows no
				' choices instead of stale ones.
				clsLogError.LogError(ex)
				mKolekceSQLEnum = Nothing
				OnPropertyChanged("KolekceSQLEnum")
				Return
			End Try
			If lTabulka IsNot Nothing AndAlso lTabulka.Rows.Count > 0 Then
				lKolekceSQLEnum = New List(Of clsSQLEnum)
				' Exactly two columns are read as ID and description. Any other column count uses
				' the first column as both, so a one-column result of names gives items whose ID
				' and text are equal.
				If lTabulka.Columns.Count <> 2 Then
					Dim lRadek As DataRow
					For Each lRadek In lTabulka.Rows
						lKolekceSQLEnum.Add(New clsSQLEnum(lRadek(0), lRadek(0).ToString))
					Next
				Else
					Dim lRadek As DataRow
					For Each lRadek In lTabulka.Rows
						lKolekceSQLEnum.Add(New clsSQLEnum(lRadek(0), lRadek(1).ToString))
					Next
				End If
				mKolekceSQLEnum = lKolekceSQLEnum.AsReadOnly

				OnPropertyChanged("KolekceSQLEnum")
				Return
			End If
		End If
		OnPropertyChanged("KolekceSQLEnum")
	End Sub

	Public ReadOnly Property KolekceSQLEnum As ReadOnlyCollection(Of clsSQLEnum)
		Get
			Return mKolekceSQLEnum
		End Get
	End Property

	''' <summary>
	''' An immutable ID/description pair. ToString returns the description, so list controls display
	''' Popis while the ID identifies the choice through IID.
	''' </summary>
	Class clsSQLEnum
		Implements IID

		Private ReadOnly mID As Object
		Private ReadOnly mPopis As String

		Public ReadOnly Property ID As Object Implements IID.ID
			Get
				Return mID
			End Get
		End Property

		Public ReadOnly Property Popis As String
			Get
				Return mPopis
			End Get
		End Property

		Public Sub New(ID As Object, Popis As String)
			mID = ID
			mPopis = Popis
		End Sub

		Public Overrides Function ToString() As String
			Return mPopis
		End Function
	End Class

	''' <summary>
	''' Resolves a relative default against the current day. Every case but Ted and Case Else gives
	''' midnight; those two return Now with its time.
	''' </summary>
	Private Function VychoziHodnotaData(ByVal VychoziHodnota As VychoziHodnotyEnum) As Date
		Select Case VychoziHodnota
			Case VychoziHodnotyEnum.Dnes
				Return Date.Today
			Case VychoziHodnotyEnum.Vcera
				Return Date.Today.AddDays(-1)
			Case VychoziHodnotyEnum.KonecMesice
				' DaysInMonth gives the last day, e.g. 29 for February in a leap year.
				Return New Date(Date.Today.Year, Date.Today.Month, Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
			Case VychoziHodnotyEnum.KonecPredminulehoMesice
				' AddMonths may clamp the day (31 March minus two months is 31 January, 31 March
				' minus one is 28 or 29 February), but only its year and month are used, so the
				' result is still that month's last day.
				Return New Date((Date.Today.AddMonths(-2)).Year, Date.Today.AddMonths(-2).Month, _
								Date.DaysInMonth((Date.Today.AddMonths(-2)).Year, Date.Today.AddMonths(-2).Month))

			Case VychoziHodnotyEnum.KonecMinulehoMesice
				Return New Date((Date.Today.AddMonths(-1)).Year, Date.Today.AddMonths(-1).Month, _
								Date.DaysInMonth((Date.Today.AddMonths(-1)).Year, Date.Today.AddMonths(-1).Month))

			Case VychoziHodnotyEnum.KonecPristihoMesice
				Return New Date((Date.Today.AddMonths(1)).Year, Date.Today.AddMonths(1).Month, _
								Date.DaysInMonth((Date.Today.AddMonths(1)).Year, Date.Today.AddMonths(1).Month))
			Case VychoziHodnotyEnum.Ted
				Return Now
			Case VychoziHodnotyEnum.ZacatekMesice
				' Moves back Day−1 days to the 1st: on the 17th this is AddDays(-16).
				Return Date.Today.AddDays(1 - Date.Today.Day)
			Case VychoziHodnotyEnum.ZacatekPredminulehoMesice
				Dim lTemp As Date
				' AddMonths is applied to the 1st, not to today, so the day never has to be
				' clamped to a shorter month.
				lTemp = Date.Today.AddDays(1 - Date.Today.Day)

				Return lTemp.AddMonths(-2)

			Case VychoziHodnotyEnum.ZacatekMinulehoMesice
				Dim lTemp As Date
				lTemp = Date.Today.AddDays(1 - Date.Today.Day)

				Return lTemp.AddMonths(-1)
			Case VychoziHodnotyEnum.ZacatekPristihoMesice
				Dim lTemp As Date
				lTemp = Date.Today.AddDays(1 - Date.Today.Day)

				Return lTemp.AddMonths(1)
			Case Else
				Return Now
		End Select
	End Function

	''' <summary>
	''' Used when no default is stored or the stored text cannot be parsed. DateMesic and both range
	''' types are computed at call time, so their results change from day to day.
	''' </summary>
	Private Function VychoziHodnotaDefault() As Object
		Select Case mTyp
			Case Typy.CeleCislo
				Return 0
			Case Typy.DateJeden
				Return Date.Today
			Case Typy.DateMesic
				' Subtracting the whole day number lands on the last day of the previous month,
				' e.g. 5 March gives the end of February.
				Return Date.Today.AddDays(-(Date.Today.Day))
			Case Typy.DateRozsah
				' Both ends are formatted with the current culture and joined by ";", the same
				' layout DejZacatekDatumu and DejKonecDatumu split.
				Return Date.Today.ToString & ";" & Date.Today.AddDays(1).ToString
			Case Typy.DateTimeJeden
				Return Now
			Case Typy.DateTimeRozsah
				Return Now.ToString & ";" & Now.AddDays(1).ToString
			Case Typy.IDs
				Return ""
			Case Typy.Money
				Return 0.0
			Case Typy.Provozy
				Return ""
			Case Typy.Bloky
				Return ""
			Case Typy.SQLEnum
				Return ""
			Case Typy.Terminaly
				Return ""
			Case Typy.Text
				Return ""
			Case Typy.Logicke
				Return False
			Case Typy.StavovaciProvozy
				Return ""
			Case Typy.SkladoveProvozy
				Return ""
			Case Else
				Return ""
		End Select
	End Function

	Private mVychoziHodnota As String

	''' <summary>
	''' The property is String, so each number, date or Boolean returned below is converted back to
	''' text.
	''' </summary>
	Public Property VychoziHodnota As String
		Get
			Dim lDatum As Date
			Dim lPeriodaEnum As VychoziHodnotyEnum

			Dim lCasP As VychoziHodnotyEnum
			' Empty or Nothing storage falls straight back to the type default.
			If String.IsNullOrEmpty(mVychoziHodnota) Then
				Return VychoziHodnotaDefault()
			End If
			Try

				Select Case mTyp
					Case Typy.CeleCislo
						Return CInt(mVychoziHodnota)
					Case Typy.DateJeden
						' A literal date wins; only text that is not a date is tried as an enum
						' name. When both attempts fail, the Select ends and the default at the
						' end of the Try is returned.
						If Date.TryParse(mVychoziHodnota, lDatum) Then
							Return lDatum
						End If
						If [Enum].TryParse(Of VychoziHodnotyEnum)(mVychoziHodnota, lPeriodaEnum) Then
							Return VychoziHodnotaData(lPeriodaEnum)

						End If
					Case Typy.DateMesic
						If Date.TryParse(mVychoziHodnota, lDatum) Then
							Return lDatum
						End If
						If [Enum].TryParse(Of VychoziHodnotyEnum)(mVychoziHodnota, lCasP) Then
							Return VychoziHodnotaData(lCasP)

						End If
					' Range texts are returned unparsed; their parts are resolved by
					' DejZacatekDatumu and DejKonecDatumu.
					Case Typy.DateRozsah
						Return mVychoziHodnota
					Case Typy.DateTimeJeden
						If Date.TryParse(mVychoziHodnota, lDatum) Then
							Return lDatum
						End If
						If [Enum].TryParse(Of VychoziHodnotyEnum)(mVychoziHodnota, lPeriodaEnum) Then
							Return VychoziHodnotaData(lPeriodaEnum)
						End If
					Case Typy.DateTimeRozsah
						Return mVychoziHodnota

					Case Typy.Text
						Return mVychoziHodnota
					Case Typy.Provozy
						Return mVychoziHodnota
					Case Typy.Terminaly
						Return mVychoziHodnota
					Case Typy.SQLEnum
						Return mVychoziHodnota
					Case Typy.IDs
						Return mVychoziHodnota

					Case Typy.Logicke
						Return mVychoziHodnota

					Case Typy.Money
						Return mVychoziHodnota
					Case Typy.Bloky
						Return mVychoziHodnota
					Case Typy.StavovaciProvozy
						Return mVychoziHodnota
					Case Typy.SkladoveProvozy
						Return mVychoziHodnota
				End Select
				Return VychoziHodnotaDefault()

			Catch
				' Any conversion failure, such as CInt on non-numeric text, yields the type
				' default instead of an exception.
				Return VychoziHodnotaDefault()
			End Try
		End Get
		Set(value As String)
			If mVychoziHodnota <> value Then
				mVychoziHodnota = value
				' Each type also announces its typed wrapper property so bound editors reread it.
				' Logicke has no case here and only the general notification below is raised.
				Select Case mTyp
					Case Typy.CeleCislo
						OnPropertyChanged("VychoziHodnotaInt")
					Case Typy.DateJeden, Typy.DateTimeJeden, Typy.DateMesic
						OnPropertyChanged("VychoziHodnotaDatumEnum")
					Case Typy.DateRozsah, Typy.DateTimeRozsah
						OnPropertyChanged("VychoziHodnotaDatumKonecEnum")
						OnPropertyChanged("VychoziHodnotaDatumZacatekEnum")
					Case Typy.Money
						OnPropertyChanged("VychoziHodnotaMoney")
				End Select
				OnPropertyChanged("VychoziHodnota")
				ZapisParametryPrehleduDoXML()
			End If
		End Set
	End Property

	Public Property VychoziHodnotaDatumZacatekEnum As VychoziHodnotyEnum
		Get
			Dim lData As VychoziHodnotyEnum = VychoziHodnotyEnum.Dnes
			' Reads the part before ";"; a missing separator or an unknown name gives Dnes.
			If Not mVychoziHodnota Is Nothing AndAlso mVychoziHodnota.Contains(";") AndAlso [Enum].TryParse(Of VychoziHodnotyEnum)(mVychoziHodnota.Substring(0, mVychoziHodnota.IndexOf(";")), lData) Then
				Return lData
			End If
			Return lData
		End Get
		Set(value As VychoziHodnotyEnum)
			' Reads through the VychoziHodnota getter, so with nothing stored a range type sees
			' its default "today;tomorrow" text and keeps the tomorrow part after the new start
			' name.
			If Not String.IsNullOrEmpty(VychoziHodnota) AndAlso VychoziHodnota.Contains(";") Then
				' Keeps the end part, e.g. "Dnes;KonecMesice" set to ZacatekMesice becomes
				' "ZacatekMesice;KonecMesice".
				VychoziHodnota = [Enum].GetName(GetType(VychoziHodnotyEnum), value) & ";" & VychoziHodnota.Substring(VychoziHodnota.IndexOf(";") + 1)
			Else
				' With no range yet, both ends get the chosen name.
				VychoziHodnota = [Enum].GetName(GetType(VychoziHodnotyEnum), value) & ";" & [Enum].GetName(GetType(VychoziHodnotyEnum), value)
			End If
			OnPropertyChanged("VychoziHodnotaDatumZacatekEnum")
		End Set
	End Property


	Public Property VychoziHodnotaDatumEnum As VychoziHodnotyEnum
		Get
			Dim lData As VychoziHodnotyEnum = VychoziHodnotyEnum.Dnes
			' The whole stored text must be an enum name; a literal date reads as Dnes.
			If Not mVychoziHodnota Is Nothing AndAlso [Enum].TryParse(Of VychoziHodnotyEnum)(mVychoziHodnota, lData) Then
				Return lData
			End If
			Return lData
		End Get
		Set(value As VychoziHodnotyEnum)
			VychoziHodnota = [Enum].GetName(GetType(VychoziHodnotyEnum), value)
			OnPropertyChanged("VychoziHodnotaDatumEnum")
		End Set
	End Property

	Public Property VychoziHodnotaDatumKonecEnum As VychoziHodnotyEnum
		Get
			Dim lData As VychoziHodnotyEnum = VychoziHodnotyEnum.Dnes
			' Reads the part after ";" with the same fallback to Dnes as the start getter.
			If Not mVychoziHodnota Is Nothing AndAlso mVychoziHodnota.Contains(";") AndAlso [Enum].TryParse(Of VychoziHodnotyEnum)(mVychoziHodnota.Substring(VychoziHodnota.IndexOf(";") + 1), lData) Then
				Return lData
			End If
			Return lData
		End Get
		Set(value As VychoziHodnotyEnum)
			' Mirror of the start setter: keeps the start part and replaces or fills in the end.
			If Not String.IsNullOrEmpty(VychoziHodnota) AndAlso VychoziHodnota.Contains(";") Then
				VychoziHodnota = VychoziHodnota.Substring(0, VychoziHodnota.IndexOf(";")) & ";" & [Enum].GetName(GetType(VychoziHodnotyEnum), value)
			Else
				VychoziHodnota = [Enum].GetName(GetType(VychoziHodnotyEnum), value) & ";" & [Enum].GetName(GetType(VychoziHodnotyEnum), value)
			End If
			OnPropertyChanged("VychoziHodnotaDatumKonecEnum")
		End Set
	End Property

	Public Property VychoziHodnotaInt As Integer
		Get
			Return DejInt(Me, VychoziHodnota)
		End Get
		Set(value As Integer)
			' VB passes the property ByRef by copying its value in and assigning it back through
			' the setter afterwards, so any change goes through the VychoziHodnota setter and its
			' notifications and XML write, and unchanged text is ignored there.
			NastavInt(Me, value, VychoziHodnota)
			OnPropertyChanged("VychoziHodnotaInt")
		End Set
	End Property

	Public Property VychoziHodnotaMoney As Decimal
		Get
			Return DejMoney(Me, VychoziHodnota)
		End Get
		Set(value As Decimal)
			NastavMoney(Me, value, VychoziHodnota)
			OnPropertyChanged("VychoziHodnotaMoney")
		End Set
	End Property

	Public Property VychoziHodnotaLogicke As Boolean
		Get
			Return DejLogicke(Me, VychoziHodnota)
		End Get
		Set(value As Boolean)
			NastavLogicke(Me, value, VychoziHodnota)
			OnPropertyChanged("VychoziHodnotaLogicke")
		End Set
	End Property


	''' <summary>
	''' Dej zacátek datuma v Datetime. Z rozsahové hodnoty vytáhne první
	''' </summary>
	Public Shared Function DejZacatekDatumu(ByVal Parametr As ParametrPrehledu, ByVal Hodnota As String) As Date
		Dim lText As String

		' With no value given, the stored start name is resolved through VychoziHodnotaData.
		If String.IsNullOrEmpty(Hodnota) Then
			Return Parametr.VychoziHodnotaData(Parametr.VychoziHodnotaDatumZacatekEnum)

		Else
			If Hodnota.Contains(";") Then
				' Takes the text before ";"; a value without a separator is used whole.
				lText = Hodnota.Substring(0, Hodnota.IndexOf(";"))
			Else
				lText = Hodnota

			End If
			Return textToDate(Parametr, lText)

		End If
	End Function

	''' <summary>
	''' Tries a literal date, then a VychoziHodnotyEnum name resolved against today; text that is
	''' neither yields Now.
	''' </summary>
	Public Shared Function textToDate(ByVal Parametr As ParametrPrehledu, ByVal Text As String) As Date
		Dim lDatum As Date
		Dim lDatumEnum As VychoziHodnotyEnum
		If Date.TryParse(Text, lDatum) Then
			Return lDatum
		Else
			If [Enum].TryParse(Of VychoziHodnotyEnum)(Text, lDatumEnum) Then
				Return Parametr.VychoziHodnotaData(lDatumEnum)

			End If

			Return Now
		End If
	End Function

	''' <summary>
	''' Dej konec datuma v Datetimu. Z rozsahové hodnoty vytáhne druhou
	''' </summary>
	Public Shared Function DejKonecDatumu(ByVal Parametr As ParametrPrehledu, ByVal Hodnota As String) As Date
		Dim lText As String

		' For any type other than the two range types, Hodnota is ignored and the stored end name
		' is resolved.
		If Not (Parametr.Typ = Typy.DateTimeRozsah OrElse Parametr.Typ = Typy.DateRozsah) Then
			Return Parametr.VychoziHodnotaData(Parametr.VychoziHodnotaDatumKonecEnum)

		Else

			If Hodnota Is Nothing Then
				Return Parametr.VychoziHodnotaData(Parametr.VychoziHodnotaDatumKonecEnum)
			End If
			If Hodnota.Contains(";") Then
				' Takes the text after ";"; a value without a separator is used whole as the end.
				lText = Hodnota.Substring(Hodnota.IndexOf(";") + 1)
			Else
				lText = Hodnota
			End If


			Return textToDate(Parametr, lText)

		End If
	End Function

	''' <summary>
	''' Converts only for CeleCislo with a non-empty value; otherwise the parameter's own default
	''' text is converted to Integer.
	''' </summary>
	Public Shared Function DejInt(ByVal Parametr As ParametrPrehledu, ByVal Hodnota As String) As Integer
		If Not String.IsNullOrEmpty(Hodnota) AndAlso Parametr.Typ = Typy.CeleCislo Then

			Return CInt(Hodnota)
		Else
			Return Parametr.VychoziHodnota
		End If
	End Function

	''' <summary>
	''' Checks only for Nothing, so an empty string still reaches CDec.
	''' </summary>
	Public Shared Function DejMoney(ByVal Parametr As ParametrPrehledu, ByVal Hodnota As String) As Decimal

		If Not Hodnota Is Nothing AndAlso Parametr.Typ = Typy.Money Then
			Return CDec(Hodnota)
		Else
			Return Parametr.VychoziHodnota
		End If
	End Function

	''' <summary>
	''' Same pattern as DejMoney for the Logicke type with CBool.
	''' </summary>
	Public Shared Function DejLogicke(ByVal Parametr As ParametrPrehledu, ByVal Hodnota As String) As Boolean

		If Not Hodnota Is Nothing AndAlso Parametr.Typ = Typy.Logicke Then
			Return CBool(Hodnota)
		Else
			Return Parametr.VychoziHodnota
		End If
	End Function

	''' <summary>
	''' Writes the new start date into Hodnota as current-culture text and does nothing for types
	''' that are not date types.
	''' </summary>
	Public Shared Sub NastavDatumZacatek(ByVal Parametr As ParametrPrehledu, ByVal NewValue As Date, ByRef Hodnota As String)

		' An empty value is started from scratch: the single-date types get the date, the range
		' types get "d;d" with the same date at both ends.
		If String.IsNullOrEmpty(Hodnota) AndAlso (Parametr.Typ = Typy.DateJeden OrElse Parametr.Typ = Typy.DateMesic OrElse Parametr.Typ = Typy.DateTimeJeden OrElse Parametr.Typ = Typy.DateRozsah OrElse Parametr.Typ = Typy.DateTimeRozsah) Then

			If Parametr.Typ = Typy.DateTimeJeden OrElse Parametr.Typ = Typy.DateJeden OrElse Parametr.Typ = Typy.DateMesic Then
				Hodnota = NewValue

			Else
				Hodnota = NewValue & ";" & NewValue
			End If

		ElseIf Parametr.Typ = Typy.DateTimeJeden OrElse Parametr.Typ = Typy.DateJeden OrElse Parametr.Typ = Typy.DateMesic Then
			If Not String.IsNullOrEmpty(Hodnota) Then
				Hodnota = NewValue
			End If
		ElseIf Parametr.Typ = Typy.DateTimeRozsah Or Parametr.Typ = Typy.DateRozsah Then
			If Not String.IsNullOrEmpty(Hodnota) Then
				' Substring from the ";" keeps the separator and the old end, so only the start is
				' replaced.
				Hodnota = NewValue & Hodnota.Substring(Hodnota.IndexOf(";"))
			End If
		Else
			Return

		End If
	End Sub

	''' <summary>
	''' Only range types are changed. When the current end already resolves to NewValue it is left
	''' alone, so an end stored as a name such as KonecMesice is not replaced by its literal date.
	''' </summary>
	Public Shared Sub NastavDatumKonec(ByVal Parametr As ParametrPrehledu, ByVal NewValue As Date, ByRef Hodnota As String)
		If Parametr.Typ = Typy.DateRozsah Or Parametr.Typ = Typy.DateTimeRozsah Then
			If Not (String.IsNullOrEmpty(Hodnota) OrElse textToDate(Parametr, Hodnota.Substring(Hodnota.IndexOf(";") + 1)) = NewValue) Then
				Hodnota = Hodnota.Substring(0, Hodnota.IndexOf(";")) & ";" & NewValue
			ElseIf String.IsNullOrEmpty(Hodnota) Then
				' An empty range gets the same date at both ends.
				Hodnota = NewValue & ";" & NewValue
			End If
		End If
	End Sub

	''' <summary>
	''' Writes only when the number changes, keeping the text otherwise as it is.
	''' </summary>
	Public Shared Sub NastavInt(ByVal Parametr As ParametrPrehledu, ByVal NewValue As Integer, ByRef Hodnota As String)
		If ParametrPrehledu.Typy.CeleCislo = Parametr.Typ AndAlso Not CInt(Hodnota) = NewValue Then
			Hodnota = NewValue.ToString
		End If
	End Sub

	Public Shared Sub NastavMoney(ByVal Parametr As ParametrPrehledu, ByVal NewValue As Decimal, ByRef Hodnota As String)

		If Parametr.Typ = Typy.Money AndAlso CDec(Hodnota) <> NewValue Then
			Hodnota = NewValue
		End If
	End Sub

	Public Shared Sub NastavLogicke(ByVal Parametr As ParametrPrehledu, ByVal NewValue As Boolean, ByRef Hodnota As String)
		If Parametr.Typ = Typy.Logicke AndAlso CBool(Hodnota) <> NewValue Then
			Hodnota = NewValue
		End If
	End Sub


	''' <summary>
	''' Elements other than TYP are written only when they have a value, and the getter always
	''' builds a new document from the current fields.
	''' </summary>
	Public Property XML As String
		Get
			Dim lDokument As New Xml.XmlDocument
			lDokument.LoadXml("<PARAM />")

			lDokument.DocumentElement.AppendChild(lDokument.CreateElement("TYP")).InnerText = Typ.ToString

			' Prompt returns Nazev when no prompt is set, so the raw field is written and PROMPT
			' is omitted when no explicit prompt exists.
			If Not Nazev = "" Then
				lDokument.DocumentElement.AppendChild(lDokument.CreateElement("NAZEV")).AppendChild(lDokument.CreateTextNode(Nazev))
			End If

			If Not String.IsNullOrEmpty(mPrompt) Then
				lDokument.DocumentElement.AppendChild(lDokument.CreateElement("PROMPT")).AppendChild(lDokument.CreateTextNode(mPrompt))
			End If

			If Not SQLEnumDotaz = "" Then
				lDokument.DocumentElement.AppendChild(lDokument.CreateElement("SQLENUMDOTAZ")).AppendChild(lDokument.CreateTextNode(SQLEnumDotaz))
			End If

			If Not Tabulka = "" Then
				lDokument.DocumentElement.AppendChild(lDokument.CreateElement("TABULKA")).AppendChild(lDokument.CreateTextNode(Tabulka))
			End If

			' The check goes through the getter, which falls back to the type default, but the raw
			' stored text is what gets written.
			If Not VychoziHodnota Is Nothing Then
				lDokument.DocumentElement.AppendChild(lDokument.CreateElement("VYCHOZIHODNOTA")).AppendChild(lDokument.CreateTextNode(mVychoziHodnota))

			End If
			Return lDokument.InnerXml
		End Get
		Set(value As String)
			' Empty input resets the type, name, prompt and query; the table and the stored
			' default keep their values.
			If value = "" Then
				mTyp = Typy.Text
				mNazev = ""
				mPrompt = ""
				mSQLEnumDotaz = ""

			Else

				Dim lDokument As New Xml.XmlDocument()
				lDokument.LoadXml(value)
				Dim lNode As Xml.XmlNode

				' TYP is read first so that the collection refresh further down already sees the
				' loaded type. A name missing from Typy makes Enum.Parse throw.
				lNode = lDokument.DocumentElement.SelectSingleNode("TYP")
				If lNode Is Nothing Then
					mTyp = Typy.Text
				Else
					mTyp = [Enum].Parse(GetType(Typy), lNode.InnerXml)
				End If

				lNode = lDokument.DocumentElement.SelectSingleNode("NAZEV")
				If Not lNode Is Nothing Then
					' Fields are assigned directly, so loading raises no notifications and does
					' not write back to the overview.
					mNazev = lNode.InnerXml
				End If

				lNode = lDokument.DocumentElement.SelectSingleNode("PROMPT")
				If Not lNode Is Nothing Then
					mPrompt = lNode.InnerText
				End If

				lNode = lDokument.DocumentElement.SelectSingleNode("SQLENUMDOTAZ")
				If Not lNode Is Nothing Then
					mSQLEnumDotaz = lNode.InnerText
					' The lookup is reloaded only when the XML contains a query.
					obnovKolekciSQLEnum()
				End If
				lNode = lDokument.DocumentElement.SelectSingleNode("TABULKA")
				If Not lNode Is Nothing Then
					mTabulka = lNode.InnerXml
				End If

				lNode = lDokument.DocumentElement.SelectSingleNode("VYCHOZIHODNOTA")
				If Not lNode Is Nothing Then
					mVychoziHodnota = lNode.InnerText
				End If
			End If
		End Set

	End Property

	''' <summary>
	''' Reads the field directly; true only for the SQLEnum type.
	''' </summary>
	Public ReadOnly Property JeSQLEnum As Boolean
		Get
			Return mTyp = Typy.SQLEnum
		End Get
	End Property

	Public ReadOnly Property Prehled As clsPrehled
		Get
			Return mPrehled
		End Get
	End Property


	Public ReadOnly Property SmazParametr As System.Windows.Input.ICommand
		Get
			' A new command object on every read; executing it hands the parameter to the
			' overview's own delete command.
			Return New clsGenericCommand(Sub(p As ParametrPrehledu) mPrehled.SmazParametr.Execute(p))
		End Get
	End Property


	''' <summary>
	''' Every persisted change goes through here so that the overview rewrites the XML of all its
	''' parameters.
	''' </summary>
	Private Sub ZapisParametryPrehleduDoXML()
		mPrehled.ZapisParametryPrehleduDoXML()
	End Sub


	''' <summary>
	''' These lookup properties call the shared collection methods again on every read and keep no
	''' copy in this object.
	''' </summary>
	Public ReadOnly Property Terminaly As vcolTerminaly
		Get
			Return colTerminaly.DejNezruseneTerminaly()
		End Get
	End Property


	Public ReadOnly Property Provozy As colProvozy
		Get
			Return colProvozy.DejVsechnyProvozy
		End Get
	End Property

	Public ReadOnly Property Bloky As colProvozy
		Get
			Return colProvozy.DejBlokyCteni
		End Get
	End Property
	Public ReadOnly Property StravovaciProvozy As colProvozy
		Get
			Return colProvozy.DejStravovaciProvozyCteni
		End Get
	End Property

	Public ReadOnly Property SkladoveProvozy As colProvozy
		Get
			Return colProvozy.DejSkladoveProvozy
		End Get
	End Property

End Class
