' Wraps one row of the UlohyPlan table as a task plan and works out when the task should next run.
' Column values are read and written through the base DataRowBasedObject indexer, and reference
' columns are resolved to objects through TableBasedCollection.GetItem. The weekday selection is
' held twice, as the bit mask DnyVTydnu and as the lazily built DnyVTydnu2 list of clsDnyVTydnu
' items. The ZmenenVybranyDen event carries item changes into the mask, and OnPropertyChanged with
' NastavVybran carries mask changes back to the items. CasPristihoSpusteni is recomputed on every
' read by DalsiTermin, which for daily plans with weekdays selected narrows the date through
' DatumZRozmezi2 and the NajdiVhodnyDen helpers.
Imports cz.solrovan.sys.Enumy
Imports cz.solrovan.common

Public Class clsUlohaPlan
	Inherits common.DataRowBasedObject


	Private mDnyVTydnu As ObjectModel.ReadOnlyCollection(Of clsDnyVTydnu)

	''' <summary>
	''' Runs at the end of GetLoadParams, so these values replace the ones set there.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
		With LoadParams
			.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
			.LoadCommandForAllMembers = "SELECT * FROM UlohyPlan WHERE 1=1"
			.LoadCommandForInitialLoad = "SELECT * FROM UlohyPlan WHERE Zruseno IS NULL"
		End With
	End Sub


	''' <summary>
	''' Only EmailPriChybe is checked, and an empty string is returned for anything that passes. A
	''' null or empty address is accepted. Otherwise the text must contain a case-insensitive
	''' address match whose last label has two to four letters. The pattern is not anchored, so a
	''' match anywhere in the text is enough. A failure returns the string from Roos.GRS(3728).
	''' </summary>
	Protected Overrides Function Validace(ByVal PropertyName As String) As String
		Select Case PropertyName
			Case "EmailPriChybe"
				If EmailPriChybe Is Nothing OrElse EmailPriChybe = "" Then
					Return ""
				Else
					Return IIf(Text.RegularExpressions.Regex.IsMatch(EmailPriChybe, "\b[A-Z0-9._%+-]+@(?:[A-Z0-9-]+\.)+[A-Z]{2,4}\b", Text.RegularExpressions.RegexOptions.IgnoreCase), "", Roos.GRS(3728))
				End If
		End Select
		Return ""
	End Function


	''' <summary>
	''' New items show the fixed string Roos.GRS(3937). Items that are not new show the task name
	''' and the frequency text joined by a pipe. OnPropertyChanged re-raises this property when
	''' Uloha, FrekvencePopis or IsNew change.
	''' </summary>
	Public Overrides ReadOnly Property ToStringP As String
		Get
			If IsNew Then
				Return Roos.GRS(3937)
			Else
				Return Me.Uloha.Nazev & " | " & Me.FrekvencePopis
			End If
		End Get
	End Property

	''' <summary>
	''' A new plan starts inactive, so CasPristihoSpusteniProZobrazeni stays null until Aktivni is
	''' set.
	''' </summary>
	Protected Overrides Sub OnNewItem()
		MyBase.OnNewItem()
		Me.PracovniDny = False
		Me.CasSpusteni = Now()
		Me.Aktivni = False
	End Sub

	''' <summary>
	''' Stamps the signed-in user and the current time only while IsNew is true, so an existing row
	''' keeps its UzivatelZadal and Zadano.
	''' </summary>
	Protected Overrides Sub OnBeforeSaveOfNewItem()
		MyBase.OnBeforeSaveOfNewItem()
		If IsNew Then
			Me.UzivatelZadal = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
			Me.Zadano = Now()
		End If
	End Sub

	''' <summary>
	''' Returns 0 unless the frequency is weekly and at least one day is selected. In that case it
	''' returns the Index of the first selected item in list order, passed through
	''' clsGlobalTools.ZmenZacatekTydneNaNedeli.
	''' </summary>
	Public ReadOnly Property DenVTydnu As Int16
		Get

			If Me.IDkFrekvence = Frekvence.Tydne Then
				Dim Den = Me.DnyVTydnu2.FirstOrDefault(Function(x) x.Vybran)
				If Den Is Nothing Then
					Return 0
				Else
					Return clsGlobalTools.ZmenZacatekTydneNaNedeli(Den.Index)
				End If

			Else
				Return 0
			End If
		End Get
	End Property

	''' <summary>
	''' Built once and cached in mDnyVTydnu. Later mask changes reach the existing items through
	''' OnPropertyChanged rather than through a rebuild.
	''' </summary>
	Public ReadOnly Property DnyVTydnu2 As ObjectModel.ReadOnlyCollection(Of clsDnyVTydnu)
		Get
			If mDnyVTydnu Is Nothing Then
				Dim lst As New List(Of clsDnyVTydnu)
				Dim i As Integer = 0
				For Each s As String In clsGlobalTools.DnyVTydnu(clsGlobalTools.DnyVTydnuEnum.Dlouhe)
					' Item i stands for bit 2^i of the DnyVTydnu mask. With a mask of 5 (binary
					' 101), the items at positions 0 and 2 start selected.
					Dim n As Int16 = 2 ^ (i)
					Dim d As New clsDnyVTydnu(CShort(i), s, (n And DnyVTydnu) <> 0)
					' Removing the handler before adding it leaves the item with exactly one
					' subscription to DnyVTydnu_ZmenenDen.
					RemoveHandler d.ZmenenVybranyDen, AddressOf DnyVTydnu_ZmenenDen
					AddHandler d.ZmenenVybranyDen, AddressOf DnyVTydnu_ZmenenDen
					lst.Add(d)
					i += 1
				Next
				mDnyVTydnu = lst.AsReadOnly
			End If
			Return mDnyVTydnu
		End Get
	End Property

	Private Sub DnyVTydnu_ZmenenDen(ByVal sender As clsDnyVTydnu)
		' Leaves when the item's Vybran already agrees with its bit, for example when item 2 is
		' selected while bit 4 is already set. This also absorbs the event that Vybran raises on
		' every set, even when the value is unchanged.
		If Not (sender.Vybran Xor (DnyVTydnu And (2 ^ sender.Index)) > 0) Then
			Exit Sub
		End If
		' Sets or clears bit 2^Index. From a mask of 5, deselecting item 2 gives 1 and selecting
		' item 1 gives 7.
		If sender.Vybran Then
			DnyVTydnu = DnyVTydnu Or (2 ^ sender.Index)
		Else
			DnyVTydnu = DnyVTydnu And (Not (2 ^ sender.Index))
		End If

	End Sub


	''' <summary>
	''' Runs the base notification first, then fans one change out to the properties that depend on
	''' it.
	''' </summary>
	Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
		MyBase.OnPropertyChanged(PropertyName)
		Select Case PropertyName
			Case "DnyVTydnu"
				' Resyncs every cached item from the mask through NastavVybran. NastavVybran does
				' not raise ZmenenVybranyDen, so this never loops back into DnyVTydnu_ZmenenDen.
				For i = 0 To DnyVTydnu2.Count - 1
					DnyVTydnu2(i).NastavVybran = (2 ^ i And DnyVTydnu) <> 0
				Next
			Case "Uloha", "FrekvencePopis", "IsNew"
				Me.OnPropertyChanged("ToStringP")
			Case "CasPristihoSpusteni"
				Me.OnPropertyChanged("CasPristihoSpusteniProZobrazeni")
		End Select
		' Any other change may alter the next run time, so CasPristihoSpusteni is announced again.
		' That nested call announces CasPristihoSpusteniProZobrazeni, and both names are in this
		' exclusion list, which is what stops the recursion. For example, changing Aktivni raises
		' CasPristihoSpusteni once and then CasPristihoSpusteniProZobrazeni.
		If Not {"CasPristihoSpusteni", "CasPristihoSpusteniProZobrazeni", "HasChanged", "EmailPriChybe"}.Contains(PropertyName) Then
			Me.OnPropertyChanged("CasPristihoSpusteni")
		End If
	End Sub

	''' <summary>
	''' Null when colUlohyProvedene.DejPosledniSpusteni returns nothing. DalsiTermin then uses
	''' yesterday's midnight as the lower bound.
	''' </summary>
	Public ReadOnly Property CasMinulehoSpusteni As Date?
		Get
			Return colUlohyProvedene.DejPosledniSpusteni(Me)
		End Get
	End Property

	''' <summary>
	''' Grace minutes per frequency. DalsiTermin keeps a past candidate while that candidate plus
	''' this many minutes is not yet before Now, so a daily 08:00 plan is still reported as 08:00
	''' until 08:05. As a Static local in an instance member, the dictionary is created once per
	''' instance, on first read.
	''' </summary>
	Private ReadOnly Property LimityPriSpousteni As Dictionary(Of Frekvence, Integer)
		Get
			Static OdsazeniCasuOImplementaciUlohy As New Dictionary(Of Frekvence, Integer) From
					{{Frekvence.Denne, 5},
					 {Frekvence.Mesicne, 60},
					 {Frekvence.Tydne, 60},
					 {Frekvence.JednouASmaz, 0},
					 {Frekvence.KazdouHodinu, 0},
					 {Frekvence.TedASmaz, 0}}
			Return OdsazeniCasuOImplementaciUlohy
		End Get
	End Property


	''' <summary>
	''' Nothing is cached: each read runs DalsiTermin against the current clock and the last
	''' recorded run.
	''' </summary>
	Public ReadOnly Property CasPristihoSpusteni As Date
		Get
			Return Me.DalsiTermin()
		End Get
	End Property

	''' <summary>
	''' Null for inactive plans. It is re-announced whenever CasPristihoSpusteni is.
	''' </summary>
	Public ReadOnly Property CasPristihoSpusteniProZobrazeni As Date?
		Get
			If Me.Aktivni Then
				Return Me.CasPristihoSpusteni
			Else
				Return Nothing
			End If
		End Get
	End Property

	Private Function datumZRozmezi(ByVal Datum As Date) As Date
		If Me.PouzeOd.HasValue AndAlso Me.PouzeDo.HasValue Then
			If Me.PouzeOd < Me.PouzeDo Then
				If Datum.Day < Me.PouzeOd Then
					' Datum.AddDays(-Datum.Day) is the last day of the previous month, so adding a
					' day number lands on that day of Datum's month. For example, 2024-03-02 with
					' PouzeOd 5 becomes Feb 29 plus 5 days, which is 2024-03-05.
					Return Datum.AddDays(-Datum.Day).AddDays(Me.PouzeOd)
				End If
				If Datum.Day > Me.PouzeDo Then
					Return Datum.AddDays(-Datum.Day).AddDays(Me.PouzeDo)
				End If
			Else
				If Datum.Day > Me.PouzeDo Then
					Return Datum.AddDays(-Datum.Day).AddDays(Me.PouzeOd).AddMonths(1)
				End If
				If Datum.Day < Me.PouzeOd Then
					Return Datum.AddDays(-Datum.Day).AddDays(Me.PouzeOd)
				End If
			End If
		Else
			If Me.PouzeOd IsNot Nothing Then
				Return IIf(Datum.Day < Me.PouzeOd, Me.PouzeOd, Datum)
			End If
			If Me.PouzeDo IsNot Nothing Then
				Return IIf(Datum.Day > Me.PouzeDo, Me.PouzeDo, Datum)
			End If
		End If
		Return Datum
	End Function


	''' <summary>
	''' Adjusts a daily candidate so that its day of month fits PouzeOd/PouzeDo and its weekday is
	''' selected in DnyVTydnu2. It picks one of five NajdiVhodnyDen helpers according to which
	''' bounds are set and whether the range wraps past month end. Each helper loops until it meets
	''' a selected weekday, so at least one item must be selected, as DalsiTermin checks before
	''' calling.
	''' </summary>
	Private Function DatumZRozmezi2(ByVal Datum As Date) As Date
		' Skips months too short to hold PouzeOd, so the date constructors below get a valid day.
		' For example, PouzeOd 31 on 2024-04-10 moves to 2024-05-10. With PouzeOd null the
		' comparison uses 0 and the loop never runs.
		While If(Me.PouzeOd, 0) > DateTime.DaysInMonth(Datum.Year, Datum.Month)
			Datum = Datum.AddMonths(1)
		End While
		Dim Den As Int16 = Datum.Day
		If Me.PouzeOd Is Nothing OrElse Me.PouzeDo Is Nothing Then
			If Me.PouzeOd Is Nothing = False Then
				' With only a lower bound, the start day is the later of the current day and
				' PouzeOd. Day 3 with PouzeOd 10 starts on the 10th, while day 15 starts on the
				' 15th.
				Dim NejbliziMoznyDen As Int16 = Me.PouzeOd
				If Den > Me.PouzeOd Then NejbliziMoznyDen = Den
				Datum = New Date(Datum.Year, Datum.Month, NejbliziMoznyDen, Datum.Hour, Datum.Minute, Datum.Second)
				Den = NejbliziMoznyDen
				Return Me.NajdiVhodnyDenPouzeSDolniHranici(Den, Datum)
			End If

			' With only an upper bound, the date is rebuilt unchanged and the helper walks on from
			' the current day.
			If Me.PouzeDo Is Nothing = False Then
				Datum = New Date(Datum.Year, Datum.Month, Den, Datum.Hour, Datum.Minute, Datum.Second)
				Return Me.NajdiVhodnyDenPouzeSHorniHranici(Den, Datum)
			End If
			Return Me.NajdiVhodnyDenBezMezi(Den, Datum)
		End If
		' PouzeOd <= PouzeDo is a range inside one month, for example 10..20. Otherwise the range
		' wraps: 25..5 means the 25th to month end plus the 1st to the 5th.
		If Me.PouzeOd <= Me.PouzeDo Then
			'interval je ve stejném měsíci
			If Den > Me.PouzeDo Then
				'uživatel zadal datum po intervalu
				Datum = New Date(Datum.Year, Datum.Month, Me.PouzeOd, Datum.Hour, Datum.Minute, Datum.Second)
				' A day past the range restarts at PouzeOd in the following month. For example,
				' March 25 with 10..20 becomes April 10.
				Datum = Datum.AddMonths(1)
				Den = Me.PouzeOd
				Datum = Me.NajdiVhodnyDenUvnitrIntervalu(Den, Datum)
			ElseIf Den < Me.PouzeOd Then
				'uživatel zadal datum před intervalem
				Datum = New Date(Datum.Year, Datum.Month, Me.PouzeOd, Datum.Hour, Datum.Minute, Datum.Second)
				Den = Me.PouzeOd
				Datum = Me.NajdiVhodnyDenUvnitrIntervalu(Den, Datum)
			Else
				'uživatel zadal datum, které spadá do intervalu
				Datum = New Date(Datum.Year, Datum.Month, Den, Datum.Hour, Datum.Minute, Datum.Second)
				Datum = Me.NajdiVhodnyDenUvnitrIntervalu(Den, Datum)
			End If
		Else
			'interval přes přelom měsíce
			If Den <= Me.PouzeDo Then
				Datum = New Date(Datum.Year, Datum.Month, Den, Datum.Hour, Datum.Minute, Datum.Second)
				Datum = Me.NajdiVhodnyDenMimoInterval(Den, Datum)
			ElseIf Den <= Me.PouzeOd Then
				Datum = New Date(Datum.Year, Datum.Month, Me.PouzeOd, Datum.Hour, Datum.Minute, Datum.Second)
				Den = Me.PouzeOd
				Datum = Me.NajdiVhodnyDenMimoInterval(Den, Datum)
			Else
				Datum = New Date(Datum.Year, Datum.Month, Den, Datum.Hour, Datum.Minute, Datum.Second)
				Datum = Me.NajdiVhodnyDenMimoInterval(Den, Datum)
			End If
		End If
		Return Datum
	End Function


	''' <summary>
	''' Walks forward one day at a time from Datum, whose day is DenMesice, up to PouzeDo or month
	''' end, whichever comes first. It stops on the first date whose weekday is selected. When the
	''' month runs out, it restarts at PouzeOd of a later month, so both bounds must be set.
	''' </summary>
	Private Function NajdiVhodnyDenUvnitrIntervalu(ByVal DenMesice As Int16, ByVal Datum As Date) As Date
		Dim VybranyDenVTydnu As Boolean = False

		While Not VybranyDenVTydnu
			While DenMesice <= Me.PouzeDo AndAlso DenMesice <= DateTime.DaysInMonth(Datum.Year, Datum.Month)
				For Each Den In Me.DnyVTydnu2
					' Positions 0 to 5 match DayOfWeek 1 to 6 (Monday to Saturday), and position 6
					' matches Sunday, whose DayOfWeek is 0. A Wednesday (3) therefore matches the
					' item at position 2. Exit While leaves only the inner While, and
					' VybranyDenVTydnu then ends the outer one.
					If Den.Vybran AndAlso ((Den.Index + 1 = Datum.DayOfWeek) OrElse (Datum.DayOfWeek = 0 AndAlso Den.Index = 6)) Then
						VybranyDenVTydnu = True
						Exit While
					End If
				Next
				' Stopping on the last day keeps Datum from rolling into the next month during the
				' walk.
				If DenMesice = DateTime.DaysInMonth(Datum.Year, Datum.Month) Then Exit While
				DenMesice += 1
				Datum = Datum.AddDays(1)
			End While
			If VybranyDenVTydnu Then Exit While
			' The restart is normally PouzeOd of the next month. If PouzeOd does not fit the
			' current month, the loop below has already advanced, so the extra AddMonths is
			' skipped. For example, PouzeOd 30 from February goes to March 30, not April.
			Dim VcerejsiDatum As Boolean = True
			While Me.PouzeOd.Value > DateTime.DaysInMonth(Datum.Year, Datum.Month)
				Datum = Datum.AddMonths(1)
				VcerejsiDatum = False
			End While
			Datum = New Date(Datum.Year, Datum.Month, Me.PouzeOd.Value, Datum.Hour, Datum.Minute, Datum.Second)
			If VcerejsiDatum Then
				Datum = Datum.AddMonths(1)
			End If
			DenMesice = Me.PouzeOd.Value
		End While
		Return Datum
	End Function

	''' <summary>
	''' Used for a wrapped range. It walks to month end and accepts a day only when it is at or
	''' after PouzeOd, or at or before PouzeDo, and its weekday is selected. With 25..5, days 6 to
	''' 24 are passed over. A miss restarts on the 1st of the next month.
	''' </summary>
	Private Function NajdiVhodnyDenMimoInterval(ByVal DenMesice As Int16, ByVal Datum As Date) As Date
		Dim VybranyDenVTydnu As Boolean = False
		While Not VybranyDenVTydnu
			While DenMesice <= DateTime.DaysInMonth(Datum.Year, Datum.Month)
				If DenMesice >= Me.PouzeOd OrElse DenMesice <= Me.PouzeDo Then
					For Each Den In Me.DnyVTydnu2
						If Den.Vybran AndAlso ((Den.Index + 1 = Datum.DayOfWeek) OrElse (Datum.DayOfWeek = 0 AndAlso Den.Index = 6)) Then
							VybranyDenVTydnu = True
							Exit While
						End If
					Next
				End If
				If DenMesice = DateTime.DaysInMonth(Datum.Year, Datum.Month) Then
					Exit While
				End If
				DenMesice += 1
				Datum = Datum.AddDays(1)
			End While
			If VybranyDenVTydnu Then Exit While
			' Setting day 1 before AddMonths avoids day clamping. Otherwise January 31 plus one
			' month would become February 28 or 29, and the walk would start late.
			Datum = New Date(Datum.Year, Datum.Month, 1, Datum.Hour, Datum.Minute, Datum.Second)
			Datum = Datum.AddMonths(1)
			DenMesice = 1
		End While
		Return Datum
	End Function

	''' <summary>
	''' Walks to month end without checking bounds, because DatumZRozmezi2 has already moved the
	''' start to PouzeOd or later. A miss restarts at PouzeOd of a later month, with the same
	''' month-length handling as NajdiVhodnyDenUvnitrIntervalu.
	''' </summary>
	Private Function NajdiVhodnyDenPouzeSDolniHranici(ByVal DenMesice As Int16, ByVal Datum As Date) As Date
		Dim VybranyDenVTydnu As Boolean = False
		While Not VybranyDenVTydnu
			While DenMesice <= DateTime.DaysInMonth(Datum.Year, Datum.Month)
				For Each Den In Me.DnyVTydnu2
					If Den.Vybran AndAlso ((Den.Index + 1 = Datum.DayOfWeek) OrElse (Datum.DayOfWeek = 0 AndAlso Den.Index = 6)) Then
						VybranyDenVTydnu = True
						Exit While
					End If
				Next
				If DenMesice = DateTime.DaysInMonth(Datum.Year, Datum.Month) Then
					Exit While
				End If
				DenMesice += 1
				Datum = Datum.AddDays(1)
			End While
			If VybranyDenVTydnu Then Exit While
			Dim VcerejsiDatum As Boolean = True
			While Me.PouzeOd.Value > DateTime.DaysInMonth(Datum.Year, Datum.Month)
				Datum = Datum.AddMonths(1)
				VcerejsiDatum = False
			End While
			Datum = New Date(Datum.Year, Datum.Month, Me.PouzeOd.Value, Datum.Hour, Datum.Minute, Datum.Second)
			If VcerejsiDatum Then
				Datum = Datum.AddMonths(1)
			End If
			DenMesice = Me.PouzeOd.Value
		End While
		Return Datum
	End Function

	''' <summary>
	''' Walks only up to PouzeDo or month end. A start already past PouzeDo skips the walk: day 20
	''' with PouzeDo 10 goes straight to the 1st of the next month.
	''' </summary>
	Private Function NajdiVhodnyDenPouzeSHorniHranici(ByVal DenMesice As Int16, ByVal Datum As Date) As Date
		Dim VybranyDenVTydnu As Boolean = False
		While Not VybranyDenVTydnu
			While DenMesice <= Me.PouzeDo AndAlso DenMesice <= DateTime.DaysInMonth(Datum.Year, Datum.Month)
				For Each Den In Me.DnyVTydnu2
					If Den.Vybran AndAlso ((Den.Index + 1 = Datum.DayOfWeek) OrElse (Datum.DayOfWeek = 0 AndAlso Den.Index = 6)) Then
						VybranyDenVTydnu = True
						Exit While
					End If
				Next
				If DenMesice = DateTime.DaysInMonth(Datum.Year, Datum.Month) Then
					Exit While
				End If
				DenMesice += 1
				Datum = Datum.AddDays(1)
			End While
			If VybranyDenVTydnu Then Exit While
			Datum = New Date(Datum.Year, Datum.Month, 1, Datum.Hour, Datum.Minute, Datum.Second)
			Datum = Datum.AddMonths(1)
			DenMesice = 1
		End While
		Return Datum
	End Function

	''' <summary>
	''' With no bounds, any day of the month qualifies, so only the weekday decides.
	''' </summary>
	Private Function NajdiVhodnyDenBezMezi(ByVal DenMesice As Int16, ByVal Datum As Date) As Date
		Dim VybranyDenVTydnu As Boolean = False
		While Not VybranyDenVTydnu
			While DenMesice <= DateTime.DaysInMonth(Datum.Year, Datum.Month)
				For Each Den In Me.DnyVTydnu2
					If Den.Vybran AndAlso ((Den.Index + 1 = Datum.DayOfWeek) OrElse (Datum.DayOfWeek = 0 AndAlso Den.Index = 6)) Then
						VybranyDenVTydnu = True
						Exit While
					End If
				Next
				If DenMesice = DateTime.DaysInMonth(Datum.Year, Datum.Month) Then
					Exit While
				End If
				DenMesice += 1
				Datum = Datum.AddDays(1)
			End While
			If VybranyDenVTydnu Then Exit While
			Datum = New Date(Datum.Year, Datum.Month, 1, Datum.Hour, Datum.Minute, Datum.Second)
			Datum = Datum.AddMonths(1)
			DenMesice = 1
		End While
		Return Datum
	End Function


	''' <summary>
	''' Each repeating branch starts one period in the past at the CasSpusteni time. It steps
	''' forward by whole periods until the candidate is not before the last run, then keeps stepping
	''' while the candidate plus its grace minutes is already past. TedASmaz and JednouASmaz return
	''' early without any stepping.
	''' </summary>
	Private Function DalsiTermin() As Date


		Dim Min = Me.CasMinulehoSpusteni
		' With no recorded run, the lower bound is yesterday at midnight, so in practice only the
		' grace loop decides.
		If Min Is Nothing Then
			Min = Today().AddDays(-1)
		End If

		Dim Vysledek As Date
		Select Case Me.IDkFrekvence
			Case Frekvence.Denne
				Vysledek = Today.AddDays(-1).Add(Me.CasSpusteni.TimeOfDay)
				' Example: CasSpusteni 08:00, last run yesterday at 08:00, now 08:03. Yesterday
				' 08:00 equals the bound, but yesterday 08:05 is past, so the result is today
				' 08:00, still due within its 5 grace minutes. If it already ran today at
				' 08:00:10, this first loop alone moves it to tomorrow 08:00.
				While Vysledek < Min
					Vysledek = Vysledek.AddDays(1)
				End While
				While Vysledek.AddMinutes(Me.LimityPriSpousteni(Me.IDkFrekvence)) < Now()
					Vysledek = Vysledek.AddDays(1)
				End While
				' PouzeOd, PouzeDo and the weekday list affect only daily plans that have a
				' weekday selected. The Any check also keeps the NajdiVhodnyDen loops from
				' searching with nothing to find.
				If Me.DnyVTydnu2.Any(Function(x) x.Vybran) Then Vysledek = DatumZRozmezi2(Vysledek)

			Case Frekvence.TedASmaz
				Dim Nyni = Now()
				' Today at the current hour and minute, with seconds dropped.
				Vysledek = (Today().AddHours(Nyni.Hour)).AddMinutes(Nyni.Minute)
				Return Vysledek
			Case Frekvence.JednouASmaz
				Return Me.CasSpusteni
			Case Frekvence.KazdouHodinu
				' Only the minute and second of CasSpusteni matter here. With CasSpusteni 07:15,
				' now 10:40 and a grace of 0 minutes, the result is 11:15.
				Vysledek = Today.AddDays(-1).Add(Me.CasSpusteni.TimeOfDay)
				While Vysledek < Min
					Vysledek = Vysledek.AddHours(1)
				End While
				While Vysledek.AddMinutes(Me.LimityPriSpousteni(Me.IDkFrekvence)) < Now()
					Vysledek = Vysledek.AddHours(1)
				End While
			Case Frekvence.Mesicne
				' Anchors on the 1st of last month so that AddMonths never clamps. The run day is
				' added afterwards as the smaller of CasSpusteni.Day and the month length: day 31
				' becomes April 30 or February 28/29, and returns to the 31st in May.
				Vysledek = Today.AddDays(-Today.Day + 1).Add(Me.CasSpusteni.TimeOfDay).AddMonths(-1)
				While Vysledek.AddDays(Me.Min(Me.CasSpusteni.Day, DateTime.DaysInMonth(Vysledek.Year, Vysledek.Month)) - 1) < Min
					Vysledek = Vysledek.AddMonths(1)
				End While

				While Vysledek.AddDays(Me.Min(Me.CasSpusteni.Day, DateTime.DaysInMonth(Vysledek.Year, Vysledek.Month)) - 1).AddMinutes(Me.LimityPriSpousteni(Me.IDkFrekvence)) < Now()
					Vysledek = Vysledek.AddMonths(1)
				End While
				Vysledek = Vysledek.AddDays(Me.Min(Me.CasSpusteni.Day, DateTime.DaysInMonth(Vysledek.Year, Vysledek.Month)) - 1)

				'Pokud je uloha pouze na pracovni dny
				If Me.PracovniDny Then
					' With PracovniDny set, the date moves forward one day at a time until
					' clsKalendar.PracovniDen accepts it. This happens after the grace check.
					While Not clsKalendar.PracovniDen(Vysledek)
						Vysledek = Vysledek.AddDays(1)
					End While
				End If












			Case Frekvence.Tydne
				' The weekly slot uses CasSpusteni's weekday, not the DnyVTydnu selection.
				' CasSpusteni on a Monday (1) with today a Thursday (4) gives Today minus 3 days,
				' this week's Monday, then minus 7 days for the starting point.
				Vysledek = Today.AddDays(Me.CasSpusteni.DayOfWeek - Today().DayOfWeek).Add(Me.CasSpusteni.TimeOfDay).AddDays(-7)
				While Vysledek < Min
					Vysledek = Vysledek.AddDays(7)
				End While
				While Vysledek.AddMinutes(Me.LimityPriSpousteni(Me.IDkFrekvence)) < Now
					Vysledek = Vysledek.AddDays(7)
				End While
		End Select
		Return Vysledek

	End Function

	''' <summary>
	''' Inside DalsiTermin a local variable named Min hides this method, which is why it is called
	''' there as Me.Min.
	''' </summary>
	Private Function Min(ByVal A As Integer, ByVal B As Integer) As Integer
		Return IIf(A < B, A, B)
	End Function


	''' <summary>
	''' Both shared members hand off directly to SystemDB.
	''' </summary>
	Public Shared Function OverAZapisStartUlohy(ByVal UlohaPlan As clsUlohaPlan, ByVal Ted As Boolean) As clsUlohaProvedena
		Return SystemDB.OverAZapisStartUlohy(UlohaPlan, Ted)
	End Function

	Public Shared ReadOnly Property TimeOffset As TimeSpan
		Get
			Return SystemDB.GetTimeOffset
		End Get
	End Property

	Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
		Return {"Uloha", "IDkFrekvence"}
	End Function

	<PopisParametru(720)>
	Public ReadOnly Property PrehledUloh As clsPrehled
		Get
			Return TableBasedCollection(Of clsPrehled, Short).GetItem(-24)
		End Get
	End Property

	''' <summary>
	''' One shared DelkyRetezcu serves every instance through MaximalniDelka. Its limits match the
	''' single character stored for IDkFrekvence and the 200-character cut in the EmailPriChybe
	''' setter.
	''' </summary>
	Private Shared ReadOnly mDelky As New DelkyRetezcu

	''' <summary>
	''' Defaults for the UlohyPlan table on the System connection. UpravLoadParams runs last and
	''' replaces the TOP 0 initial query with one that loads every row whose Zruseno is null.
	''' </summary>
	Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
		Dim Parametry As New common.DataRowBasedObject.LoadParams
		Parametry.LoadCommandForAllMembers = "SELECT * FROM UlohyPlan WHERE 1=1"
		Parametry.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UlohyPlan"
		Parametry.PrimaryKeyNameForQuery = "ID"
		Parametry.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		Parametry.ConnectionName = "System"
		Parametry.TableName = "UlohyPlan"
		Parametry.HasValue = True
		Parametry.HasColumnZmenil = True
		Parametry.HasColumnZmeneno = True
		Parametry.CollectionName = "colUlohyPlan"
		UpravLoadParams(Parametry)
		Return Parametry
	End Function

	<Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
	Public Sub New()
	End Sub

	Public ReadOnly Property MaximalniDelka As DelkyRetezcu
		Get
			Return mDelky
		End Get
	End Property

	Public Property Aktivni As Boolean
		Get
			Return CBool(Me("Aktivni"))
		End Get
		Set(ByVal value As Boolean)
			If Me.MenimHodnotuPropertky("Aktivni", value) Then
				Me("Aktivni") = value
			End If
		End Set
	End Property

	Public Property CasSpusteni As Date
		Get
			Return CDate(Me("CasSpusteni"))
		End Get
		Set(ByVal value As Date)
			If Me.MenimHodnotuPropertky("CasSpusteni", value) Then
				Me("CasSpusteni") = value
			End If
		End Set
	End Property

	Public Property DnyVTydnu As Short
		Get
			Return CShort(Me("DnyVTydnu"))
		End Get
		Set(ByVal value As Short)
			If Me.MenimHodnotuPropertky("DnyVTydnu", value) Then
				Me("DnyVTydnu") = value
			End If
		End Set
	End Property

	Public Property EmailPriChybe As String
		Get
			Return CStr(Me("EmailPriChybe"))
		End Get
		Set(ByVal value As String)
			If Me.MenimHodnotuPropertky("EmailPriChybe", value) Then
				' The cut to 200 characters happens after MenimHodnotuPropertky has already
				' compared the full value.
				If value IsNot Nothing Then value = Left(value, 200)
				Me("EmailPriChybe") = value
			End If
		End Set
	End Property

	Public ReadOnly Property ID As Integer
		Get
			Return CInt(Me("ID"))
		End Get
	End Property

	Public ReadOnly Property kFrekvence As ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of Frekvence))
		Get
			Return colFrekvence.DejKolekci
		End Get
	End Property

	Public ReadOnly Property FrekvencePopis As String
		Get
			Dim Popis = kFrekvence.SingleOrDefault(Function(x) x.ID = IDkFrekvence)
			If Popis IsNot Nothing Then
				Return Popis.Popis
			Else
				Return ""
			End If
		End Get
	End Property

	''' <summary>
	''' Stored as a one-character column: the setter writes Chr of the enum value and the getter
	''' reads it back with Asc. The enum's numeric values are therefore the character codes kept in
	''' the row.
	''' </summary>
	Public Property IDkFrekvence As Frekvence
		Get
			Return CType(Asc(Me("IDkFrekvence")), Frekvence)
		End Get
		Set(ByVal value As Frekvence)
			Me("IDkFrekvence") = Chr(value)
		End Set
	End Property

	''' <summary>
	''' Reference properties store the referenced object's ID and resolve it through
	''' TableBasedCollection.GetItem with a Short key. Assigning Nothing writes DBNull.Value.
	''' </summary>
	Public Property Terminal As clsTerminal
		Get
			If Me("IDTerminaly") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsTerminal, Short).GetItem(CShort(Me("IDTerminaly")))
			End If
		End Get
		Set(ByVal value As clsTerminal)
			If value Is Nothing Then
				Me("IDTerminaly") = DBNull.Value
			Else
				Me("IDTerminaly") = value.ID
			End If
		End Set
	End Property

	Public Property Uloha As clsUloha
		Get
			If Me("IDUlohy") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsUloha, Short).GetItem(CShort(Me("IDUlohy")))
			End If
		End Get
		Set(ByVal value As clsUloha)
			If value Is Nothing Then
				Me("IDUlohy") = DBNull.Value
			Else
				Me("IDUlohy") = value.ID
			End If
		End Set
	End Property

	<PopisParametru(596)>
	Public Property UzivatelZadal As clsUzivatel
		Get
			If Me("IDUzivateleZadal") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
			End If
		End Get
		Set(ByVal value As clsUzivatel)
			If value Is Nothing Then
				Me("IDUzivateleZadal") = DBNull.Value
			Else
				Me("IDUzivateleZadal") = value.ID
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
		Set(ByVal value As clsUzivatel)
			If value Is Nothing Then
				Me("IDUzivateleZrusil") = DBNull.Value
			Else
				Me("IDUzivateleZrusil") = value.ID
			End If
		End Set
	End Property

	''' <summary>
	''' Day-of-month bounds used by DatumZRozmezi2 for daily plans; either one may be null.
	''' </summary>
	Public Property PouzeDo As Short?
		Get
			Return CType(Me("PouzeDo"), Short?)
		End Get
		Set(ByVal value As Short?)
			If Me.MenimHodnotuPropertky("PouzeDo", value) Then
				Me("PouzeDo") = value
			End If
		End Set
	End Property

	Public Property PouzeOd As Short?
		Get
			Return CType(Me("PouzeOd"), Short?)
		End Get
		Set(ByVal value As Short?)
			If Me.MenimHodnotuPropertky("PouzeOd", value) Then
				Me("PouzeOd") = value
			End If
		End Set
	End Property

	Public Property PracovniDny As Boolean
		Get
			Return CBool(Me("PracovniDny"))
		End Get
		Set(ByVal value As Boolean)
			If Me.MenimHodnotuPropertky("PracovniDny", value) Then
				Me("PracovniDny") = value
			End If
		End Set
	End Property

	Public Property Zadano As Date
		Get
			Return CDate(Me("Zadano"))
		End Get
		Set(ByVal value As Date)
			If Me.MenimHodnotuPropertky("Zadano", value) Then
				Me("Zadano") = value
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
		Set(ByVal value As Date?)
			If Me.MenimHodnotuPropertky("Zruseno", value) Then
				Me("Zruseno") = value
			End If
		End Set
	End Property

	''' <summary>
	''' IDkFrekvence also yields FrekvencePopis, because that text is looked up from it. Reference
	''' columns map to their object-valued property, and other columns keep their own name.
	''' </summary>
	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		Select Case ColumnName
			Case "IDkFrekvence"
				Return {"IDkFrekvence", "FrekvencePopis"}
			Case "IDTerminaly"
				Return {"Terminal"}
			Case "IDUlohy"
				Return {"Uloha"}
			Case "IDUzivateleZadal"
				Return {"UzivatelZadal"}
			Case "IDUzivateleZrusil"
				Return {"UzivatelZrusil"}
			Case Else
				Return {ColumnName}
		End Select
	End Function

	''' <summary>
	''' One selectable entry of the weekday list; its Index is the bit position in the parent's
	''' DnyVTydnu mask.
	''' </summary>
	Public Class clsDnyVTydnu
		Inherits common.clsPropertyChangedBase

		Private ReadOnly mIndex As Short
		Private ReadOnly mDen As String
		Private mVybran As Boolean

		Public Event ZmenenVybranyDen(ByVal sender As clsDnyVTydnu)

		Public ReadOnly Property Index As Short
			Get
				Return mIndex
			End Get
		End Property

		Public ReadOnly Property Den As String
			Get
				Return mDen
			End Get
		End Property

		''' <summary>
		''' Setting Vybran always notifies and raises ZmenenVybranyDen, even when the value is
		''' unchanged. The parent's handler ignores sets that already match the mask.
		''' </summary>
		Public Property Vybran As Boolean
			Get
				Return mVybran
			End Get
			Set(ByVal value As Boolean)
				mVybran = value
				OnPropertyChanged("Vybran")
				RaiseEvent ZmenenVybranyDen(Me)
			End Set
		End Property

		''' <summary>
		''' Lets the parent update the item from the mask with a PropertyChanged notification but no
		''' ZmenenVybranyDen, so the change is not written back into the mask.
		''' </summary>
		Friend WriteOnly Property NastavVybran As Boolean
			Set(ByVal value As Boolean)
				mVybran = value
				OnPropertyChanged("Vybran")
			End Set
		End Property

		Private Sub New()
		End Sub

		''' <summary>
		''' Sets the initial state without raising any notification.
		''' </summary>
		Public Sub New(ByVal Index As Short, ByVal Den As String, ByVal Vybran As Boolean)
			mIndex = Index
			mDen = Den
			mVybran = Vybran
		End Sub
	End Class

	''' <summary>
	''' Maximum text lengths per column, exposed through MaximalniDelka. The Friend constructor
	''' limits creation to this assembly.
	''' </summary>
	Public Class DelkyRetezcu
		Friend Sub New()
		End Sub

		Public ReadOnly Property IDkFrekvence As Integer
			Get
				Return 1
			End Get
		End Property

		Public ReadOnly Property EmailPriChybe As Integer
			Get
				Return 200
			End Get
		End Property
	End Class

End Class
