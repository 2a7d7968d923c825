' Wraps rows of the LogChyb error-log table as read-only objects and keeps one shared collection
' of them sorted by ID descending. clsLogChyb's GetLoadParams fills the load settings and then
' hands them to UpravLoadParams, and its properties resolve terminal and user IDs through their
' shared collections. colLogChyb also drives a 10-second timer that calls
' SystemDB.SynchronizujLogChyb while online with a local database connection. The in-progress
' flag, the last sync time and the last transfer count are shared state used by that timer.
Imports cz.solrovan.common

Public Class clsLogChyb
	Inherits DataRowBasedObject

	''' <summary>
	''' GetLoadParams calls this last, so it replaces the empty TOP 0 initial load with the 200 most
	''' recently changed rows.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
		MyBase.UpravLoadParams(LoadParams)
		LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		LoadParams.LoadCommandForInitialLoad = "SELECT TOP 200 * FROM LogChyb  ORDER BY Zmeneno DESC"
	End Sub

#Region " Popisky "

	Private Shared ReadOnly mDelky As New DelkyRetezcu
	Public Class DelkyRetezcu
		Friend Sub New()
		End Sub
		Public ReadOnly Property Typ() As Integer
			Get
				Return 100
			End Get
		End Property
		Public ReadOnly Property Popis() As Integer
			Get
				Return 1000
			End Get
		End Property

	End Class

#End Region

	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
		Dim Params As DataRowBasedObject.LoadParams = Nothing
		Params.LoadCommandForAllMembers = "SELECT * FROM LogChyb WHERE 1=1"
		Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LogChyb"
		Params.PrimaryKeyNameForQuery = "ID"
		Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
		Params.ConnectionName = "System"
		Params.TableName = "LogChyb"
		Params.HasValue = True
		Params.HasColumnZmenil = True
		Params.HasColumnZmeneno = True
		Params.CollectionName = "colLogChyb"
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

	Public ReadOnly Property Terminal() As clsTerminal
		Get
			If Me("IDTerminaly") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsTerminal, Short).GetItem(CShort(Me("IDTerminaly")))
			End If
		End Get
	End Property

	<PopisParametru(596)>
	Public ReadOnly Property UzivatelZadal() As clsUzivatel
		Get
			If Me("IDUzivateleZadal") Is Nothing Then
				Return Nothing
			Else
				Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
			End If
		End Get
	End Property

	Public ReadOnly Property Popis() As String
		Get
			Return CStr(Me("Popis"))
		End Get
	End Property

	Public ReadOnly Property Poznamka() As String
		Get
			Return CStr(Me("Poznamka"))
		End Get
	End Property

	Public ReadOnly Property Stack() As String
		Get
			Return CStr(Me("Stack"))
		End Get
	End Property

	Public ReadOnly Property Typ() As String
		Get
			Return CStr(Me("Typ"))
		End Get
	End Property

	Public ReadOnly Property Zadano() As DateTime
		Get
			Return CDate(Me("Zadano"))
		End Get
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

	''' <summary>
	''' Maps each foreign-key column to the property that exposes it. Every other column maps to a
	''' property of the same name.
	''' </summary>
	Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
		Select Case ColumnName
			Case "IDTerminaly"
				Return New String() {"Terminal"}
			Case "IDUzivateleZadal"
				Return New String() {"UzivatelZadal"}
			Case Else
				Return New String() {ColumnName}
		End Select
	End Function

End Class


Public Class colLogChyb
	Inherits TableBasedCollection(Of clsLogChyb, Integer)
	Private Shared mPosledniSynchronizace As DateTime
	Private Shared ReadOnly mMyCollection As colLogChyb
	''' <summary>
	''' Assigning the WithEvents timer hooks up mSynchroTimer_Elapsed. The timer starts disabled, so
	''' no syncing happens until NastartujSynchronizaciLoguChyb is called.
	''' </summary>
	Shared Sub New()
		mSynchroTimer = New System.Timers.Timer
		With mSynchroTimer
			.Enabled = False
			.Interval = INTERVAL
		End With

		mMyCollection = New colLogChyb(TableBasedCollection(Of clsLogChyb, Integer).SharedDataTable)
		TableBasedCollection(Of clsLogChyb, Integer).SharedDataTable.DefaultView.Sort = "ID DESC"
	End Sub

	Public Shared ReadOnly Property DejLogChyb() As colLogChyb
		Get
			Return mMyCollection
		End Get
	End Property


	Private Shared mProbihaSynchronizace As Boolean = False
	Private Shared mNaposledyPreneseno As Integer = -1
	Private Const INTERVAL As Integer = 10000
	Private Shared WithEvents mSynchroTimer As System.Timers.Timer
	''' <summary>
	''' Does nothing while the timer runs or a sync is in progress. If the last sync was under 10000
	''' ms ago (say 4 s), the timer is started and syncing waits a full interval. Otherwise the
	''' handler runs at once on the caller's thread. Because mPosledniSynchronizace starts at
	''' DateTime.MinValue, the first call always syncs at once.
	''' </summary>
	Public Shared Sub NastartujSynchronizaciLoguChyb()
		If Not mSynchroTimer.Enabled And Not mProbihaSynchronizace Then
			If Now.Subtract(mPosledniSynchronizace).TotalMilliseconds < INTERVAL Then
				mSynchroTimer.Start()
			Else
				mSynchroTimer_Elapsed(mSynchroTimer, Nothing)
			End If
		End If
	End Sub

	''' <summary>
	''' Stopping the timer first keeps ticks from overlapping. Restartovat stays True when offline,
	''' when there is no local DB connection or after an exception, so the sync retries every 10 s.
	''' It becomes False when nothing was transferred or the count repeats (5 then 5 stops the
	''' loop); the -1 start value lets any first nonzero count continue.
	''' </summary>
	Private Shared Sub mSynchroTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mSynchroTimer.Elapsed
		Dim Restartovat As Boolean = True
		mProbihaSynchronizace = True
		Try
			mSynchroTimer.Stop()
			If Not clsCommonSignaler.GetSignaler.Offline And SystemDB.MamPripojeniKLokalniDB() Then
				Dim Prenesno As Integer
				If clsJadroISKAM.GetJadro.Terminal.LocalDB Then
					Prenesno = SystemDB.SynchronizujLogChyb()
				Else
					Prenesno = 0
				End If
				If Prenesno = 0 Or Prenesno = mNaposledyPreneseno Then Restartovat = False
				mNaposledyPreneseno = Prenesno
				mPosledniSynchronizace = Now
			End If
		Catch ex As Exception
			' Catch ex Ignorujeme
		Finally
			mProbihaSynchronizace = False
			If Restartovat Then
				mSynchroTimer.Start()
			End If
		End Try


	End Sub

	Public Sub New(ByVal DT As DataTable)
		MyBase.New(DT)
	End Sub


End Class
