' Keeps one process-wide cache per item type: a shared DataTable holding the full rows, and a
' dictionary holding exactly one object per key. Each collection instance owns only a small table
' of keys (column 0, plus Zmeneno when the type has it). Reads go from ItemAt or the default
' property to GetItem, which looks in the dictionary, then the shared table, then the database,
' before it builds and caches the object. A timer, or background threads started by
' InitSharedDataTable, refresh the shared table through UpdateSharedTable and MergeWithShared.
' Shared members of a generic class exist once per constructed type, so every ItemType/IndexType
' pair has its own cache, timer and shared table.
Imports System.Collections.Specialized
Imports System.Text

''' <summary>
''' Všechny datové třídy, pro které chceme cachovat jejich prvky by měly být potomkem této třídy
''' </summary>
''' <remarks></remarks>
Public MustInherit Class TableBasedCollection(Of ItemType As {New, DataRowBasedObject}, IndexType)
    Inherits clsPropertyChangedBase
    Implements INotifyCollectionChanged
    Implements System.Collections.Generic.IEnumerable(Of ItemType)
    Implements TableBasedCollection(Of ItemType, IndexType).IHasItemAt
    Implements System.Collections.IList
    Implements TableBasedCollection(Of ItemType, IndexType).IHasDataTable

    ''' <summary>
    ''' Per-instance key table. Column 0 is the key and serves as primary key. WithEvents lets its
    ''' RowChanged, RowDeleted and TableCleared handlers turn table edits into CollectionChanged
    ''' notifications.
    ''' </summary>
    Private WithEvents mDataTable As DataTable = Nothing

    'kolekce Unikátní = všechny instance jsou samostatné a ukládají se sem při vytvoření.
    Private Shared ReadOnly mCol As New Dictionary(Of IndexType, ItemType)

    'tabulka bude také jediná jedna pro vsechny. Každá kolekce si z ní udělá jen kopii.
    Private Shared mSharedDataTableSync As New Object
    ''' <summary>
    ''' Full rows for every loaded item. Column 0 is the primary key. Access goes through
    ''' mSharedDataTableSync, and its RowChanged handler raises ItemChanged for objects already
    ''' cached.
    ''' </summary>
    Private Shared WithEvents mSharedDataTable As DataTable = Nothing

    'aby se neprováděla inicializace dvakráte najednou z různých threadů
    Private Shared ReadOnly mInitMutex As New Threading.Mutex

    'timer periodického stahování novinek
    Private Shared WithEvents mUpdateTimer As New System.Timers.Timer With {.Enabled = False, .Interval = DataRowBasedObject.IntervalNacitaniKolekci}

    ''' <summary>
    ''' Filled lazily by GetLoadParams from a throwaway ItemType instance and reused after that.
    ''' </summary>
    Private Shared mLoadParams As DataRowBasedObject.LoadParams = Nothing

    ''' <summary>
    ''' Factory that InitSharedDataTable calls once to build the shared table. It is Protected
    ''' Shared, so a subclass can replace the default before the first access.
    ''' </summary>
    Protected Shared mSharedTableInitializator As Func(Of DataTable) = AddressOf DefaultSharedTableInitializator

    ''' <summary>
    ''' Shared events belong to the constructed type, so listeners receive changes from every
    ''' collection of this item type, not from one instance.
    ''' </summary>
    Public Shared Event ItemChanged(ByVal sender As Object, ByVal e As TableBasedCollectionItemChangedEventArgs)
    Public Shared Event NewItem(ByVal sender As Object, ByVal e As TableBasedCollectionNewItemEventArgs)

    ''' <summary>
    ''' Lets the merge code, which receives this as a delegate in MergeWithShared, raise the shared
    ''' event from outside the class.
    ''' </summary>
    Public Shared Sub OnItemChanged(ByVal sender As Object, ByVal e As TableBasedCollectionItemChangedEventArgs)
        RaiseEvent ItemChanged(sender, e)
    End Sub

    Public Shared Sub OnNewItem(ByVal e As TableBasedCollectionNewItemEventArgs)
        RaiseEvent NewItem(Nothing, e)
    End Sub

    ''' <summary>
    ''' Joins column names for use in SQL. For columns ID, Nazev and Zmeneno it returns
    ''' "Nazev,Zmeneno". Reading SharedDataTable first initializes the shared table if needed.
    ''' </summary>
    Public Shared Function DejNazvySloupcuBezID() As String
        Dim vrat As New System.Collections.Generic.List(Of String)
        For Each col As DataColumn In SharedDataTable.Columns
            If col.ColumnName <> "ID" Then
                vrat.Add(col.ColumnName)
            End If
        Next
        Return Strings.Join(vrat.ToArray, ",")
    End Function

    Public Event CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Implements System.Collections.Specialized.INotifyCollectionChanged.CollectionChanged

    ''' <summary>
    ''' Delivers to each subscriber separately. WPF objects owned by another thread get the call
    ''' posted to their dispatcher at DataBind priority, which returns before the handler runs.
    ''' Every other handler runs synchronously on the calling thread.
    ''' </summary>
    Protected Overridable Sub OnCollectionChanged(ByVal e As NotifyCollectionChangedEventArgs)
        Try
            If mDontFireCollectionChanged Then
                Exit Sub
            End If
            ' CollectionChangedEvent is the hidden delegate field VB generates for the event.
            ' Copying it to a local avoids a race with handlers unsubscribing.
            Dim handler As NotifyCollectionChangedEventHandler = CollectionChangedEvent
            If handler Is Nothing Then
                Return
            End If
            Dim InvocationList() As [Delegate] = handler.GetInvocationList()
            For Each Item As NotifyCollectionChangedEventHandler In InvocationList
                ' Only targets derived from DispatcherObject can be marshalled. Plain objects and
                ' static handlers have no dispatcher and are called directly.
                Dim dispatcherObject As System.Windows.Threading.DispatcherObject = TryCast(Item.Target, System.Windows.Threading.DispatcherObject)
                If dispatcherObject IsNot Nothing AndAlso Not dispatcherObject.CheckAccess() Then
                    dispatcherObject.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.DataBind, Item, Me, e)
                Else

                    Item.Invoke(Me, e)
                End If
            Next
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Hook for derived classes. NewBase runs it before the shared table is initialized, and only
    ''' when construction received a non-null table.
    ''' </summary>
    Protected Overridable Sub JustCreated() ' Protected - Friend? Potomek je v jiném namespace

    End Sub

    ''' <summary>
    ''' Exposes the key table so Add(IHasDataTable) on another collection can copy its keys.
    ''' </summary>
    Private ReadOnly Property IHasDataTable_DataTable() As DataTable Implements TableBasedCollection(Of ItemType, IndexType).IHasDataTable.DataTable
        Get
            Return mDataTable
        End Get
    End Property

    ''' <summary>
    ''' Lazy and shared by all instances of this constructed type. The ItemType instance exists only
    ''' to ask it for its parameters.
    ''' </summary>
    Friend Shared Function GetLoadParams() As DataRowBasedObject.LoadParams
        Try
            If Not mLoadParams.HasValue Then
                Dim it As New ItemType
                mLoadParams = it.GetLoadParams()
            End If
            Return mLoadParams
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Public Shared Function LoadCommandForAllMembers() As String
        Return GetLoadParams().LoadCommandForAllMembers
    End Function

    ''' <summary>
    ''' Every read first makes sure the shared table exists, so callers never see it uninitialized
    ''' unless the initializator returned Nothing.
    ''' </summary>
    Protected Shared ReadOnly Property SharedDataTable() As DataTable
        Get
            Try
                InitSharedDataTable()
                Return mSharedDataTable
            Catch ex As Exception
                clsLogError.LogError(ex)
                Throw
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The query the collection was built from. Only New(Where) sets it, and UpdateMe reruns it. An
    ''' empty value means the collection cannot be refreshed from the database.
    ''' </summary>
    Private ReadOnly mWhere As String = ""

    ''' <summary>
    ''' When True, table events and OnCollectionChanged are swallowed. Prizpusob uses this so a
    ''' whole rebuild produces a single Reset.
    ''' </summary>
    Private mDontFireCollectionChanged As Boolean = False

    ''' <summary>
    ''' Common constructor path. A Nothing table leaves the instance without data. Otherwise it
    ''' makes sure the shared cache exists, gives the key table a primary key, and reconciles the
    ''' shared rows with the timestamps just read.
    ''' </summary>
    Private Sub NewBase(ByVal Data As DataTable)
        If Data Is Nothing Then
            'data ještě nejsou připravena
        Else
            JustCreated()
            InitSharedDataTable()
            mDataTable = Data
            ' Find in Remove and UpdateMe, and Merge in the Add overloads, need a primary key. The
            ' first column is assumed to be the key.
            If mDataTable.PrimaryKey Is Nothing OrElse mDataTable.PrimaryKey.Length = 0 Then
                mDataTable.PrimaryKey = New DataColumn() {mDataTable.Columns(0)}
            End If
            Dim p As DataRowBasedObject.LoadParams = GetLoadParams()
            If p.HasColumnZmeneno Then
                'obnovme konstantní kolekci o data z DT
                AktualizujSdilenouPodleDT(Data)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tento konstruktor se volá z GetItem pro naplnění kolekcí (Allmembers, SharedWith....). Na rozdíl od ostatních se 
    ''' očekává plná načtení i položek, které obsahuje i sloupec zmeneno, nemají jej připraven.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Data As DataTable)
        ' Takes over the given table as the key list, without copying it.
        NewBase(Data)
    End Sub

    ''' <summary>
    ''' Brings the shared table up to date with rows described by DT. A DT with the same column
    ''' names and types as the shared table is merged directly. Otherwise only rows missing from the
    ''' shared table, or with a newer Zmeneno, are fetched again in full by ID.
    ''' </summary>
    Private Sub AktualizujSdilenouPodleDT(ByVal DT As DataTable)
        If DT Is Nothing Then
            Exit Sub
        End If
        ' Counts must match first. Then each DT column needs a shared column with the same name
        ' and type, and the first mismatch ends the check as inconsistent.
        If SharedDataTable IsNot Nothing AndAlso DT.Columns.Count = SharedDataTable.Columns.Count Then
            Dim DTJeKonzistentni As Boolean
            For Each colDT As DataColumn In DT.Columns
                DTJeKonzistentni = False
                For Each colShared As DataColumn In SharedDataTable.Columns
                    If colDT.ColumnName = colShared.ColumnName And colDT.DataType = colShared.DataType Then
                        DTJeKonzistentni = True
                        Exit For
                    End If
                Next
                If DTJeKonzistentni = False Then
                    Exit For
                End If
            Next
            If DTJeKonzistentni Then
                'data z dt mergujeme
                UpdateSharedTable(DT)
                Exit Sub
            End If
        End If
        'při jakékoliv odchylce mergujeme jen ty řádky, pro které to má smysl
        Dim DuplikatuDT As DataTable = DT.Clone
        ' Iterates a copy, so ImportRow into the clone never touches the rows being enumerated.
        ' Example: shared row 7 has Zmeneno 10:00 and DT row 7 has 10:05, so row 7 is fetched
        ' again. An equal time skips it.
        For Each rr As DataRow In DT.Copy.Rows
            Dim rrshared As DataRow = SharedDataTable.Rows.Find(rr("ID"))
            If rrshared Is Nothing OrElse rrshared("Zmeneno") < rr("Zmeneno") Then
                DuplikatuDT.ImportRow(rr)
            End If
        Next
        If DuplikatuDT.Rows.Count > 0 Then
            UpdateSharedTableByIDs(DuplikatuDT)
        End If
    End Sub

    ''' <summary>
    ''' Runs a query for the keys and keeps it for UpdateMe. The constructed query returns ID and,
    ''' when available, Zmeneno, so AktualizujSdilenouPodleDT can decide which shared rows are
    ''' stale.
    ''' </summary>
    Public Sub New(ByVal Where As String)
        Dim TempPrikaz As String
        Dim Params As DataRowBasedObject.LoadParams
        Params = GetLoadParams()
        ' The test is case-sensitive and does no trimming. Only text beginning exactly with
        ' "SELECT" is taken as a complete command.
        If Where.StartsWith("SELECT") Then
            TempPrikaz = Where
        Else
            ' With Where "Aktivni=1", table T and a Zmeneno column this gives "SELECT ID ,Zmeneno
            ' FROM T WHERE Aktivni=1".
            TempPrikaz = "SELECT ID " & IIf(Params.HasColumnZmeneno, ",Zmeneno", "") & " FROM " & Params.TableName & " WHERE " & Where
        End If
        Dim DT As DataTable = clsSQLDatabase.GetDatabase(Params.ConnectionName).SQL(TempPrikaz)
        mWhere = TempPrikaz
        NewBase(DT)
        If Params.HasColumnZmeneno Then
            'obnovme konstantní kolekci o data z DT
            AktualizujSdilenouPodleDT(DT)
        End If
    End Sub

    ''' <summary>
    ''' Builds an empty collection whose key table has the same columns a query-based one would
    ''' have. Items are added later through Add.
    ''' </summary>
    Public Sub New()
        Dim DT As New DataTable()
        DT.Columns.Add("ID", GetType(IndexType))
        If GetLoadParams.HasColumnZmeneno Then
            DT.Columns.Add("Zmeneno", GetType(Date))
        End If
        NewBase(DT)
    End Sub

    ''' <summary>
    ''' Positions follow DefaultView order, the same order IndexOf uses. An index at or past Count
    ''' yields Nothing. The object comes from GetItem, so the same key gives the same instance in
    ''' every collection.
    ''' </summary>
    Public Overridable Function ItemAt(ByVal Index As Integer) As ItemType Implements TableBasedCollection(Of ItemType, IndexType).IHasItemAt.ItemAt
        Dim vrat As ItemType = Nothing
        SyncLock mDataTable
            If Index < mDataTable.Rows.Count Then
                Dim DR As DataRow = mDataTable.DefaultView(Index).Row
                ' Column 0 of the key row holds the key. The assignment converts it to IndexType.
                Dim key As IndexType = DR.Item(0)
                vrat = GetItem(key)
            End If
        End SyncLock
        Return vrat
    End Function

    ''' <summary>
    ''' Returns only objects already built and never queries the database. MergeWithShared hands it
    ''' to the merge, so merging does not create new objects.
    ''' </summary>
    Public Shared Function GetItemIfInitialized(ByVal Key As IndexType) As ItemType
        If Key Is Nothing Then
            Return Nothing
        End If
        SyncLock mCol
            If mCol.ContainsKey(Key) Then Return mCol(Key)
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a key in stages: the object cache, then the shared table, then the database. Only a
    ''' row that really exists becomes an object, and the instance stored in mCol is the one
    ''' returned, even when another thread built it first.
    ''' </summary>
    Public Shared Function GetItem(ByVal Key As IndexType) As ItemType
        If mSharedDataTable Is Nothing Then
            InitSharedDataTable()
        End If
        If Key Is Nothing Then
            Return Nothing
        End If
        ' The cache is read under the lock. A concurrent insert is settled by the
        ' ArgumentException catch below.
        SyncLock mCol
            If mCol.ContainsKey(Key) Then
                Return mCol.Item(Key)
            End If
        End SyncLock
        Dim dr As DataRow
        SyncLock mSharedDataTableSync
            Try
                ' Rows.Find throws MissingPrimaryKeyException when the key was dropped. The
                ' handler restores column 0 as key and tries again.
                dr = mSharedDataTable.Rows.Find(Key)
            Catch Exc As MissingPrimaryKeyException
                'někdo v Initu smaže primární klíč, tak jej nastavíme
                If mSharedDataTable.PrimaryKey Is Nothing OrElse mSharedDataTable.PrimaryKey.Count = 0 Then
                    mSharedDataTable.PrimaryKey = New DataColumn() {mSharedDataTable.Columns(0)}
                End If
                dr = mSharedDataTable.Rows.Find(Key)
            End Try
        End SyncLock
        If dr Is Nothing Then
            'zkusme načíst
            Dim SingleItem As DataTable = Nothing

            Dim LoadParams As DataRowBasedObject.LoadParams = GetLoadParams()
            ' Under LargeLoadInAdvance the background full load is expected to bring every row, so
            ' no single-row query is made. The empty clone only gives
            ' CreateRowForUnknownItemMethod a table with the right columns.
            If LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance Then
                SingleItem = mSharedDataTable.Clone
            Else
                SingleItem = DejAktualniZaznam(Key)
            End If

            If SingleItem.Rows.Count = 0 Then
                'nic nenačteno
                LoadParams = GetLoadParams()
                ' When nothing was loaded and the type has a creation method, that method may add
                ' a row for the key to SingleItem. Without one the key stays unknown and GetItem
                ' returns Nothing.
                If LoadParams.CreateRowForUnknownItemMethod IsNot Nothing Then
                    'smí se položka vytvořit pokud chybí
                    SyncLock mSharedDataTableSync
                        LoadParams = GetLoadParams()
                        LoadParams.CreateRowForUnknownItemMethod.Invoke(SingleItem, Key)
                    End SyncLock
                End If
            End If

            ' The merge matches rows by key, so the loaded table needs column 0 as its primary
            ' key.
            SingleItem.PrimaryKey = New DataColumn() {SingleItem.Columns(0)}
            MergeWithShared(SingleItem, True)
        End If
        ' Searches again, because the merge may just have added the row.
        SyncLock mSharedDataTableSync
            dr = mSharedDataTable.Rows.Find(Key)
        End SyncLock
        If Not dr Is Nothing Then
            Dim vrat As New ItemType
            vrat.SetRow(dr)
            SyncLock mCol
                Try
                    ' A key another thread added in the meantime throws ArgumentException. It is
                    ' ignored, and the lookup below returns the other thread's instance.
                    mCol.Add(Key, vrat)
                Catch ex As ArgumentException

                End Try
            End SyncLock
        End If
        SyncLock mCol
            If mCol.ContainsKey(Key) Then
                Return mCol.Item(Key)
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' The new row is created from the shared table's schema but is not added to it. The item stays
    ''' outside the cache and outside mCol.
    ''' </summary>
    Public Shared Function GetNewItem() As ItemType
        Dim dr As DataRow

        If SharedDataTable Is Nothing Then
            'ještě není inicializovaný shared table, neexistuje žádný sloupec. Nelze vytvořit položku
            Return Nothing
        End If

        SyncLock mSharedDataTableSync
            dr = SharedDataTable.NewRow
        End SyncLock
        Dim vrat As New ItemType
        vrat.SetRow(dr)
        ' OnNewItem runs after SetRow, so default values can be written into the row the object
        ' already holds.
        vrat.OnNewItem() 'uz není třeba z OnNewItem volat SetRow, již se volá.
        Return vrat
    End Function

    ''' <summary>
    ''' Zapíše do clsTypeInfo typu položek, jak se položka najde (DejItem: text klíče, prázdný text
    ''' dá Nothing), vytvoří (DejNewItem), její tabulku a adresu okna položky v modulu DLL (DejURL).
    ''' </summary>
    Public Shared Sub RegistrujTypeInfo(ByVal DLL As String)
        Dim Info As clsTypeInfo = clsTypeInfo.GetTypeInfo(GetType(ItemType))
        Info.DejItem = AddressOf DejItemDleTextuKlice
        Info.DejNewItem = AddressOf GetNewItem
        ' The URL carries the item's ID, so every object passed to DejURL must implement IID.
        Info.DejURL = Function(Polozka As Object) clsISKAMURL.AddURL(DLL, Info.NazevObjektuProUrl).AddValue("ID", CType(Polozka, IID).ID.ToString)
        ' Parametry načítání mohou záviset na přihlášeném uživateli nebo terminálu, proto až nakonec.
        Info.NazevTabulky = GetLoadParams().TableName
    End Sub

    ''' <summary>
    ''' Empty or null text gives Nothing. Other text goes through the IndexType converter with
    ''' invariant culture, so "42" becomes Integer 42 and a Guid string becomes a Guid, then GetItem
    ''' resolves it.
    ''' </summary>
    Private Shared Function DejItemDleTextuKlice(ByVal Klic As String) As Object
        If String.IsNullOrEmpty(Klic) Then Return Nothing
        Return GetItem(CType(ComponentModel.TypeDescriptor.GetConverter(GetType(IndexType)).ConvertFromInvariantString(Klic), IndexType))
    End Function

    Public Shared ReadOnly Property GetItemType() As Type
        Get
            Return GetType(ItemType)
        End Get
    End Property

    ''' <summary>
    ''' Uses a DataTable filter expression rather than Find, so it works without a primary key. Zero
    ''' matches or more than one match both give Nothing.
    ''' </summary>
    Protected Overridable Function GetDataRowIfExists(ByVal Key As IndexType) As DataRow
        ' The key is written as quoted text, for example [ID]='42'. The expression engine converts
        ' it to the column type when comparing.
        Dim k() As DataRow = mDataTable.Select("[" & mDataTable.Columns(0).ColumnName & "]='" & Key.ToString & "'", "")

        If k.Length = 1 Then
            Return k(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only the ID of the given item is used. The stored object stays the cached one.
    ''' </summary>
    Public Function Add(ByVal Item2 As ItemType) As ItemType
        Return Add(Item2.ID)
    End Function

    ''' <summary>
    ''' Adding a key the collection already holds returns the existing object and changes nothing.
    ''' </summary>
    Public Function Add(ByVal Key As IndexType) As ItemType
        Dim it As ItemType = Me(Key)
        If it IsNot Nothing Then
            'taková již existuje
            Return it
        End If
        ' Builds the row in a clone so its schema matches. ImportRow then copies it into the key
        ' table, and Zmeneno stays DBNull.
        Dim dt2 As DataTable = mDataTable.Clone
        Dim dr As DataRow = dt2.NewRow
        dr.Item(0) = Key
        dt2.Rows.Add(dr)
        ' ImportRow also fires RowChanged Add, which starts the delayed Reset, in addition to the
        ' Add notification raised below.
        mDataTable.ImportRow(dr)
        it = Me(Key)
        ' The item comes from the default property, so it is Nothing when GetItem cannot find the
        ' key in the shared table or the database.
        Dim e = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, it)
        OnCollectionChanged(e)
        Return it
    End Function
    ''' <summary>
    ''' Copies only the key column of the other collection. Merge joins on the primary key, so keys
    ''' already present are not duplicated. One Reset is raised for the whole batch.
    ''' </summary>
    Public Sub Add(ByVal Collection As IHasDataTable)
        Dim dt2 As DataTable = Collection.DataTable
        Dim dt3 As DataTable = mDataTable.Clone

        For Each dr As DataRow In dt2.Rows
            Dim dr3 As DataRow = dt3.NewRow
            dr3.Item(0) = dr.Item(0)
            dt3.Rows.Add(dr3)
        Next
        ' Merge into a keyed table updates rows with matching keys in place and appends the rest.
        mDataTable.Merge(dt3)
        Dim e = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset)
        OnCollectionChanged(e)
    End Sub
    ''' <summary>
    ''' Same as the IHasDataTable overload, but the keys are taken from the items' IDs.
    ''' </summary>
    Public Sub Add(ByVal Items As IEnumerable(Of ItemType))
        Dim dt3 As DataTable = mDataTable.Clone

        For Each Item2 As ItemType In Items
            Dim dr3 As DataRow = dt3.NewRow
            dr3.Item(0) = Item2.ID
            dt3.Rows.Add(dr3)
        Next
        mDataTable.Merge(dt3)
        Dim e = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset)
        OnCollectionChanged(e)
    End Sub
    ''' <summary>
    ''' Looks the row up by primary key. The RowDeleted handler then schedules the delayed Reset,
    ''' because no event is raised here.
    ''' </summary>
    Public Sub Remove(ByVal Item2 As ItemType)
        mDataTable.Rows.Remove(mDataTable.Rows.Find(Item2.ID))
    End Sub

    ''' <summary>
    ''' Makes the collection hold exactly the given items. Example: current {1,2} and Items {2,1}
    ''' have the same count and full overlap, so it returns at once. Items {1,3} cause a full
    ''' rebuild.
    ''' </summary>
    Public Sub Prizpusob(ByVal Items As IEnumerable(Of ItemType))
        ' A count mismatch goes straight to the rebuild. With equal counts, the rebuild happens
        ' only if some current item is missing from Items.
        If Items.Count = Me.Count Then
            Dim nutno As Boolean = False
            For Each item2 As ItemType In Me
                If Not Items.Contains(item2) Then
                    nutno = True
                    Exit For
                End If
            Next
            If Not nutno Then
                Exit Sub
            End If
        End If
        Dim dt3 As DataTable = mDataTable.Clone
        For Each Item2 As ItemType In Items
            Dim dr3 As DataRow = dt3.NewRow
            dr3.Item(0) = Item2.ID
            dt3.Rows.Add(dr3)
        Next
        'nevyhozuje se rozpoznání změny v kolekci
        mDontFireCollectionChanged = True
        ' Clear and Merge run with notifications suppressed, so neither TableCleared nor the
        ' RowChanged Add events fire for the intermediate states.
        mDataTable.Clear()
        mDataTable.Merge(dt3)

        Dim e = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset)
        ' The flag is reset before raising, otherwise the final Reset would be swallowed too.
        mDontFireCollectionChanged = False
        OnCollectionChanged(e)
    End Sub

    Public Function Contains(ByVal Item2 As ItemType) As Boolean
        ' An item whose ID is still DBNull, such as a fresh one from GetNewItem, is never reported
        ' as contained.
        If IsDBNull(Item2.ID) Then
            Return False
        End If
        Dim k As IndexType = Item2.ID
        Return Not GetDataRowIfExists(k) Is Nothing
    End Function

    ''' <summary>
    ''' Returns the position in DefaultView order, matching ItemAt, or -1 when the key is absent. It
    ''' scans linearly and compares row references.
    ''' </summary>
    Public Overridable Function IndexOf(ByVal Item2 As ItemType) As Integer
        Dim k As IndexType = Item2.ID 'může to být Guid, nemůžu jen Item2.ID otypovat na IndexType
        Dim dr As DataRow = GetDataRowIfExists(k)
        If dr Is Nothing Then
            Return -1
        End If
        For i As Integer = 0 To mDataTable.DefaultView.Count - 1
            If mDataTable.DefaultView.Item(i).Row Is dr Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Overridable Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ItemType) Implements System.Collections.Generic.IEnumerable(Of ItemType).GetEnumerator
        Return New TableBasedEnumerator(Me)
    End Function

    Public Overridable Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New TableBasedEnumerator(Me)
    End Function

    ''' <summary>
    ''' Answers only for keys this collection holds, even if the item exists in the shared cache.
    ''' Held keys resolve to the shared instance through GetItem.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Key As IndexType) As ItemType
        Get
            Dim dr As DataRow = GetDataRowIfExists(Key)
            If dr Is Nothing Then
                Return Nothing
            Else
                Return GetItem(Key)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stores the object cache in the shared table's ExtendedProperties under "Col", so code that
    ''' only has the DataTable can reach the cached objects.
    ''' </summary>
    Private Shared Sub LinkToCollection()
        If mSharedDataTable IsNot Nothing Then
            mSharedDataTable.ExtendedProperties("Col") = mCol
        End If
    End Sub

    ''' <summary>
    ''' Appends " AND key=value" to the load-all command, so that command must end in a WHERE clause
    ''' that can be extended.
    ''' </summary>
    Private Shared Function DejAktualniZaznam(ByVal Key As IndexType) As DataTable
        Return clsSQLDatabase.GetDatabase(GetLoadParams().ConnectionName).SQL(GetLoadParams().LoadCommandForAllMembers & " AND " & GetLoadParams().PrimaryKeyNameForQuery & "=" & clsSQLDatabase.NotNull(Key))
    End Function

    ''' <summary>
    ''' Runs once, from InitSharedDataTable, to fill the shared table according to the type's load
    ''' strategy. Some strategies start the update timer or the background full load here.
    ''' </summary>
    Private Shared Function DefaultSharedTableInitializator() As DataTable
        Dim DT As DataTable = Nothing
        Dim params As DataRowBasedObject.LoadParams = GetLoadParams()

        ' An on-demand or in-advance type without an initial-load command falls back to
        ' LargeLoadInAdvance, because both of those strategies rely on that command.
        Select Case params.SharedCollectionLoadType
            Case DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance, DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
                If params.LoadCommandForInitialLoad = "" Then
                    params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
                End If
        End Select

        Select Case params.SharedCollectionLoadType
            Case DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
                ' Small tables are read whole with a timestamp, and the timer then fetches only
                ' newer rows.
                DT = SQL(params.LoadCommandForAllMembers, New clsSQLDatabase.QueryParams With {.AddTimeStamp = True})
                mUpdateTimer.Start()
            Case DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
                If params.LoadCommandForInitialLoad = "" Then
                    ' " AND 0=1" returns the schema with no rows. LoadAllData fills the table
                    ' later on a background thread.
                    DT = SQL(params.LoadCommandForAllMembers & " AND 0=1", Nothing)
                Else
                    DT = SQL(params.LoadCommandForInitialLoad, Nothing)
                End If
                clsLogError.RunAsLoggedBackgroundThread(AddressOf LoadAllData)
            Case DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
                DT = SQL(params.LoadCommandForInitialLoad, New clsSQLDatabase.QueryParams With {.AddTimeStamp = True})
                mUpdateTimer.Start()
            Case DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded
                DT = SQL(params.LoadCommandForAllMembers, New clsSQLDatabase.QueryParams With {.AddTimeStamp = True})
                mUpdateTimer.Start()
            Case DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
                DT = SQL(params.LoadCommandForAllMembers, New clsSQLDatabase.QueryParams With {.AddTimeStamp = False})
                ' 300000 ms is five minutes. The Elapsed handler resets the interval to the
                ' default for every type other than SmallStatic, so this value holds only until
                ' the first tick.
                mUpdateTimer.Interval = 300000
                mUpdateTimer.Start()
            Case DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
                ' Only the schema and a timestamp are loaded, and no timer is started. Rows arrive
                ' one at a time through GetItem.
                DT = SQL(params.LoadCommandForAllMembers & " AND 0=1", New clsSQLDatabase.QueryParams With {.AddTimeStamp = True})
        End Select
        Return DT
    End Function

    ''' <summary>
    ''' Builds the shared table once per constructed type. The check runs under the lock, so
    ''' concurrent first callers wait and then find the table ready.
    ''' </summary>
    Public Shared Sub InitSharedDataTable()
        SyncLock mSharedDataTableSync 'musí lockovat někdo byl přednější a tak prosím počkat
            If mSharedDataTable Is Nothing Then
                ' Goes through the replaceable delegate, so a subclass can supply the table. A
                ' Nothing result leaves the table uninitialized, and the next call will try again.
                mSharedDataTable = mSharedTableInitializator()
                If mSharedDataTable IsNot Nothing Then
                    SyncLock mSharedDataTableSync
                        If mSharedDataTable.PrimaryKey Is Nothing OrElse mSharedDataTable.PrimaryKey.Length = 0 Then
                            mSharedDataTable.PrimaryKey = New DataColumn() {mSharedDataTable.Columns(0)}
                        End If
                    End SyncLock
                    LinkToCollection()
                End If

                ' The same fallback as in the initializator: an empty initial-load command turns
                ' the two large strategies into LargeLoadInAdvance before the strategy is used
                ' below.
                Dim params As DataRowBasedObject.LoadParams = GetLoadParams()
                Select Case params.SharedCollectionLoadType
                    Case DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance, DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
                        If params.LoadCommandForInitialLoad = "" Then
                            params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
                        End If
                End Select

                ' Sets refreshing in motion according to the strategy: the timer, a background
                ' full load, or nothing for the two no-update types.
                Select Case params.SharedCollectionLoadType
                    Case DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic, DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible, DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded
                        mUpdateTimer.Start()
                    Case DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
                        clsLogError.RunAsLoggedBackgroundThread(AddressOf LoadAllData)
                    Case DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
                    Case DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
                        'updates jsou zakazane
                End Select
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the shared table with one supplied by the caller and makes column 0 its primary key
    ''' if none is set.
    ''' </summary>
    Public Shared Sub SetSharedTable(ByVal SharedTable As DataTable)
        mSharedDataTable = SharedTable
        If mSharedDataTable.PrimaryKey Is Nothing OrElse mSharedDataTable.PrimaryKey.Length = 0 Then
            mSharedDataTable.PrimaryKey = New DataColumn() {mSharedDataTable.Columns(0)}
        End If
    End Sub

    ''' <summary>
    ''' Makes this instance show the whole shared table. Because mDataTable is WithEvents, the
    ''' instance's CollectionChanged handlers now react to changes in the shared table.
    ''' </summary>
    Protected Sub InitMeToStatic()
        mDataTable = mSharedDataTable
    End Sub

    ''' <summary>
    ''' Background full load for LargeLoadInAdvance. Only after it finishes is the periodic timer
    ''' started.
    ''' </summary>
    Private Shared Sub LoadAllData()
        System.Threading.Thread.Sleep(10000) 'aby proběhl update z timeru mUpdateTimer
        UpdateSharedTable()
        mUpdateTimer.Start()
    End Sub

    ''' <summary>
    ''' Row filters registered per DataView. UpdateSharedTable() ORs them together so periodic
    ''' updates fetch only rows some view still needs.
    ''' </summary>
    Private Shared ReadOnly mFiltrCol As New Dictionary(Of DataView, String)

    ''' <summary>
    ''' Registering a new view starts the timer. Registering the same DataView a second time is
    ''' ignored.
    ''' </summary>
    Protected Shared Sub RegisterFilter(ByVal Key As DataView, ByVal Filtr As String)
        SyncLock mFiltrCol
            If Not mFiltrCol.ContainsKey(Key) Then
                mFiltrCol.Add(Key, Filtr)
                mUpdateTimer.Start()
            End If
        End SyncLock
    End Sub

    Protected Shared Sub UnRegisterFilter(ByVal Key As DataView)
        SyncLock mFiltrCol
            mFiltrCol.Remove(Key)
            ' For LargeLoadWhenNeeded, the last view to unregister stops the timer, since no
            ' filter is left to refresh.
            If mFiltrCol.Count = 0 And GetLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded Then
                mUpdateTimer.Stop()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Counts all rows of the key table, unaffected by any DefaultView filter.
    ''' </summary>
    Public Overridable ReadOnly Property Count() As Integer Implements TableBasedCollection(Of ItemType, IndexType).IHasItemAt.Count
        Get
            Return mDataTable.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Set while a delayed Reset is pending. Further row adds or deletes during that window do not
    ''' start another thread, so a burst of changes yields one notification.
    ''' </summary>
    Private mCollectionChangedDelayedThread As Threading.Thread = Nothing

    ''' <summary>
    ''' When True and the signaler reports offline, SQL reads from the "Local" connection instead of
    ''' the type's own.
    ''' </summary>
    Protected Shared LzeNacistZLokalni As Boolean = False

    ''' <summary>
    ''' Deletions are batched through OnCollectionChangedDelayed instead of notifying once per row.
    ''' </summary>
    Private Sub mDataTable_RowDeleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles mDataTable.RowDeleted
        Try
            If mDontFireCollectionChanged Then
                Exit Sub
            End If
            If mCollectionChangedDelayedThread Is Nothing Then
                mCollectionChangedDelayedThread = New Threading.Thread(AddressOf Me.OnCollectionChangedDelayed)
                mCollectionChangedDelayedThread.IsBackground = True
                mCollectionChangedDelayedThread.Start()
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Waits 100 ms so changes arriving together are covered by a single Reset.
    ''' </summary>
    Private Sub OnCollectionChangedDelayed()
        Try
            Threading.Thread.Sleep(100)
            ' Cleared before raising, so a change made during or after the notification schedules
            ' a new Reset.
            mCollectionChangedDelayedThread = Nothing
            Dim e = New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset)
            OnCollectionChanged(e)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only added rows are batched. Edits to existing key rows do not change membership and raise
    ''' nothing.
    ''' </summary>
    Private Sub mDataTable_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles mDataTable.RowChanged
        Try
            If e.Action = DataRowAction.Add Then
                If mDontFireCollectionChanged Then
                    Exit Sub
                End If
                If mCollectionChangedDelayedThread Is Nothing Then
                    mCollectionChangedDelayedThread = New Threading.Thread(AddressOf Me.OnCollectionChangedDelayed)
                    mCollectionChangedDelayedThread.IsBackground = True
                    mCollectionChangedDelayedThread.Start()
                End If
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing notifies immediately, because the collection is then empty anyway.
    ''' </summary>
    Private Sub mDataTable_TableCleared(ByVal sender As Object, ByVal e As System.Data.DataTableClearEventArgs) Handles mDataTable.TableCleared
        Try
            If mDontFireCollectionChanged Then
                Exit Sub
            End If
            OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every cache query. Offline with LzeNacistZLokalni set it uses the "Local" database, and
    ''' in every other case the type's configured connection.
    ''' </summary>
    Private Shared Function SQL(ByVal Command As String, ByVal Params As clsSQLDatabase.QueryParams) As DataTable
        Dim signaler As clsCommonSignaler = clsCommonSignaler.GetSignaler()
        If signaler.Offline Then
            If LzeNacistZLokalni Then
                Return clsSQLDatabase.GetDatabase("Local").SQL(Command, Params)
            Else
                Return clsSQLDatabase.GetDatabase(GetLoadParams.ConnectionName).SQL(Command, Params)
            End If
        Else
            Return clsSQLDatabase.GetDatabase(GetLoadParams.ConnectionName).SQL(Command, Params)
        End If
    End Function


    'Zjistí se připojení ConnectionName  databaze, provede se příkaz mWhere nad touto databázi. Kolekce v mDataTable
    'se obnoví přehráním tabulky vratené tímto příkazem.	,  přitom se zachová pořadí sloupců v tabulce DT původní. 
    'Neobsažené položky jsou smazány. Položky s nejspíš menším obsahem jsou dohrány. 
    'Následně se aktualizuje kolekce sdílená stejně, jako kdyby se nám vrátilo cokoli s timestamp. 
    Public Sub UpdateMe()
        ' Rows whose key no longer appears in the new result are removed by index. i advances only
        ' when a row is kept, because RemoveAt shifts the rows after it.
        If mWhere = "" Then
            'kolekce neobnovitelná
        Else
            Dim dt As DataTable = clsSQLDatabase.GetDatabase(GetLoadParams.ConnectionName).SQL(mWhere)
            dt.PrimaryKey = New DataColumn() {dt.Columns(0)}
            Dim i As Integer = 0
            While i < mDataTable.Rows.Count
                If dt.Rows.Find(mDataTable.Rows(i).Item(0)) Is Nothing Then
                    mDataTable.Rows.RemoveAt(i)
                Else
                    i += 1
                End If
            End While
            ' The merge adds new keys and updates existing ones by primary key. AcceptChanges then
            ' leaves the key rows unmarked.
            mDataTable.Merge(dt)
            mDataTable.AcceptChanges()
            ' The refreshed key table, including Zmeneno, decides which shared rows must be
            ' fetched again.
            AktualizujSdilenouPodleDT(mDataTable)
        End If

    End Sub

    ''' <summary>
    ''' Passes AddNew as False to the merge, while UpdateSharedTable passes True.
    ''' </summary>
    Public Shared Sub RefreshSharedTable(ByVal DT As DataTable)
        UpdateOrRefreshSharedTable(DT, False)
    End Sub


    Public Shared Sub UpdateSharedTable(ByVal DT As DataTable)

        UpdateOrRefreshSharedTable(DT, True)
    End Sub

    ''' <summary>
    ''' Takes DT into the shared cache. A table with the shared column count is merged directly, and
    ''' the latest TimeStamp property is carried over for incremental updates. Any other table is
    ''' used only to find the IDs worth fetching again in full.
    ''' </summary>
    Private Shared Sub UpdateOrRefreshSharedTable(ByVal DT As DataTable, ByVal AddNew As Boolean)
        If DT Is Nothing Then
            Exit Sub
        End If
        ' The merge matches rows by primary key, so a keyless input is keyed on its first column.
        If DT.PrimaryKey Is Nothing OrElse DT.PrimaryKey.Length = 0 Then
            DT.PrimaryKey = New DataColumn() {DT.Columns(0)}
        End If

        InitSharedDataTable()

        If DT.Columns.Count = mSharedDataTable.Columns.Count Then
            SyncLock mSharedDataTableSync
                If DT.Rows.Count > 0 Then
                    MergeWithShared(DT, AddNew)
                End If
                'Pokud je nějaký sloupec s timestamp pak zůstane. Při vstupu Load s WHERE bez timestamp se původní timestapm nezmění
                If DT.ExtendedProperties.ContainsKey("TimeStamp") Then
                    ' A load without a timestamp leaves the stored TimeStamp as it was, so the
                    ' next incremental update still starts from the last timestamped load.
                    If Not mSharedDataTable.ExtendedProperties.ContainsKey("TimeStamp") Then
                        mSharedDataTable.ExtendedProperties.Add("TimeStamp", DT.ExtendedProperties("TimeStamp"))
                    Else
                        mSharedDataTable.ExtendedProperties("TimeStamp") = DT.ExtendedProperties("TimeStamp")
                    End If
                End If
            End SyncLock
        Else
            'přidat pouze řádky, které mají smysl
            Dim DuplikatuDT As DataTable = DT.Clone
            ' A row is kept when the shared cache lacks it, when DT has no Zmeneno to compare, or
            ' when its Zmeneno is newer. OrElse ensures Zmeneno is read only when both tables have
            ' the column.
            For Each rr As DataRow In DT.Copy.Rows
                Dim rrshared As DataRow = SharedDataTable.Rows.Find(rr("ID"))
                If rrshared Is Nothing OrElse Not DuplikatuDT.Columns.Contains("Zmeneno") OrElse rrshared("Zmeneno") < rr("Zmeneno") Then
                    DuplikatuDT.ImportRow(rr)
                End If
            Next
            ' UpdateSharedTableByIDs reruns the load-all command, so its result has the shared
            ' layout and comes back here through the merging branch.
            If DuplikatuDT.Rows.Count > 0 Then
                UpdateSharedTableByIDs(DuplikatuDT)
            End If
        End If
    End Sub

    Public Shared Sub UpdateSharedTable(ByVal Filtr As String)
        ' The filter is parenthesised so any OR inside it cannot escape the AND with the base
        ' command.
        Dim s As String = GetLoadParams.LoadCommandForAllMembers & " AND (" & Filtr & ")"
        Dim DT As DataTable = SQL(s, New clsSQLDatabase.QueryParams)
        UpdateSharedTable(DT)
    End Sub

    ''' <summary>
    ''' As UpdateSharedTable(Filtr), with the filter's values sent as parameters (@Name).
    ''' </summary>
    Public Shared Sub UpdateSharedTable(ByVal Filtr As String, ByVal ParamArray Parametry() As clsSQLDatabase.DbTableType)
        ' Named parameters travel through QueryParams, so the filter text refers to values such as
        ' @Name instead of embedding them.
        UpdateSharedTable(SQL(GetLoadParams.LoadCommandForAllMembers & " AND (" & Filtr & ")", New clsSQLDatabase.QueryParams With {.Parametry = Parametry.ToList}))
    End Sub

    ''' <summary>
    ''' Periodic refresh. It loads all members, or only rows changed since the stored TimeStamp when
    ''' the table has one, restricted to the registered view filters, and merges the result.
    ''' </summary>
    Public Shared Sub UpdateSharedTable()
        Dim Params As New clsSQLDatabase.QueryParams With {.AddTimeStamp = True}
        Dim s As String = GetLoadParams.LoadCommandForAllMembers
        If GetLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadWhenNeeded Then
            Try
                ' An unfiltered update on a LargeLoadWhenNeeded type is logged with its stack
                ' trace, and execution continues.
                Throw New InvalidOperationException("Voláš UpdateSharedTable bez parametrů na kolekci typu LargeLoadWhenNeeded!")
            Catch ex As Exception
                'jde o nestandartní situaci. Ale nechceme volat UpdateSharedTable(s, params)
                clsLogError.LogError(ex, My.Application.Info.StackTrace)
            End Try
        End If

        If SharedDataTable IsNot Nothing AndAlso SharedDataTable.ExtendedProperties.ContainsKey("TimeStamp") Then
            'při updatech načíst jen pokud jsou aktualizace novější
            Dim lastChange As Date = mSharedDataTable.ExtendedProperties("TimeStamp")
            Dim primaryKey As String = GetLoadParams.PrimaryKeyNameForQuery
            ' The timestamp column name is derived from the key column name. "X.ID" becomes
            ' "X.Zmeneno", which must be compared against the last load time minus 30 seconds.
            ' Types without that suffix or without Zmeneno reload everything.
            If primaryKey.EndsWith("ID") AndAlso GetLoadParams.HasColumnZmeneno Then
                primaryKey = primaryKey.Substring(0, primaryKey.Length - 2) & "Zmeneno"
                s = s & " AND " & primaryKey & ">=" & clsSQLDatabase.NotNull(lastChange.AddSeconds(-30))
                ' The READPAST hint is inserted before every WHERE, but only when the command has
                ' no JOIN, so locked rows are skipped instead of blocking the query.
                If Not s.Contains(" JOIN ") Then
                    s = s.Replace("WHERE", " WITH (READPAST) WHERE")
                End If
            Else
                'update bez Zmeneno
            End If
        End If
        SyncLock mFiltrCol
            If mFiltrCol.Count > 0 Then
                Dim fltr As New StringBuilder
                Dim andOr As String = ""
                ' Filters are joined line by line as "(f1)" then "OR(f2)", and the whole set is
                ' ANDed to the command in one parenthesised group.
                For Each filtr2 As String In mFiltrCol.Values
                    fltr.AppendLine(andOr & "(" & filtr2 & ")")
                    andOr = "OR"
                Next
                s = s & " AND (" & fltr.ToString & ")"
            End If
        End SyncLock
        Dim d As DataTable = SQL(s, Params)
        UpdateSharedTable(d)
    End Sub

    ''' <summary>
    ''' Fetches full rows for a set of IDs. It builds a temporary table #Tmp, inserts the IDs into
    ''' it and joins it against the load-all command.
    ''' </summary>
    Private Shared Sub UpdateSharedTableByIDs(ByVal TableIDs As DataTable)
        Dim d As DataTable
        Dim ids As String = ""
        Dim where As String = ""
        Dim s As New Text.StringBuilder
        ' The temp column type follows the ID column: uniqueidentifier for Guid keys, integer
        ' otherwise.
        If TableIDs.Columns("ID").DataType.Equals(GetType(Guid)) Then
            s.AppendLine("CREATE TABLE #Tmp (ID uniqueidentifier)")
        Else
            s.AppendLine("CREATE TABLE #Tmp (ID integer)")
        End If
        For r As Integer = 0 To TableIDs.Rows.Count - 1
            where &= ids & "(" & clsSQLDatabase.NotNull(TableIDs.Rows(r).Item("ID")) & ")"
            ids = ","
            ' Flushes at r = 999, 1998 and so on, so no INSERT carries more than 1000 value rows.
            ' For 2500 IDs the batches hold 1000, 999 and 501 rows, the last written after the
            ' loop.
            If (r Mod 999 = 0) And r > 0 Then
                s.AppendLine("INSERT INTO #Tmp (ID) VALUES ")
                s.AppendLine(where)
                ids = ""
                where = ""
            End If
        Next
        If where <> "" Then
            s.AppendLine("INSERT INTO #Tmp (ID) VALUES ")
            s.AppendLine(where)
        End If
        Dim cmd As String = GetLoadParams.LoadCommandForAllMembers
        ' Wrapping the load command as a derived table lets the join reuse its filters and columns
        ' unchanged.
        s.AppendLine("SELECT T.* FROM (" & cmd & ") T INNER JOIN #Tmp ON #Tmp.ID=T.ID")
        d = SQL(s.ToString, New clsSQLDatabase.QueryParams)
        UpdateSharedTable(d)
    End Sub

    ''' <summary>
    ''' Merges under the shared lock. The merge gets three callbacks: one finds already-built
    ''' objects, and two raise ItemChanged and NewItem.
    ''' </summary>
    Private Shared Sub MergeWithShared(ByVal DT As DataTable, ByVal AddNew As Boolean)
        Dim m As New clsGlobalTools.Methods
        m.GetItemMethod = AddressOf TableBasedCollection(Of ItemType, IndexType).GetItemIfInitialized
        m.RaiseItemChangedMethod = AddressOf TableBasedCollection(Of ItemType, IndexType).OnItemChanged
        m.RaiseNewItemMethod = AddressOf TableBasedCollection(Of ItemType, IndexType).OnNewItem
        SyncLock mSharedDataTableSync
            clsGlobalTools.Merge(mSharedDataTable, DT, m, AddNew)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The timer stops itself while it works, so handler runs cannot overlap on pool threads. The
    ''' Finally block restarts it even after a failure.
    ''' </summary>
    Private Shared Sub mUpdateTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mUpdateTimer.Elapsed
        Try
            mUpdateTimer.Stop()
            ' Without a stored TimeStamp there is no point to count changes from, so nothing is
            ' queried.
            If mSharedDataTable IsNot Nothing AndAlso mSharedDataTable.ExtendedProperties.ContainsKey("TimeStamp") Then
                UpdateSharedTable()
            End If
            Dim params As DataRowBasedObject.LoadParams = GetLoadParams()
            If params.SharedCollectionLoadType <> DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic Then
                mUpdateTimer.Interval = DataRowBasedObject.IntervalNacitaniKolekci
            End If
        Catch ex As Exception
            clsLogError.LogError(ex, GetType(ItemType).FullName)
        Finally
            mUpdateTimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Copies Count items, in enumeration order, into the target array starting at index.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        System.Array.Copy(Me.ToArray, 0, array, index, Count)
    End Sub

    Private ReadOnly Property System_Collections_ICollection_Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Count
        End Get
    End Property

    ''' <summary>
    ''' Reports unsynchronized, and SyncRoot is the collection itself.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public Function IList_DoNotUse_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        Return Count
    End Function

    Public Sub Clear() Implements System.Collections.IList.Clear
    End Sub

    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        If Not value Is Nothing AndAlso value.GetType.Equals(GetType(ItemType)) Then
            Return Contains(CType(value, ItemType))
        End If
        Return False
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        If Not value Is Nothing AndAlso value.GetType.Equals(GetType(ItemType)) Then
            Return IndexOf(CType(value, ItemType))
        End If
        Return -1
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
    End Sub

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reported as read-only to IList consumers. Changes go through the typed Add, Remove and
    ''' Prizpusob methods.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Index access for IList. It reads through ItemAt, so it follows DefaultView order.
    ''' </summary>
    Private Property Item2(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return ItemAt(index)
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    Public Sub IList_DoNotUse_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Remove(value)
    End Sub

    ''' <summary>
    ''' Resolves the position to an item first, then removes that item's key.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        Remove(ItemAt(index))
    End Sub

    ''' <summary>
    ''' Reports field changes of cached objects. Rows without a cached instance, and added or
    ''' deleted rows, raise nothing.
    ''' </summary>
    Private Shared Sub mSharedDataTable_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles mSharedDataTable.RowChanged
        Try
            If e.Action = DataRowAction.Change Then
                If mCol.ContainsKey(e.Row(0)) Then
                    Dim obj As DataRowBasedObject = mCol(e.Row(0))
                    ' The object lists its changed columns itself. ItemChanged fires only when
                    ' logging is enabled and at least one column changed.
                    If obj.LogChangeToCollection Then
                        Dim zmeny() As String = obj.MyRowChanged()
                        If zmeny.Length > 0 Then
                            RaiseEvent ItemChanged(obj, New TableBasedCollectionItemChangedEventArgs(obj, zmeny))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets Add(IHasDataTable) take keys straight from another collection's key table.
    ''' </summary>
    Public Interface IHasDataTable
        ReadOnly Property DataTable As DataTable
    End Interface

    ''' <summary>
    ''' The minimum TableBasedEnumerator needs to walk a collection by position.
    ''' </summary>
    Public Interface IHasItemAt
        ReadOnly Property Count() As Integer
        Function ItemAt(ByVal Index As Integer) As ItemType
    End Interface

    ''' <summary>
    ''' Walks a collection by position through ItemAt. Items are fetched live on each Current, so
    ''' adding or removing rows during enumeration shifts what later positions return.
    ''' </summary>
    Public Class TableBasedEnumerator
        Implements System.Collections.Generic.IEnumerator(Of ItemType)
        Private mMyCol As IHasItemAt
        ''' <summary>
        ''' Starts before the first item. The first MoveNext moves it to 0.
        ''' </summary>
        Private mCurrentIndex As Integer = -1

        Friend Sub New(ByVal MyCollection As IHasItemAt)
            mMyCol = MyCollection
        End Sub

        Public ReadOnly Property Current() As ItemType Implements System.Collections.Generic.IEnumerator(Of ItemType).Current
            Get
                Return mMyCol.ItemAt(mCurrentIndex)
            End Get
        End Property

        Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return mMyCol.ItemAt(mCurrentIndex)
            End Get
        End Property

        ''' <summary>
        ''' Only checks against the current Count. The item is resolved later, by Current.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            mCurrentIndex += 1
            Return mCurrentIndex < mMyCol.Count
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            mCurrentIndex = -1
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean

        ''' <summary>
        ''' Disposal just drops the reference to the collection. The collection itself is left
        ''' untouched.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                mMyCol = Nothing
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Class
