Imports System.Timers

Public Class LOCSynchro
    ''' <summary>
    ''' Pri nacteni jidelnicku dojde k vyhozeni eventu
    ''' </summary>
    ''' <remarks></remarks>
    Shared Event NeaktualniJidelnicek()
    ''' <summary>
    ''' Event pri nejake chybe pri synchronizaci LOC DB
    ''' </summary>
    ''' <remarks></remarks>
    Shared Event LocalSyncProblem()
    ''' <summary>
    ''' Event proběhne jako informace, že jsme se napojili na LOC. Služby tento event mohou využít k tomu, že na LOC proběhne uložení kopie mezipaměti.
    ''' </summary>
    ''' <remarks></remarks>
    Shared Event LocalConnected()

    ''' <summary>
    ''' Udalost nastane v okamziku ze se ma nacist doby vydeje, register aby bylo jasno, kdy dojde k nacitani dob vydeje
    ''' </summary>
    ''' <remarks></remarks>
    Shared Event NactiDobyVydeje()

    ''' <summary>
    ''' Plná synchronizace se LOCální DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mKompletniSynchroTimer As New Timer

    ''' <summary>
    ''' Timer sloužící k synchronizaci položek (obsah jídelníčku) a jídelníčku samotných (jestli nový je jiný než na LOC)
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mJidelnicekTimer As New Timer

    ''' <summary>
    ''' Timer pro synchronizaci konta a omezení - častěji než u offline DB
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mKontoTimer As New Timer

    ''' <summary>
    ''' Timer pro synchronizaci objednávek
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mObjednavkyTimer As New Timer

    Private Shared mPorovnavanyJidelnicek As String = ""
    Private Shared mDobaVydeje As clsLOCDobaVydeje = Nothing

    Public Shared Property PorovnavanyJidelnicek As String
        Get
            Return mPorovnavanyJidelnicek
        End Get
        Set(value As String)
            mPorovnavanyJidelnicek = value
        End Set
    End Property

    Public Shared Property DobaVydeje As clsLOCDobaVydeje
        Get
            Return mDobaVydeje
        End Get
        Set(value As clsLOCDobaVydeje)
            mDobaVydeje = value
        End Set
    End Property

    ''' <summary>
    ''' Start - kompletní synchronizace dat
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SychroKompletniStart()

        mKompletniSynchroTimer.AutoReset = True
        ' 11 × 60 × 1000 = 660 000 ms, which is 11 minutes.
        mKompletniSynchroTimer.Interval = 11 * 60 * 1000
        ' Call this once. Each call adds another handler, and the stop methods never remove it, so
        ' a second start makes every tick synchronize twice. The first tick comes one full
        ' interval after Start, not at Start.
        AddHandler mKompletniSynchroTimer.Elapsed, AddressOf SynchronizujKompletni
        mKompletniSynchroTimer.Start()

    End Sub

    ''' <summary>
    ''' Proces synchronizace dat
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub SynchronizujKompletni(sender As Object, e As System.Timers.ElapsedEventArgs)

        Try

            StravovaniDB.SynchronizaceLocalDBKompletni()
            ' This is raised only when the sync returned without an exception.
            RaiseEvent LocalConnected()

        Catch ex As Exception

            RaiseEvent LocalSyncProblem()

        End Try

        ' This is raised after both success and failure, so issue times are reloaded on every
        ' tick.
        RaiseEvent NactiDobyVydeje()

    End Sub

    ''' <summary>
    ''' Vypnutí synchronizace kompletní synchronizace
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub LOCSynchroKonec()

        mKompletniSynchroTimer.Stop()

    End Sub

    ''' <summary>
    ''' Spuštění synchronizace jídelníčků a jídelníčkových položek
    ''' Souběžně spuštěna synchronizace klientů - kontrola kreditu v LOC verzi
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SynchroJidelnicekStart()

        mJidelnicekTimer.AutoReset = True
        ' 5 × 60 × 1000 + 5000 = 305 000 ms, which is 5 minutes 5 seconds.
        mJidelnicekTimer.Interval = 5 * 60 * 1000 + 5000
        AddHandler mJidelnicekTimer.Elapsed, AddressOf SychronizujJidelnicek
        mJidelnicekTimer.Start()

    End Sub

    Private Shared Sub SychronizujJidelnicek(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim mPocetZmen As Integer = 0

        ' The comparison runs only when both an issue time and a menu to compare are set.
        ' Otherwise the count stays 0 and no outdated-menu event is raised. This handler has no
        ' Try, so an exception here skips NactiDobyVydeje for that tick.
        If Not DobaVydeje Is Nothing AndAlso PorovnavanyJidelnicek <> "" Then
            mPocetZmen = StravovaniDB.PorovnejJidelnicky(PorovnavanyJidelnicek, DobaVydeje, Date.Today)
        End If

        If mPocetZmen > 0 Then
            RaiseEvent NeaktualniJidelnicek()
        End If

        RaiseEvent NactiDobyVydeje()

    End Sub

    ''' <summary>
    ''' Vypnutí synchronizace jídelníčkových položek
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub UkonciSynchronizaciJidelnicku()

        mJidelnicekTimer.Stop()

    End Sub

    ''' <summary>
    ''' Start - durnější ale častejsi verze synchronizace kont a jídelníčků a obecně dat
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SychroKontaStart()

        mKontoTimer.AutoReset = True
        mKontoTimer.Interval = 20 * 1000 '20 sec
        AddHandler mKontoTimer.Elapsed, AddressOf SynchronizujKonta
        mKontoTimer.Start()


    End Sub

    ''' <summary>
    ''' Like the other Elapsed handlers, this runs on a thread-pool thread, so the events are raised
    ''' off the UI thread. With AutoReset on, a sync that takes longer than 20 s can overlap the
    ''' next tick.
    ''' </summary>
    Private Shared Sub SynchronizujKonta(sender As Object, e As System.Timers.ElapsedEventArgs)

        Try

            StravovaniDB.SynchronizujKlientovAOmezeni()

            RaiseEvent LocalConnected()

        Catch ex As Exception

            RaiseEvent LocalSyncProblem()

        End Try

    End Sub

    Public Shared Sub LOCSynchroKontaKonec()
        mKontoTimer.Enabled = False
        mKontoTimer.Stop()
    End Sub

#Region "Synchronizace objednávek - a informace o zaplacení v LOC DB"

    ''' <summary>
    ''' Start - synchronizace objednávek
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SynchroObjednavekStart()

        mObjednavkyTimer.AutoReset = True
        ' 57 × 1000 = 57 000 ms, which is 57 seconds.
        mObjednavkyTimer.Interval = 57 * 1000
        AddHandler mObjednavkyTimer.Elapsed, AddressOf SynchronizujObjednavky
        mObjednavkyTimer.Start()

    End Sub

    ''' <summary>
    ''' Proces synchronizace dat
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub SynchronizujObjednavky(sender As Object, e As System.Timers.ElapsedEventArgs)

        Try

            StravovaniDB.SynchronizujObjednavky()
            RaiseEvent LocalConnected()

        Catch ex As Exception

            RaiseEvent LocalSyncProblem()

        End Try

    End Sub

    ''' <summary>
    ''' Vypnutí synchronizace objednávek
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub SynchroObjednavekKonec()
        mObjednavkyTimer.Enabled = False
        mObjednavkyTimer.Stop()
    End Sub

#End Region

End Class
