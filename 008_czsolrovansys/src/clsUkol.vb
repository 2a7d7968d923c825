''' <summary>
''' Represents one task stored as a row of the Ukoly table, together with the users it is assigned
''' to and a timer that fires once the task's display time KdyZobrazit has passed. GetLoadParams
''' sets up the table, and UpravLoadParams then changes the settings so that only unprocessed tasks
''' load at start. A change to KdyZobrazit goes through OnPropertyChanged. That call either drops
''' the timer or arms it through StartPoTerminuTimer. When the timer elapses, PoTerminu is checked
''' again and the core's Ukoly_TimerElapsed is called, or the timer is armed again. colUkoly holds
''' one user's unprocessed tasks and refreshes them in the background one second after the shared
''' table stops changing.
''' </summary>
Public Class clsUkol
    Inherits common.DataRowBasedObject

    Private mLastPoTerminu As Boolean

    Private WithEvents mPoTerminuTimer As Timers.Timer

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LP As New common.DataRowBasedObject.LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM Ukoly WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Ukoly"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "Ukoly"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colUkoly"
        ' UpravLoadParams runs last, so its values win: the TOP 0 initial load set above is
        ' replaced there.
        UpravLoadParams(LP)
        Return LP
    End Function

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' At start only rows with Zpracovano = 0 are loaded; other rows are left to the on-demand
        ' load type set on the line before.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Ukoly WHERE Zpracovano = 0"
    End Sub

    Public ReadOnly Property URLOdkazu() As common.clsISKAMURL
        Get
            ' An empty URLOkna gives Nothing; any other text is parsed as the XML form of a
            ' clsISKAMURL.
            If URLOkna = "" Then
                Return Nothing
            Else
                Return common.clsISKAMURL.DeserializeXML(URLOkna)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Creates the timer on first use and stops it before setting it again, so an earlier countdown
    ''' never runs alongside the new one.
    ''' </summary>
    Private Sub StartPoTerminuTimer()
        If mPoTerminuTimer Is Nothing Then
            mPoTerminuTimer = New Timers.Timer
        End If
        mPoTerminuTimer.Stop()

        Dim WaitMS As Integer = 0
        ' A time is scheduled only when it is less than five days away; a missing or later time
        ' leaves the timer stopped until this method is called again.
        If KdyZobrazit.HasValue AndAlso KdyZobrazit.Value.Subtract(Now).TotalDays < 5 Then

            ' Past or very near times are clamped to 100 ms, e.g. a time 30 ms ago gives -30 and
            ' then 100. The five-day limit keeps the value within Integer range, since five days
            ' is 432,000,000 ms.
            WaitMS = CInt(Math.Max(100, KdyZobrazit.Value.Subtract(Now).TotalMilliseconds))
            If WaitMS < 100 Then WaitMS = 100
            mPoTerminuTimer.Interval = WaitMS
            mPoTerminuTimer.Start()

        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "KdyZobrazit"
                ' Reading PoTerminu also updates the cached state and may raise the "PoTerminu"
                ' change. A task that is already due needs no timer, so the timer is disposed;
                ' otherwise it is set for the new time.
                Dim PT As Boolean = PoTerminu
                If PT Then
                    If mPoTerminuTimer IsNot Nothing Then mPoTerminuTimer.Dispose()
                    mPoTerminuTimer = Nothing
                Else
                    StartPoTerminuTimer()
                End If
        End Select
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            If IsNew Then
                Return common.Roos.GRS(3741)
            Else
                Return Predmet
            End If
        End Get
    End Property

    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()
        ' A new task records the logged-in user as its creator, starts unprocessed and is due at
        ' once.
        mRow("IDUzivateleVlozil") = sys.clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID
        Zpracovano = False

        KdyZobrazit = Now

    End Sub

    Public Sub UlozPrirazeniUzivatelu(ByVal IDs() As Short)
        ' Hands the full set of user IDs for this task to SystemDB in one call.
        SystemDB.UlozPrirazeniUkolu(Me.ID, IDs)
    End Sub

    Public Function NactiPrirazeniUzivatelu() As Short()
        Dim Prir As New colUkolyPrirazeni(Me)
        Dim ii As Integer
        ' The array is sized to the number of assignments. With zero assignments, ReDim to -1
        ' gives an empty array, not Nothing.
        ReDim NactiPrirazeniUzivatelu(Prir.Count - 1)
        For ii = 0 To Prir.Count - 1
            NactiPrirazeniUzivatelu(ii) = Prir.ItemAt(ii).Uzivatel.ID
        Next
    End Function

    Public Function NactiPrirazeniUzivatelu2() As List(Of clsUzivatel)
        Dim Prir As New colUkolyPrirazeni(Me)
        Dim ii As Integer
        ' Runs the same assignment query as NactiPrirazeniUzivatelu but returns the user objects
        ' in the same order.
        NactiPrirazeniUzivatelu2 = New List(Of clsUzivatel)
        For ii = 0 To Prir.Count - 1
            NactiPrirazeniUzivatelu2.Add(Prir.ItemAt(ii).Uzivatel)
        Next
    End Function

    Public ReadOnly Property PoTerminu() As Boolean
        Get
            ' A missing KdyZobrazit counts as due. The comparison with Now runs on every read, and
            ' the change event is raised only when the result differs from the cached
            ' mLastPoTerminu.
            Dim pt As Boolean = If(KdyZobrazit.HasValue, Now > KdyZobrazit, True)
            If pt <> mLastPoTerminu Then
                mLastPoTerminu = pt
                OnPropertyChanged("PoTerminu")
            End If
            Return mLastPoTerminu
        End Get
    End Property

    Private Sub mPoTerminuTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mPoTerminuTimer.Elapsed
        ' The timer is stopped first because a Timers.Timer repeats by default. If the task is not
        ' yet due when the timer fires, it is simply set again.
        mPoTerminuTimer.Stop()
        If PoTerminu Then
            mPoTerminuTimer = Nothing
            ' The reference is dropped before the core is told, so a later KdyZobrazit change
            ' creates a fresh timer.
            sys.clsJadroISKAM.GetJadro().Ukoly_TimerElapsed()
        Else
            StartPoTerminuTimer()
        End If
    End Sub

    Public Sub SpustTimer()
        StartPoTerminuTimer()
    End Sub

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

    <common.PopisParametru(2645)>
    Public Property UzivatelVlozil() As clsUzivatel
        Get
            If Me("IDUzivateleVlozil") Is Nothing Then
                Return Nothing
            Else
                Return common.TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleVlozil")))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleVlozil") = DBNull.Value
            Else
                Me("IDUzivateleVlozil") = value.ID
            End If
        End Set
    End Property

    Public Property KdyZobrazit() As Date?
        Get
            Return CType(Me("KdyZobrazit"), Date?)
        End Get
        Set(ByVal value As Date?)
            ' Each setter writes the row only when MenimHodnotuPropertky returns True for the new
            ' value.
            If MenimHodnotuPropertky("KdyZobrazit", value) Then
                Me("KdyZobrazit") = value
            End If
        End Set
    End Property

    Public Property Popis() As String
        Get
            Return CStr(Me("Popis"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("Popis", value) Then
                ' Text longer than the limit is cut, e.g. 1,200 characters are stored as the first
                ' 1,000; the limits match DelkyRetezcu.
                If value IsNot Nothing Then value = Left(value, 1000)
                Me("Popis") = value
            End If
        End Set
    End Property

    Public Property Predmet() As String
        Get
            Return CStr(Me("Predmet"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("Predmet", value) Then
                If value IsNot Nothing Then value = Left(value, 100)
                Me("Predmet") = value
            End If
        End Set
    End Property

    Public Property URLOkna() As String
        Get
            Return CStr(Me("URLOkna"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("URLOkna", value) Then
                If value IsNot Nothing Then value = Left(value, 1000)
                Me("URLOkna") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <common.PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return common.TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zpracovano() As Boolean
        Get
            Return CBool(Me("Zpracovano"))
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("Zpracovano", value) Then
                Me("Zpracovano") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes to the IDUzivateleVlozil column are reported under the UzivatelVlozil property name;
    ''' all other columns keep their own names.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleVlozil"
                Return New String() {"UzivatelVlozil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' Fixed maximum text lengths matching the truncation in the setters, shared by all tasks
    ''' through the single mDelky instance.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property URLOkna() As Integer
            Get
                Return 1000
            End Get
        End Property

        Public ReadOnly Property Predmet() As Integer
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
End Class

Public Class colUkoly
    Inherits common.TableBasedCollection(Of clsUkol, Integer)

    Private WithEvents mUpdateTimer As Timers.Timer

    Public Sub New(ByVal Uzivatel As clsUzivatel)
        ' Loads the ID and Zmeneno of every unprocessed task assigned to the given user, ordered
        ' by display time.
        MyBase.New("SELECT ID, Zmeneno FROM Ukoly WHERE Zpracovano=0 AND ID IN (SELECT IDUkoly FROM UkolyPrirazeni WHERE IDUzivatele=" & common.clsSQLDatabase.NotNull(Uzivatel.ID) & ") ORDER BY KdyZobrazit")
        mUpdateTimer = New Timers.Timer With {.Interval = 1000, .Enabled = False}
        ' Each add or change in the shared Ukoly table restarts the one-second timer, so a burst
        ' of changes leads to one refresh, one second after the last change.
        AddHandler SharedDataTable.RowChanged, AddressOf VsechnyUkoly_CollectionChanged
    End Sub

    Private Sub VsechnyUkoly_CollectionChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Change, DataRowAction.Add
                mUpdateTimer.Stop()
                mUpdateTimer.Start()
        End Select
    End Sub

    Public Sub New()
        ' The condition 1=0 matches no row.
        MyBase.New("1=0")
    End Sub

    Private Sub mUpdateTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mUpdateTimer.Elapsed
        mUpdateTimer.Stop()
        ' The refresh and the core notification run off the timer thread as a logged background
        ' thread.
        common.clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                           UpdateMe()
                                                           clsJadroISKAM.GetJadro().Ukoly_TimerElapsed()
                                                       End Sub)
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
