' Holds the state of one search box: it parses the typed text into full text, a one-letter filter
' and key=value parameters, and debounces typing with a 200 ms timer before starting a search.
' Hledej announces a search through clsCommonSignaler, and the caller later feeds results back
' through ProcessResultsAsDT or ProcessResultsAsCol, which create, fill or drop one clsResultSet
' per lower-cased filter key. UI collections are only touched through the shared Dispatcher, so
' SetDispatcher must be called before searching. A keyboard highlight moves across all result sets
' using a row offset, and a set of registered search threads drives SearchInProgress, with a
' watchdog timer pruning stale threads.
Imports System.ComponentModel
Imports System.Windows.Input

Public Class clsSearchEngine
    Inherits clsViewModelBase


    ''' <summary>
    ''' Raw search text; Parse derives mFullText, mFiltr and mExactParameters from it on every
    ''' assignment.
    ''' </summary>
    Private mCoHledat As String
    Private mFullText As String = ""
    Private mFiltr As String = ""
    ''' <summary>
    ''' Cleared and refilled by Parse; the same instance is exposed through ExactParameters, so
    ''' holders of it see later changes.
    ''' </summary>
    Private ReadOnly mExactParameters As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Lower-cased filter key to its result set; guarded by SyncLock because result handlers call
    ''' in from worker threads.
    ''' </summary>
    Private ReadOnly mRSsKeyd As New Dictionary(Of String, clsResultSet)

    ''' <summary>
    ''' Debounce timer, restarted on each change of CoHledat, so a search starts only after 200 ms
    ''' without typing.
    ''' </summary>
    Private WithEvents mHledejTimer As New System.Timers.Timer(200) With {.Enabled = False}


    ''' <summary>
    ''' Watchdog that prunes stale or dead search threads; it is only started while two or fewer
    ''' threads are registered.
    ''' </summary>
    Private WithEvents mSecurityTimer As New System.Timers.Timer(2000) With {.Enabled = False}

    Private ReadOnly mSearchThreads As New HashSet(Of System.Threading.Thread)
    Private mSearchThreadsLock As New Object
    Private mSearchInProgress As Boolean
    ''' <summary>
    ''' Shared across all engines; every UI-collection change goes through it, so it must be set
    ''' before any search runs.
    ''' </summary>
    Private Shared mDispatcher As Windows.Threading.Dispatcher
    Private mObjektProRychleOdkazy As Object
    Public Shared Sub SetDispatcher(Dispatcher As Windows.Threading.Dispatcher)
        mDispatcher = Dispatcher
    End Sub

    ''' <summary>
    ''' Both options default to on: typing starts a search automatically, and empty result sets are
    ''' removed instead of emptied.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mCommand = New clsGenericCommand(AddressOf clsChildWindow.JadroISKAM.ZobrazOkno)
        Me.AutomatickyStartPriZmeneCoHledat = True
        Me.MazatPrazdneResultSety = True
    End Sub
    Private mCommand As ICommand
    Public Property AutomatickyStartPriZmeneCoHledat As Boolean
    Public Property MazatPrazdneResultSety As Boolean


    Public Property CoHledat As String
        Get
            Return mCoHledat
        End Get
        Set(value As String)
            mCoHledat = value
            Me.Parse()
            OnPropertyChanged("CoHledat")
            ' Stopping first restarts the 200 ms countdown instead of letting an earlier start
            ' fire mid-typing.
            mHledejTimer.Stop()
            If AutomatickyStartPriZmeneCoHledat Then mHledejTimer.Start()
        End Set
    End Property


    Public Property ObjektProRychleOdkazy As Object
        Get
            Return mObjektProRychleOdkazy
        End Get
        Set(value As Object)
            mObjektProRychleOdkazy = value
        End Set
    End Property

    ''' <summary>
    ''' Pokud to příkazem nastavím, pak se podle aktuálního okna nebudou posouvat speciální RychléOdkazy
    ''' </summary>
    Public Property URLAktualnihoOknaProRychleOdkazy As clsISKAMURL

    Public ReadOnly Property FullText As String
        Get
            Return mFullText
        End Get
    End Property

    Public ReadOnly Property Filtr As String
        Get
            Return mFiltr
        End Get
    End Property

    Public ReadOnly Property ExactParameters As Dictionary(Of String, String)
        Get
            Return mExactParameters
        End Get
    End Property

    Private mPosledniHledani As DateTime = #1/1/2000#

    ''' <summary>
    ''' Throttled: with PreskocSekund = 5, a call 3 s after the previous search does nothing, one 6
    ''' s after it runs; 0 always runs.
    ''' </summary>
    Public Sub Hledej(PreskocSekund As Integer)
        If PreskocSekund = 0 OrElse Now.Subtract(mPosledniHledani).TotalSeconds > PreskocSekund Then

            mPosledniHledani = Now
            ' Clearing is queued on the dispatcher, and AddURL also queues, so quick links added
            ' below land after the clear.
            Me.Dispatcher.BeginInvoke(New Action(AddressOf URLs.Clear))
            ZpracujObjektProRychleOdkazy()
            clsCommonSignaler.GetSignaler.OnHledej(Me)

        End If
    End Sub

    Public Sub Hledej()
        Hledej(0)
    End Sub

    ''' <summary>
    ''' A new command is built on every read; its parameter becomes the PreskocSekund argument of
    ''' Hledej.
    ''' </summary>
    Public ReadOnly Property HledejCommand As ICommand
        Get
            Return New clsGenericCommand(Sub(x) Hledej(x))
        End Get
    End Property


    ''' <summary>
    ''' The Static local is per instance, so each engine lazily gets its own collection with the
    ''' HasResults hook attached once.
    ''' </summary>
    Public ReadOnly Property ResultSets As ObjectModel.ObservableCollection(Of clsResultSet)
        Get
            Static mResultSets As ObjectModel.ObservableCollection(Of clsResultSet)
            If mResultSets Is Nothing Then
                mResultSets = New ObjectModel.ObservableCollection(Of clsResultSet)
                AddHandler mResultSets.CollectionChanged, AddressOf ResultsChanged
            End If
            Return mResultSets
        End Get
    End Property

    Public ReadOnly Property URLs As ObjectModel.ObservableCollection(Of clsISKAMURL)
        Get
            Static mURLs As ObjectModel.ObservableCollection(Of clsISKAMURL)
            If mURLs Is Nothing Then
                mURLs = New ObjectModel.ObservableCollection(Of clsISKAMURL)
                AddHandler mURLs.CollectionChanged, AddressOf ResultsChanged
            End If
            Return mURLs
        End Get
    End Property

    ''' <summary>
    ''' Shared by ResultSets and URLs, so a change in either collection refreshes HasResults.
    ''' </summary>
    Private Sub ResultsChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged("HasResults")
    End Sub

    Public ReadOnly Property HasResults As Boolean
        Get
            Return (ResultSets.Count > 0 OrElse URLs.Count > 0)
        End Get
    End Property


    Public Property Command As ICommand
        Get
            Return mCommand
        End Get
        Set(value As ICommand)
            mCommand = value
        End Set
    End Property

    Private mHighLightedResult As Object

    Public Property HighLightedResult As Object
        Get
            Return mHighLightedResult
        End Get
        Set(value As Object)
            mHighLightedResult = value
            OnPropertyChanged("HighLightedResult")
        End Set
    End Property


    Private mHighLightedOffset As Integer = 0

    Public Property HighLightedOffset As Integer
        Get
            Return mHighLightedOffset
        End Get
        Private Set(value As Integer)
            mHighLightedOffset = value
            OnPropertyChanged("HighLightedOffset")
        End Set
    End Property


    ''' <summary>
    ''' A URL equal to the current window's is skipped, one without Opravneni is ignored, and
    ''' duplicates are checked on the UI thread where the list is changed.
    ''' </summary>
    Public Sub AddURL(URL As clsISKAMURL)
        If URLAktualnihoOknaProRychleOdkazy IsNot Nothing AndAlso URL.Equals(URLAktualnihoOknaProRychleOdkazy) Then Exit Sub
        If URL.Opravneni Then Me.Dispatcher.BeginInvoke(Sub()
                                                            If Not URLs.Contains(URL) Then URLs.Add(URL)
                                                        End Sub)
    End Sub

    ''' <summary>
    ''' Double-checked: after the synchronous add on the dispatcher, the dictionary is read again;
    ''' if another thread registered the same key first, AddResultSetCore swallows the duplicate-key
    ''' error and the existing set is returned instead of the unused new one.
    ''' </summary>
    Public Function GetResultSet(ItemType As Type, Filtr As String) As clsResultSet
        Filtr = Filtr.ToLower
        Dim Nalezeny As clsResultSet = Nothing
        SyncLock mRSsKeyd
            If mRSsKeyd.TryGetValue(Filtr, Nalezeny) Then Return Nalezeny
        End SyncLock
        Dim RS = New clsResultSet(Me, ItemType, Filtr)
        Me.Dispatcher.Invoke(New Action(Of clsResultSet)(AddressOf AddResultSetCore), RS)
        SyncLock mRSsKeyd
            If mRSsKeyd.TryGetValue(Filtr, Nalezeny) Then Return Nalezeny
        End SyncLock
        Return RS
    End Function

    ''' <summary>
    ''' With MazatPrazdneResultSety on, the set is removed from both the dictionary and ResultSets;
    ''' otherwise it stays visible but is emptied and its count reset to 0.
    ''' </summary>
    Public Sub RemoveResultSet(ItemType As Type, Filtr As String)
        Filtr = Filtr.ToLower
        If MazatPrazdneResultSety Then
            Dim RS As clsResultSet = Nothing
            SyncLock mRSsKeyd
                If mRSsKeyd.TryGetValue(Filtr, RS) Then mRSsKeyd.Remove(Filtr)
            End SyncLock
            If RS IsNot Nothing Then
                Me.Dispatcher.Invoke(New Action(Of clsResultSet)(AddressOf RemoveResultSetCore), RS)

            End If
        Else
            Me.Dispatcher.Invoke(Sub()
                                     Dim RS = GetResultSet(ItemType, Filtr)
                                     RS.Results.Clear()
                                     RS.CelkovyPocet = 0
                                     RS = Nothing
                                     VymazHighLightedResult()
                                 End Sub)
        End If

    End Sub

    Public Sub ProcessResultsAsDT(DT As DataTable, Typ As Type, Filtr As String)
        Filtr = Filtr.ToLower
        ProcessResultsAsDT(DT, Typ, CoHledat, Filtr)
    End Sub

    ''' <summary>
    ''' Results whose query text differs from the current CoHledat are stale and dropped; the
    ''' three-argument overload passes CoHledat itself, so it never drops.
    ''' </summary>
    Public Sub ProcessResultsAsDT(DT As DataTable, Typ As Type, CoByloHledano As String, Filtr As String)
        Filtr = Filtr.ToLower
        If CoByloHledano <> CoHledat Then Exit Sub

        If DT Is Nothing OrElse DT.Rows.Count = 0 Then
            RemoveResultSet(Typ, Filtr)
        Else
            GetResultSet(Typ, Filtr).SetDataTable(DT)
        End If
        ' Runs after the update so the highlight offset is recomputed, or cleared if the
        ' highlighted item vanished.
        OverHighlightedResult()
    End Sub

    Public Sub ProcessResultsAsCol(Col As Collection, Typ As Type, Filtr As String)
        Filtr = Filtr.ToLower
        If Col Is Nothing OrElse Col.Count = 0 Then
            RemoveResultSet(Typ, Filtr)
        Else
            Dim RS As clsResultSet = GetResultSet(Typ, Filtr)
            ' Filling is queued; the highlight check below is queued after it, so it sees the new
            ' items.
            Me.Dispatcher.BeginInvoke(New Action(Of Collection, clsResultSet)(AddressOf ProcessResultsAsColCore), Col, RS)
        End If
        Me.Dispatcher.BeginInvoke(New Action(AddressOf OverHighlightedResult))
    End Sub

    ''' <summary>
    ''' While ObjektProRychleOdkazy is set, the highlight is left untouched.
    ''' </summary>
    Private Sub VymazHighLightedResult()
        If ObjektProRychleOdkazy IsNot Nothing Then Exit Sub
        Me.HighLightedResult = Nothing
        Me.HighLightedOffset = 0
    End Sub

    ''' <summary>
    ''' Picks the first item of the first non-empty set; its offset is 2 because each non-empty set
    ''' is preceded by two header rows.
    ''' </summary>
    Private Sub NastavHighLightedResult()
        If ObjektProRychleOdkazy IsNot Nothing Then Exit Sub
        Me.HighLightedResult = Nothing
        For i = 0 To ResultSets.Count - 1
            If ResultSets(i).Results.Count > 0 Then
                Me.HighLightedResult = ResultSets(i).Results.First
                Me.HighLightedOffset = 2
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Offset counts two header rows per non-empty set plus its items: with sets of 3 and 4 items,
    ''' the second item of the second set gets 2+3+2+1 = 8.
    ''' </summary>
    Private Sub OverHighlightedResult()
        If Me.HighLightedResult Is Nothing Then
            Me.HighLightedOffset = 0
            Exit Sub
        End If
        Dim Offset As Integer = 0
        For i = 0 To ResultSets.Count - 1
            Dim RS = ResultSets(i)
            Dim j = 0
            If RS.Results.Count > 0 Then Offset += 2
            Do While j < RS.Results.Count
                If RS.Results(j) Is Me.HighLightedResult Then
                    Me.HighLightedOffset = Offset + j
                    Exit Sub
                End If
                j += 1
            Loop
            Offset += j
        Next
        ' The highlighted object is no longer in any set, so the highlight is cleared.
        VymazHighLightedResult()
    End Sub

    ''' <summary>
    ''' Moves to the next item, crossing into the next non-empty set when at the end of one; from
    ''' the last item overall it stays put, and a lost highlight restarts at the first item.
    ''' </summary>
    Public Sub DalsiHighLightedResult()
        If Me.HighLightedResult Is Nothing Then
            NastavHighLightedResult()
            Exit Sub
        End If
        Dim Offset As Integer = 0
        For i = 0 To ResultSets.Count - 1
            Dim RS = ResultSets(i)
            Dim j = 0
            If RS.Results.Count > 0 Then Offset += 2
            Do While j < RS.Results.Count
                If RS.Results(j) Is Me.HighLightedResult Then
                    If j + 1 < RS.Results.Count Then
                        Me.HighLightedResult = RS.Results(j + 1)
                        Me.HighLightedOffset = Offset + j + 1
                    Else
                        ' Start of the next non-empty set: current item index + 1, plus its two
                        ' header rows; empty sets in between add nothing.
                        Offset = Offset + (j + 1) + 2
                        For k = i + 1 To ResultSets.Count - 1
                            If ResultSets(k).Results.Count > 0 Then
                                Me.HighLightedResult = ResultSets(k).Results.First
                                Me.HighLightedOffset = Offset
                                Exit Sub
                            End If
                        Next

                    End If
                    Exit Sub
                End If
                j += 1
            Loop
            Offset += j
        Next

        NastavHighLightedResult()
    End Sub

    ''' <summary>
    ''' Moves to the previous item, crossing back to the last item of the previous non-empty set;
    ''' from the first item overall it stays put.
    ''' </summary>
    Public Sub PredchoziHighLightedResult()
        If Me.HighLightedResult Is Nothing Then
            NastavHighLightedResult()
            Exit Sub
        End If
        Dim Offset As Integer = 0
        For i = 0 To ResultSets.Count - 1
            Dim RS = ResultSets(i)
            Dim j = 0
            If RS.Results.Count > 0 Then Offset += 2
            Do While j < RS.Results.Count
                If RS.Results(j) Is Me.HighLightedResult Then
                    If j > 0 Then
                        Me.HighLightedResult = RS.Results(j - 1)
                        Me.HighLightedOffset = Offset + j - 1
                    Else
                        For k = i - 1 To 0 Step -1
                            If ResultSets(k).Results.Count > 0 Then
                                ' Offset here is the first item of the current set; minus its two
                                ' header rows and one more gives the last item of the preceding
                                ' non-empty set.
                                Offset = Offset - 3
                                Me.HighLightedResult = ResultSets(k).Results.Last
                                Me.HighLightedOffset = Offset
                                Exit Sub
                            End If
                        Next

                    End If
                    Exit Sub
                End If
                j += 1
            Loop
            Offset += j
        Next
        NastavHighLightedResult()
    End Sub

    ''' <summary>
    ''' Only the two known item types carry a URL; any other highlighted object, or none, does
    ''' nothing.
    ''' </summary>
    Public Sub ZavolejCommandNaHighLighted()
        If Command Is Nothing Then Exit Sub

        If TypeOf HighLightedResult Is DataRowBasedObject Then
            Command.Execute((TryCast(HighLightedResult, DataRowBasedObject)).URL)
        ElseIf TypeOf HighLightedResult Is clsMenicko Then
            Command.Execute((TryCast(HighLightedResult, clsMenicko)).URL)
        End If

    End Sub

    ''' <summary>
    ''' Called by a finishing search thread; SearchInProgress is raised only when the last thread
    ''' leaves.
    ''' </summary>
    Friend Sub RemoveFromSearchThreads()
        Try
            Dim pocet As Integer = 0

            SyncLock mSearchThreadsLock
                mSearchThreads.Remove(Threading.Thread.CurrentThread)
                pocet = mSearchThreads.Count
                If pocet = 0 Then mSearchInProgress = False
            End SyncLock
            mSecurityTimer.Stop()
            If pocet = 0 Then
                OnPropertyChanged("SearchInProgress")
            ElseIf pocet <= 2 Then
                mSecurityTimer.Start()
            End If


        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The thread's name is set to the current UTC file time so the watchdog can tell how long it
    ''' has been registered.
    ''' </summary>
    Friend Sub AddToSearchThreads(Thread As System.Threading.Thread)
        Try
            If Thread Is Nothing Then Exit Sub
            Thread.Name = Now.ToFileTimeUtc.ToString
            Dim pocet As Integer = 0
            Dim bylSpusten As Boolean = False

            SyncLock mSearchThreadsLock
                mSearchThreads.Add(Thread)
                pocet = mSearchThreads.Count
                bylSpusten = mSearchInProgress
                mSearchInProgress = True

            End SyncLock
            mSecurityTimer.Stop()
            ' The notification is raised only on the transition from idle to searching.
            If Not bylSpusten Then
                OnPropertyChanged("SearchInProgress")

            End If
            If pocet <= 2 Then mSecurityTimer.Start()
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property SearchInProgress As Boolean
        Get
            Return mSearchInProgress
        End Get

    End Property

    ''' <summary>
    ''' Example: "novak -u a=1 -5" gives filter "u", parameter a→1, and full text "novak -5",
    ''' because a dash token that is numeric without its dashes stays as text.
    ''' </summary>
    Private Sub Parse()

        Dim parts = mCoHledat.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim celkem As String = ""
        Dim prvni = ""
        Dim filtr = ""
        mExactParameters.Clear()
        For Each testovana In parts
            ' Dashes are stripped wherever they occur, and a later dash token replaces an earlier
            ' filter; a lone "-" sets the filter to empty.
            If testovana.StartsWith("-") AndAlso Not IsNumeric(testovana.Replace("-", "")) Then
                filtr = testovana.Replace("-", "").ToLower
                Continue For
            ElseIf testovana.Contains("=") Then
                ' Empty pieces are dropped, so "a=" and "=b" give one part and "a=b=c" gives
                ' three; those tokens are discarded. For a repeated key the last value is kept.
                Dim pars = testovana.Split({"="}, StringSplitOptions.RemoveEmptyEntries)
                If pars.Length = 2 Then mExactParameters(pars(0)) = pars(1)
                Continue For
            End If
            celkem = celkem & prvni & testovana
            prvni = " "
        Next
        ' Change notifications fire only when the derived value actually differs.
        If celkem <> mFullText Then
            mFullText = celkem
            OnPropertyChanged("FullText")
        End If
        If filtr <> mFiltr Then
            mFiltr = filtr
            OnPropertyChanged("Filtr")
        End If


    End Sub

    Private Sub mHledejTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles mHledejTimer.Elapsed
        Try
            mHledejTimer.Stop()
            ' Text of three characters or fewer starts a search only when a key=value parameter
            ' was given.
            If CoHledat.Length > 2 OrElse ExactParameters.Count > 0 Then
                Hledej()
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts at the top and keeps the total count in step with the added item.
    ''' </summary>
    Private Sub AddItemToResults(Results As clsResultSet, Item As Object)
        Results.Results.Insert(0, Item)
        Results.CelkovyPocet += 1
    End Sub

    ''' <summary>
    ''' Reflects over the object's properties; every property whose type is registered in
    ''' clsTypeInfo with a DejURL and lacks NenabizetVBlesku yields a quick link from its non-null
    ''' value.
    ''' </summary>
    Private Sub ZpracujObjektProRychleOdkazy()
        If ObjektProRychleOdkazy Is Nothing Then Exit Sub

        For Each prop In ObjektProRychleOdkazy.GetType().GetProperties
            If clsTypeInfo.Contains(prop.PropertyType) Then
                Dim ti = clsTypeInfo.GetTypeInfo(prop.PropertyType)
                If ti.DejURL IsNot Nothing AndAlso Not prop.GetCustomAttributes(GetType(NenabizetVBlesku), False).Length > 0 Then

                    Dim param = DirectCast(prop.GetCustomAttributes(GetType(PopisParametru), False), PopisParametru())

                    Dim val = prop.GetValue(ObjektProRychleOdkazy, Nothing)

                    If val IsNot Nothing Then
                        Dim url = ti.DejURL.Invoke(val)

                        ' Only the first PopisParametru attribute supplies the tooltip and
                        ' VyznamOffset.
                        If param.Length > 0 Then
                            url.AddToolTip(param(0).Popis)
                            url.VyznamOffset = param(0).VyznamOffset
                        End If
                        AddURL(url)

                    End If

                End If
            End If

        Next
    End Sub


    ''' <summary>
    ''' Returns the shared dispatcher from SetDispatcher; it is Nothing until that has been called.
    ''' </summary>
    Friend ReadOnly Property Dispatcher As Windows.Threading.Dispatcher
        Get
            Return mDispatcher
        End Get
    End Property


    ''' <summary>
    ''' Fixed order: "m" first, then "u", "z", "k", each placed after whichever of the earlier keys
    ''' exist, others appended. Example: with "m" and "z" present, a new "u" goes to index 1.
    ''' </summary>
    Private Sub AddResultSetCore(RS As clsResultSet)
        Try
            Try
                SyncLock mRSsKeyd
                    ' Adding a key that is already registered throws ArgumentException, which is
                    ' ignored so the existing set wins.
                    mRSsKeyd.Add(RS.Filtr, RS)
                    If RS.Filtr = "m" Then
                        ResultSets.Insert(0, RS)
                    ElseIf RS.Filtr = "u" Then
                        Dim pocet As Integer = 0
                        If mRSsKeyd.ContainsKey("m") Then pocet += 1

                        ResultSets.Insert(pocet, RS)
                    ElseIf RS.Filtr = "z" Then
                        Dim pocet As Integer = 0
                        If mRSsKeyd.ContainsKey("m") Then pocet += 1
                        If mRSsKeyd.ContainsKey("u") Then pocet += 1

                        ResultSets.Insert(pocet, RS)
                    ElseIf RS.Filtr = "k" Then
                        Dim pocet As Integer = 0
                        If mRSsKeyd.ContainsKey("m") Then pocet += 1
                        If mRSsKeyd.ContainsKey("u") Then pocet += 1
                        If mRSsKeyd.ContainsKey("z") Then pocet += 1

                        ResultSets.Insert(pocet, RS)
                    Else
                        ResultSets.Add(RS)
                    End If
                End SyncLock

            Catch ex As ArgumentException

            End Try
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try

    End Sub

    Private Sub ProcessResultsAsColCore(Col As Collection, RS As clsResultSet)
        Try

            ' The total is taken from the collection before the items are replaced.
            RS.CelkovyPocet = Col.Count
            RS.Results.Clear()
            For Each testovana In Col
                RS.Results.Add(testovana)
            Next

        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try

    End Sub


    Private Sub RemoveResultSetCore(RS As clsResultSet)
        Try
            ResultSets.Remove(RS)
            VymazHighLightedResult()
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Drops entries that are null, dead, or registered more than 20 s ago by the file time in
    ''' their name, then clears SearchInProgress if none remain.
    ''' </summary>
    Private Sub mSecurityTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles mSecurityTimer.Elapsed
        Try
            mSecurityTimer.Stop()
            Dim mindate = Now.AddSeconds(-20).ToFileTimeUtc
            Dim pocet As Integer = 0

            SyncLock mSearchThreadsLock
                ' AndAlso binds tighter than OrElse: a thread goes when it is old by its name, or
                ' when it is no longer alive.
                mSearchThreads.RemoveWhere(Function(x) x Is Nothing OrElse (IsNumeric(x.Name) AndAlso CLng(x.Name) < mindate OrElse Not x.IsAlive))
                If JsouVSearchThreadsPotvory() Then
                    Dim pole = mSearchThreads.Where(Function(x) x IsNot Nothing AndAlso x.IsAlive).ToArray
                    mSearchThreads.Clear()
                    For Each tr In pole
                        mSearchThreads.Add(tr)
                    Next

                End If
                pocet = mSearchThreads.Count
                If pocet = 0 Then mSearchInProgress = False
            End SyncLock
            If pocet = 0 Then
                OnPropertyChanged("SearchInProgress")
            ElseIf pocet <= 2 Then
                mSecurityTimer.Start()
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when the set still holds null or finished threads, which triggers a rebuild keeping
    ''' only live ones.
    ''' </summary>
    Private Function JsouVSearchThreadsPotvory() As Boolean
        Return (mSearchThreads.Where(Function(x) x IsNot Nothing AndAlso x.IsAlive).Count < mSearchThreads.Count)
    End Function
End Class
