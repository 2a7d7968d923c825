Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Text


Public MustInherit Class DataRowBasedObject
    Inherits clsPropertyChangedBase
    Implements IDataErrorInfo
    Implements IID

    ''' <summary>
    ''' Original holds the value from before the first recorded edit, and NewValue holds the
    ''' latest one.
    ''' </summary>
    Private Structure Change
        ''' <summary>
        '''   Původní hodnota
        ''' </summary>
        Public Original As Object

        ''' <summary>
        '''   Nová hodnota
        ''' </summary>
        Public NewValue As Object
    End Structure


    ''' <summary>
    ''' Initial load popisuje co se má načítat za data inicialně přimo v rámci kolekce a co se mé načítat na vyzádání.
    ''' U malé kolekce staticky načítané se získá seznam všech prvků v rámci inicialní load bez toho, aby se dělal i všechny dotahované tabulky.
    ''' To je ale možné jenom u malých kolekcí, které jsou staticky natažené a nemění se. 
    ''' U ostatních kolekcí malýh by se totiž inicialně z neznámého důvodu musely natahovat i všechny dotahované tabulky (to je záležitostí helper funkce CreateRowForUnknowItem)
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Enum SharedCollectionLoadTypes
        ''' <summary>
        ''' Kolekce je velká a načítá se inicialně v sobě tzn. lze zobrazit přímo bez načítání dotahovaných tabulek
        ''' </summary>
        ''' <remarks></remarks>
        LargeLoadInAdvance = 0
        ''' <summary>
        ''' Kolekce je velká a nenačítá se inicialně. Načítá se jenom tehdy kdy se data načítají
        ''' </summary>
        ''' <remarks></remarks>
        LargeLoadWhenNeeded = 1
        ''' <summary>
        ''' Kolekce je velká a načítá se pomocí inicialního load, který je omezen (jehOnload). Teprve pokud je nutné načíst větší množství daných dat je načtena vesměs celá.
        ''' </summary>
        ''' <remarks>Jedná se o prakticky stejnou situaci jako LargeLoadWhenNeeded s tím rozdílem, že inicialně se načte minimálně část</remarks>
        LargeInitialLoadFirstThenLoadAll = 2
        ''' <summary>
        ''' Kolekce je malá a některé položky se načítají staticky, dynamicky se přidávají tehdy kdy je to nutné. Pozor i ke staticky načítaným položkám je nutné načíst dotahované tabulky (inicíální načtení to nezajišťuje). To je nutné protože kolekce je malá a tudíž se počítá, že se všechny položky budou postupně načítat
        ''' </summary>
        ''' <remarks></remarks>
        Small = 3
        ''' <summary>
        ''' Kolekce je malá. Načítá se do kolekce přímo a nejsou potřeba dotahované tabulky
        ''' </summary>
        ''' <remarks></remarks>
        SmallStatic = 4

        LargeInitialLoadFirstThenNew = 5
        ''' <summary> Velká kolekce: načte se inicialní dotaz s časovou značkou a pak se aktualizuje časovačem </summary>
        LargeOnDemandUpdateIfPossible = 6
        ''' <summary> Malá kolekce načtená celá bez časové značky; aktualizace jen po 5 minutách </summary>
        SmallStaticNoUpdate = 7
        ''' <summary> Prázdná tabulka s časovou značkou, položky se dotahují po jedné přes GetItem </summary>
        SmallWithTimestampNoUpdates = 8
    End Enum


    Protected Friend Structure LoadParams
        Public HasValue As Boolean


        Public SharedCollectionLoadType As SharedCollectionLoadTypes


        Public ConnectionName As String

        ''' <summary>
        '''   Jméno tabulky, ze které se položka načetla
        ''' </summary>
        Public TableName As String

        ''' <summary>
        '''   Definice načítacího dotazu
        ''' </summary>
        Public LoadCommandForAllMembers As String
        Public LoadCommandForInitialLoad As String

        ''' <summary>
        '''   Jméno klíče primární tabulky, ze které se načetla položka pro načítací dotaz
        ''' </summary>
        ''' <remarks>Předpokladem je, že je to vždycky první položka založená jako BIGINT, ujišťuje o tom test v CheckNaceteniTypeE</remarks>
        Public PrimaryKeyNameForQuery As String
        Public HasColumnZmeneno As Boolean
        Public HasColumnZmenil As Boolean

        Public CreateRowForUnknownItemMethod As System.Action(Of DataTable, Object)

        Public CollectionName As String

        Public Sub New(LoadCommandForAllMembers As String, LoadCommandForInitialLoad As String, PrimaryKeyNameForQuery As String, SharedCollectionLoadType As SharedCollectionLoadTypes, ConnectionName As String, TableName As String, HasValue As Boolean, HasColumnZmenil As Boolean, HasColumnZmeneno As Boolean, CollectionName As String)
            Me.LoadCommandForAllMembers = LoadCommandForAllMembers
            Me.LoadCommandForInitialLoad = LoadCommandForInitialLoad
            Me.PrimaryKeyNameForQuery = PrimaryKeyNameForQuery
            Me.SharedCollectionLoadType = SharedCollectionLoadType
            Me.ConnectionName = ConnectionName
            Me.TableName = TableName
            Me.HasValue = HasValue
            Me.HasColumnZmenil = HasColumnZmenil
            Me.HasColumnZmeneno = HasColumnZmeneno
            Me.CollectionName = CollectionName
        End Sub
    End Structure

    Private Shared _IntervalNacitaniKolekci As Integer = 10000
    Public Shared Property IntervalNacitaniKolekci As Integer
        Get
            Return _IntervalNacitaniKolekci
        End Get
        Set(ByVal value As Integer)
            _IntervalNacitaniKolekci = value
        End Set
    End Property

    ''' <summary>
    ''' The ID column (column 0), "Zmeneno" and "Zmenil" never enter the change list. Overrides
    ''' should extend the base list rather than replace it.
    ''' </summary>
    Protected Overridable Function DejReadonlyCols() As List(Of String)
        Dim lResult As New List(Of String)
        lResult.AddRange({MyIDColName, "Zmeneno", "Zmenil"})
        Return lResult
    End Function

    ''' <summary>
    ''' Pokud chceš explicitně zabránit tomu, aby hodnota byla nastavena, odlišná od stávající - přepiš tento delegát. 
    ''' </summary>
    ''' <param name="Sloupec"></param>
    ''' <param name="NovaHodnota"></param>
    ''' <returns>Pokud vrátíš TRUE pak se prvek dát nastaví hodnotu v tabulce DataRow, klvalue je stanovena. False - nestane se nic.</returns>
    ''' <remarks></remarks>
    Protected Overridable Function MenimHodnotuPropertky(ByVal Sloupec As String, ByRef NovaHodnota As Object) As Boolean
        Return True
    End Function

    Private mIsNew As Boolean = False
    Private mSharedTable As DataTable = Nothing
    Private mChangesCollection As Dictionary(Of String, Change)
    Private mLogChangeToCollection As Boolean = True

    ''' <summary>
    ''' When False, columns not yet recorded are ignored, but columns already in the list keep
    ''' being updated.
    ''' </summary>
    Friend Property LogChangeToCollection As Boolean
        Get
            Return mLogChangeToCollection
        End Get
        Set(ByVal value As Boolean)
            mLogChangeToCollection = value
        End Set
    End Property

    Protected mRow As DataRow

    Private mAutoCommit As Boolean = False

    ''' <summary>
    ''' Umožní nastavit property AutoCommit
    ''' </summary>
    ''' <param name="NewValue"></param>
    ''' <remarks></remarks>
    Protected Sub SetAutoCommit(ByVal NewValue As Boolean)
        mAutoCommit = NewValue
    End Sub

    ''' <summary>
    ''' Pokud je true tak se veškeré změny ihned ukládají do db. Pokud vráti false pak se neukládají
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable ReadOnly Property AutoCommit As Boolean
        Get
            Return mAutoCommit
        End Get
    End Property

    Private Sub ChangeToCollection(ByVal PropertyName As String, ByVal Original As Object, ByVal NewValue As Object)
        Dim lChangeThisProp As Change
        Try

            If DejReadonlyCols().Contains(PropertyName) Then Return

            If mChangesCollection Is Nothing Then
                mChangesCollection = New Dictionary(Of String, Change)
            End If

            ' An existing entry keeps its first Original and only takes the newest value.
            ' Entries already recorded are updated even while LogChangeToCollection is False.
            If (mChangesCollection.ContainsKey(PropertyName)) Then
                With lChangeThisProp
                    lChangeThisProp = New Change
                    lChangeThisProp.Original = mChangesCollection(PropertyName).Original
                    lChangeThisProp.NewValue = NewValue
                End With
                mChangesCollection(PropertyName) = lChangeThisProp
            Else
                If Not mLogChangeToCollection Then Return
                With lChangeThisProp
                    lChangeThisProp = New Change
                    lChangeThisProp.Original = Original
                    lChangeThisProp.NewValue = NewValue
                End With
                mChangesCollection.Add(PropertyName, lChangeThisProp)
            End If

            ' When the latest value equals the first Original, the entry is dropped, so
            ' editing a field and setting it back leaves no change to save. Two empty values
            ' also count as equal, e.g. DBNull and "".
            If (IsNullOrEmpty(lChangeThisProp.Original) And (IsNullOrEmpty(NewValue))) OrElse ((Not IsNullOrEmpty(lChangeThisProp.Original)) AndAlso (Not IsNullOrEmpty(NewValue)) AndAlso (JsouStejne(lChangeThisProp.Original, NewValue))) Then
                mChangesCollection.Remove(PropertyName)
            End If

        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Vrátí originální hodnotu pro property PropertyName pokud existuje.
    ''' </summary>
    ''' <param name="PropertyName">Název sloupce pro preset (v právě tomto případě nesmi být translatovaný, ale je to JEHO NÁZEV!)</param>
    ''' <returns>Cargo objekt pokud je uložena. Nothing pokud neni!</returns>
    ''' <remarks></remarks>
    Public Function OriginalPropertyValue(PropertyName As String) As Object
        ' New items always return Nothing. Nothing is also returned for a column without a
        ' recorded change, so it can't be told apart from an unchanged value.
        If (IsNew) Then Return Nothing
        If (mChangesCollection Is Nothing) OrElse (Not mChangesCollection.ContainsKey(PropertyName)) Then Return Nothing
        Return mChangesCollection(PropertyName).Original
    End Function

    ''' <summary>
    ''' Je-li spuštěna daná při uložení nově založené položky do SQL DB.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub OnBeforeSaveOfNewItem()

    End Sub

    ''' <summary>
    '''   Obsluha události při vytvoření nově založené položky. Dedikuj si tuto funkci abys ošetřil nějaké spesifické metody pro položku
    ''' </summary>
    ''' <remarks>NEVOLAT! PROTECTED!!!</remarks>
    Protected Friend Overridable Sub OnNewItem()
    End Sub

    ''' <summary>
    ''' Možnost dedikovatna modifikování query při ukládání
    ''' </summary>
    ''' <param name="SQL"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub AlterSaveQuery(ByVal SQL As StringBuilder)

    End Sub

    ''' <summary>
    ''' Ulzí položku do SQL DB
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function SaveQuery() As String
        ' Errors exist only for properties a binding has already queried through
        ' IDataErrorInfo. An item never validated that way saves even with empty required
        ' fields.
        If (HasErrors) Then Return Nothing

        Dim lSQL As New StringBuilder

        Dim lParams = GetLoadParams()

        ' The type of @ID follows the runtime type of column 0: Guid gives UNIQUEIDENTIFIER,
        ' every other type gives INT.
        Select Case ID.GetType()
            Case GetType(Guid)
                lSQL.AppendLine("DECLARE @ID AS UNIQUEIDENTIFIER")
            Case Else
                lSQL.AppendLine("DECLARE @ID AS INT")
        End Select

        If mIsNew Then
            OnBeforeSaveOfNewItem()

            Dim lSeparator As String = ""
            Dim lColumns As String = ""
            Dim lValues As String = ""
            Dim lAddedID As Boolean = False
            For Each lColumn As DataColumn In mRow.Table.Columns
                ' "Zmenil" and "Zmeneno" are always written on insert. The current user ID
                ' becomes 0 when no user is logged in, and the time comes from the server's
                ' GetDate().
                If lColumn.ColumnName = "Zmenil" Then
                    lColumns += lSeparator + lColumn.ColumnName
                    Dim lIdZmenil As Nullable(Of Integer) = clsGlobalParams.GetParams().IDPrihlasenehoUzivatele
                    If (IsNothing(lIdZmenil)) Then
                        lIdZmenil = 0
                    End If
                    lValues += lSeparator + clsSQLDatabase.NotNull(lIdZmenil)
                ElseIf lColumn.ColumnName = "Zmeneno" Then
                    lColumns += lSeparator + lColumn.ColumnName
                    lValues += lSeparator + "GetDate()"
                Else
                    ' DBNull columns are left out of the INSERT, so database defaults and
                    ' identity values apply to them.
                    If Not IsDBNull(mRow(lColumn)) Then
                        lColumns += lSeparator + lColumn.ColumnName
                        lValues += lSeparator + clsSQLDatabase.NotNull(mRow(lColumn))

                        If lColumn.ColumnName = "ID" AndAlso Not TypeOf ID Is Guid Then
                            lAddedID = True
                        End If
                    End If
                End If

                ' The separator becomes a comma only once a column has been written, so
                ' skipped columns leave no leading comma.
                If (lColumns <> "") Then lSeparator = ","
            Next

            ' An explicit non-Guid value in a column named "ID" switches identity insert on and deletes
            ' any row with that ID first. The INSERT then replaces that row instead of failing
            ' on the key.
            If (lAddedID) Then
                lSQL.AppendLine("SET IDENTITY_INSERT [" + lParams.TableName + "] ON")
                lSQL.AppendLine("DELETE FROM [" + lParams.TableName + "] WHERE ID=" & ID)
            End If

            lSQL.AppendLine("INSERT INTO [" + lParams.TableName + "] (" + lColumns + ")")
            lSQL.AppendLine("VALUES (" + lValues + ")")

            If (lAddedID) Then
                lSQL.AppendLine("SET IDENTITY_INSERT [" + lParams.TableName + "] OFF")
            End If
            If (TypeOf ID Is Guid) Then
                lSQL.AppendLine("SET @ID=" + clsSQLDatabase.NotNull(ID))
            Else
                lSQL.AppendLine("SET @ID=SCOPE_IDENTITY()")
            End If
            AlterSaveQuery(lSQL)
        Else
            ' An existing item with no recorded changes returns "", which SaveMe treats like
            ' Nothing and does not save.
            If (Not mChangesCollection Is Nothing) AndAlso (mChangesCollection.Count > 0) Then
                lSQL.AppendLine("SET @ID=" + clsSQLDatabase.NotNull(ID))
                lSQL.AppendLine("UPDATE [" + lParams.TableName + "]")
                lSQL.Append("SET ")
                Dim lSeparator As String = ""
                For Each lDC As DataColumn In mRow.Table.Columns
                    If (mChangesCollection.ContainsKey(lDC.ColumnName)) Then
                        Dim lChange = mChangesCollection(lDC.ColumnName)
                        ' Only columns found in mChangesCollection are listed, in table column
                        ' order. A DBNull value is written as NULL.
                        If (IsDBNull(lChange.NewValue)) Then
                            lSQL.Append(lSeparator + lDC.ColumnName + " = NULL")
                        Else
                            lSQL.Append(lSeparator + lDC.ColumnName + " = " + clsSQLDatabase.NotNull(lChange.NewValue))
                        End If
                        lSeparator = "," & vbCrLf & vbTab
                    End If
                Next
                ' When "Zmenil" exists, "Zmeneno" is also written, so a table with the first
                ' column must also have the second.
                If (mRow.Table().Columns.Contains("Zmenil")) Then
                    Dim lIdZmenil As Nullable(Of Integer) = clsGlobalParams.GetParams().IDPrihlasenehoUzivatele
                    If (IsNothing(lIdZmenil)) Then
                        lIdZmenil = 0
                    End If
                    lSQL.AppendLine(lSeparator & "Zmenil=" & lIdZmenil & ",")
                    lSQL.Append(vbTab + "Zmeneno=GetDate()")
                End If
                ' The row is matched on column 0, the same column ID reads.
                lSQL.AppendLine(vbCrLf + "WHERE " + mRow.Table().Columns(0).ColumnName + "=@ID;")
                AlterSaveQuery(lSQL)
            Else
                Return ""
            End If
        End If
        Return lSQL.ToString
    End Function

    ''' <summary>
    ''' Pročítá data, které nejsou v ID. Používá se při ukládání.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function ReadBackQuery() As String
        Dim lParams = GetLoadParams()
        ' The query is appended to the save script and refers to @ID declared there, so it
        ' only works in the same batch. LoadCommandForAllMembers must already contain a WHERE
        ' clause for " AND" to be valid, e.g. "SELECT * FROM T WHERE 1=1".
        Return lParams.LoadCommandForAllMembers + " AND " + lParams.PrimaryKeyNameForQuery + "=@ID"
    End Function

    ''' <summary>
    ''' Uloží položku do SQL DB
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub SaveMe()
        ' SaveQuery returns Nothing on validation errors and "" when there is nothing to
        ' update, and both end here without touching the database.
        Dim lSaveQuery = SaveQuery()

        If lSaveQuery Is Nothing OrElse lSaveQuery = "" Then
            Return
        Else
            lSaveQuery &= ReadBackQuery()
            Dim ldts = SQLDS(lSaveQuery, Nothing)
            If ldts IsNot Nothing AndAlso ldts.Tables.Count > 0 AndAlso mIsNew Then
                ClearChangesCollection()

                If (mSharedTable IsNot Nothing) Then
                    ' After saving, the item points at a row in the shared table, so the
                    ' handler on the private clone is detached.
                    RemoveHandler mRow.Table.RowChanged, AddressOf lDT_RowChanged
                    Dim lColExtProp As Object
                    lColExtProp = mSharedTable.ExtendedProperties("Col")
                    If (lColExtProp IsNot Nothing) Then
                        If (ldts.Tables(0) IsNot Nothing) AndAlso (ldts.Tables(0).Rows.Count > 0) Then
                            ' The object in the "Col" extended property is indexed late-bound
                            ' by the new ID, so it must expose a settable default indexer.
                            ' That registers this instance under the ID the database assigned.
                            lColExtProp(ldts.Tables(0).Rows(0)("ID")) = Me
                        End If
                    End If
                    If (ldts.Tables(0).Rows.Count > 0) Then
                        Try
                            ' Adding fails when the shared table already holds a row with this
                            ' key. The existing row is then looked up by column 0, which needs a
                            ' primary key on the shared table.
                            mRow = mSharedTable.Rows.Add(ldts.Tables(0).Rows(0).ItemArray)
                        Catch ex As Exception
                            ' Do nothing as already in DB / FindByID here
                            mRow = mSharedTable.Rows.Find(ldts.Tables(0).Rows(0)(0))
                        End Try
                        mRow.AcceptChanges()
                    End If

                    ' A second result set, if present, is merged into the same table. The
                    ' change list is cleared afterwards for the same reason.
                    If (ldts.Tables.Count > 1) AndAlso (ldts.Tables(1).Rows.Count > 0) Then
                        ldts.Tables(1).PrimaryKey = New DataColumn() {ldts.Tables(1).Columns(0)}
                        Try
                            clsGlobalTools.Merge(mRow.Table, ldts.Tables(1))
                        Finally
                            ClearChangesCollection()
                        End Try
                    End If

                End If
                ' Clearing mSharedTable together with mIsNew means a later save takes the
                ' UPDATE path and never re-adds the row.
                mIsNew = False
                mSharedTable = Nothing
                With mRow
                    For Each Col As DataColumn In .Table.Columns
                        ' Property change is announced for every column, plus HasChanged and
                        ' IsNew, so bindings pick up values the database assigned.
                        Dim lName = TranslateColumnNameToProperty(Col.ColumnName)

                        For Each lSingleName In lName
                            OnPropertyChanged(lSingleName)
                        Next
                    Next
                    OnPropertyChanged("HasChanged")
                    OnPropertyChanged("IsNew")
                End With

            Else
                ' For existing items the read-back row is merged into the row's table, keyed
                ' on its first column. Changes recorded during the merge are then cleared,
                ' because those values came from the database.
                If (ldts.Tables(0) IsNot Nothing) AndAlso (ldts.Tables(0).Rows.Count > 0) Then
                    ldts.Tables(0).PrimaryKey = New DataColumn() {ldts.Tables(0).Columns(0)}
                    Try
                        clsGlobalTools.Merge(mRow.Table, ldts.Tables(0))
                    Finally
                        ClearChangesCollection()
                    End Try
                End If

                If (ldts.Tables.Count > 1) AndAlso (ldts.Tables(1).Rows.Count > 0) Then
                    ldts.Tables(1).PrimaryKey = New DataColumn() {ldts.Tables(1).Columns(0)}
                    Try
                        clsGlobalTools.Merge(mRow.Table, ldts.Tables(1))
                    Finally
                        ClearChangesCollection()
                    End Try
                End If

            End If
        End If

    End Sub


    ''' <summary>
    ''' Zruší položku - navíc, pokud by metoda něco dělala navíc a jinak, tak první odkaž na 'is nothing' , dale vrat FALSE, a posledni odkaž na MyBase.ZrusMe()
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub ZrusMe()
        ' When the table lacks the cancel columns, nothing is set and nothing is saved.
        If (LzeZrusit()) Then
            Item("IDUzivateleZrusil") = clsGlobalParams.GetParams().IDPrihlasenehoUzivatele
            Item("Zruseno") = Now
            SaveMe()
        End If
    End Sub

    ''' <summary>
    ''' Vrátí True pokud objekt lze zrušit, pokud ne tak vrat FALSE.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LzeZrusit() As Boolean
        Get
            ' Only the presence of both columns is checked, not whether the item is already
            ' cancelled.
            Return ((Not mRow Is Nothing) AndAlso (mRow.Table.Columns.Contains("IDUzivateleZrusil")) AndAlso (mRow.Table.Columns.Contains("Zruseno")))
        End Get
    End Property

    ''' <summary>
    ''' Obnovi položku z originální hodnoty v SQL.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub ReloadMe()
        If ((Not mChangesCollection Is Nothing) AndAlso (mChangesCollection.Count > 0)) AndAlso (Not clsCommonSignaler.GetSignaler().Offline) Then
            Dim lSQL As New System.Text.StringBuilder
            Dim lParams As DataRowBasedObject.LoadParams
            lParams = GetLoadParams()
            ' Recorded changes are discarded before the query runs, even if the query then
            ' returns nothing.
            ClearChangesCollection()
            lSQL.AppendLine(lParams.LoadCommandForAllMembers + " AND " + lParams.PrimaryKeyNameForQuery + "=" + clsSQLDatabase.NotNull(ID))
            Dim ldt = SQL(lSQL.ToString(), Nothing)
            If (Not ldt Is Nothing) Then
                ldt.PrimaryKey = New DataColumn() {ldt.Columns(0)}
                Try
                    lParams = GetLoadParams()
                    If (lParams.HasColumnZmeneno) Then
                        ' The local "Zmeneno" is set to a fixed old value and accepted, so the
                        ' value merged from the database always differs from it and no pending
                        ' change is left behind.
                        mRow("Zmeneno") = #1/1/2000#
                        mRow.AcceptChanges()
                    End If
                    clsGlobalTools.Merge(mRow.Table, ldt)
                Finally
                    ClearChangesCollection()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Obnovi položku z originální hodnoty v SQL - napsat do každého OnLine metodu
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ReloadMeNasilne()
        ' This reloads even without local changes and merges with DataTable.Merge directly.
        ' The change list is cleared only before the query.
        If (Not clsCommonSignaler.GetSignaler().Offline) Then
            Dim lSQL As New System.Text.StringBuilder
            Dim lParams = GetLoadParams()
            ClearChangesCollection()
            lSQL.AppendLine(lParams.LoadCommandForAllMembers + " AND " + lParams.PrimaryKeyNameForQuery + "=" + clsSQLDatabase.NotNull(ID))
            Dim ldt = SQL(lSQL.ToString(), Nothing)
            If (Not ldt Is Nothing) Then
                ldt.PrimaryKey = New DataColumn() {ldt.Columns(0)}
                mRow.Table.Merge(ldt)
            End If
        End If
    End Sub

    ''' <summary>
    ''' HasChanged is raised even when nothing was recorded.
    ''' </summary>
    Protected Overridable Sub ClearChangesCollection()
        If (mChangesCollection IsNot Nothing) Then
            mChangesCollection.Clear()
        End If

        OnPropertyChanged("HasChanged")
    End Sub

    ''' <summary>
    ''' Zeptá se jestli položka má změny - jestli má v buňce DataRow originální hodnotu
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property HasChanged As Boolean
        Get
            ' A new item always counts as changed, even with an empty change list.
            Return ((IsNew) OrElse ((Not mChangesCollection Is Nothing) AndAlso (mChangesCollection.Count > 0)))
        End Get
    End Property

    Protected Overridable Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)

    End Sub

    ''' <summary>
    ''' Nothing, DBNull, "" and the default Date (1/1/0001) all count as empty. Switching
    ''' between them is never treated as a change.
    ''' </summary>
    Private Function IsNullOrEmpty(Val As Object) As Boolean
        If (Val Is Nothing) Then Return True
        If (IsDBNull(Val)) Then Return True
        If (Val.GetType.Equals(GetType(String))) AndAlso (Val = "") Then Return True
        If (Val.GetType.Equals(GetType(Date))) AndAlso (Val = Nothing) Then Return True
        Return False
    End Function

    Friend Function JsouStejne(X As Object, Y As Object) As Boolean
        ' X and Y must not be Nothing. Values of different runtime types are never equal, e.g.
        ' Integer 5 and Long 5. DBNull never equals a non-DBNull value.
        If (Not X.GetType.Equals(Y.GetType)) Then Return False

        ' Arrays, such as byte arrays from binary columns, are compared element by element,
        ' because = on two arrays would not compare contents.
        If (IsArray(X)) Then
            If (CType(X, Array).Length <> CType(Y, Array).Length) Then Return False
            For I As Integer = 0 To CType(X, Array).Length - 1
                If (X(I) <> Y(I)) Then Return False
            Next
            Return True
        End If

        Return (X = Y)
    End Function

    ''' <summary>
    ''' Po změně změň. Vrací pole - vlastností které se změnily případně
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function MyRowChanged() As String()
        Dim lResult As New List(Of String)
        For Each lColumn As DataColumn In mRow.Table.Columns
            ' A column counts as changed when exactly one of Current and Original is empty. It
            ' also counts when they are not both empty and JsouStejne finds them different.
            If (mRow.HasVersion(DataRowVersion.Original)) AndAlso (((IsNullOrEmpty(mRow(lColumn, DataRowVersion.Current))) Xor (IsNullOrEmpty(mRow(lColumn, DataRowVersion.Original)))) OrElse (Not ((IsNullOrEmpty(mRow(lColumn, DataRowVersion.Current))) And (IsNullOrEmpty(mRow(lColumn, DataRowVersion.Original)))) AndAlso (Not JsouStejne(mRow(lColumn, DataRowVersion.Current), mRow(lColumn, DataRowVersion.Original))))) Then
                ChangeToCollection(lColumn.ColumnName, mRow(lColumn, DataRowVersion.Original), mRow(lColumn, DataRowVersion.Current))

                lResult.AddRange(TranslateColumnNameToProperty(lColumn.ColumnName))
            End If
        Next

        ' The row is accepted after every detected edit, so the next edit compares against the
        ' value just set. The value from before the first edit survives only in
        ' mChangesCollection.
        mRow.AcceptChanges()
        For Each lProperty In lResult
            OnPropertyChanged(lProperty)
        Next


        If (lResult.Count > 0) AndAlso (AutoCommit) AndAlso (Not IsNew) Then
            ' A change whose only property is "Zmeneno" does not trigger an automatic save.
            ' Existing items save after any other change when AutoCommit is True. New items
            ' are never saved from here.
            If Not ((lResult.Count = 1) AndAlso (lResult(0) = "Zmeneno")) Then
                SaveMe()
            End If
        End If

        If (lResult.Count > 0) Then
            OnPropertyChanged("HasChanged")
            lResult.Add("HasChanged")
        End If

        Return lResult.ToArray()
    End Function

    Private Sub lDT_RowChanged(sender As Object, e As System.Data.DataRowChangeEventArgs)
        ' Only Change actions on this row are handled. Add and Commit events, including those
        ' raised by AcceptChanges, record nothing.
        If (e.Row Is mRow) AndAlso (e.Action = DataRowAction.Change) Then
            MyRowChanged()
        Else
            Return
        End If
    End Sub

    Protected Overridable Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Return New String() {ColumnName}
    End Function

    ''' <summary>
    ''' Tento konstruktor tu musi byt pro potreby kolekce, ale nikdy ho nevolej! Pouzij metodu GetItem z kolekce.
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Protected Friend Sub New()
    End Sub

    Protected Friend Sub New(DR As DataRow)
        SetRow(DR)
    End Sub

    ''' <summary>
    ''' Metoda, která vrací informace pro načítání daných položek.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Overridable Function GetLoadParams() As LoadParams

    End Function

    ''' <summary>
    ''' A row that is still Detached marks a new item. Its values are copied into a private
    ''' clone of its table, and that clone is the only table whose RowChanged is handled here.
    ''' Rows passed in already attached get no handler from this method.
    ''' </summary>
    Friend Sub SetRow(Row As DataRow)
        mRow = Row
        mIsNew = (mRow.RowState = DataRowState.Detached)

        If (mIsNew) Then
            ' Není to safe, ale jinak to nejde (nezná el. class kolekci...
            mSharedTable = mRow.Table
            Dim lDt As DataTable
            ' Clone copies the schema without rows. AllowDBNull is relaxed so a partly filled
            ' new item can exist before required columns are set.
            lDt = mSharedTable.Clone()
            For Each lCol As DataColumn In lDt.Columns
                lCol.AllowDBNull = True
            Next
            lDt.Rows.Add(mRow.ItemArray)
            ' From here mRow is the clone's row, and the passed-in row is reached only through
            ' mSharedTable, which SaveMe uses to add the saved row.
            mRow = lDt.Rows(0)
            AddHandler lDt.RowChanged, AddressOf lDT_RowChanged

            ' AcceptChanges gives the row an Original version, which MyRowChanged needs before
            ' it can detect any edit.
            mRow.AcceptChanges()
        End If
    End Sub

    Public Function GetRow() As DataRow
        Return mRow
    End Function

    ''' <summary>
    '''   Vrací ID NULL, pokud by takové nešlo stanovit. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ID As Object Implements IID.ID
        Get
            If (mRow Is Nothing) Then Return Nothing

            Try
                ' ID is always column 0. A row that no longer belongs to a table yields
                ' Nothing instead of throwing.
                Return mRow(0)
            Catch ex As Data.RowNotInTableException
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Jméno ID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property MyIDColName() As String
        Get
            If (mRow Is Nothing) Then Return ""
            Return mRow.Table.Columns(0).ColumnName
        End Get
    End Property

    ''' <summary>
    ''' Whether the row has the column; values are read and written through the default Item.
    ''' </summary>
    Public ReadOnly Property HasItem(key As String) As Boolean
        Get
            Return mRow.Table.Columns.Contains(key)
        End Get
    End Property

    Default Public Property Item(key As String) As Object
        Get
            ' DBNull is returned as Nothing, and Nothing is stored as DBNull. Setting a value
            ' raises RowChanged on the row's table.
            If (IsDBNull(mRow(key))) Then Return Nothing
            Return mRow(key)
        End Get
        Set(value As Object)
            If (value Is Nothing) Then
                mRow(key) = DBNull.Value
            Else
                mRow(key) = value
            End If

        End Set
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    Protected Sub SetIsNew(NewValue As Boolean)
        mIsNew = NewValue
        OnPropertyChanged("IsNew")
    End Sub


    ''' <summary>
    ''' ToStringP pro potřeby .toString()
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return ToStringP
    End Function

    Public Overridable ReadOnly Property StringForSort As String
        Get
            Return ToStringP() + " " + ID.ToString
        End Get
    End Property

    Public Overridable ReadOnly Property ToStringP() As String
        Get
            Return Me.GetType.Name
        End Get
    End Property

    Public Overridable ReadOnly Property ToStringPvP As String
        Get
            Return "Nazev: " + ToString()
        End Get
    End Property


    ''' <summary>
    ''' Metoda, která vrací jednotlivé URL které ukazují na konkrétní text
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Plnění se děje ve formě <code>Return New clsISKAMURL(New String() {New clsDVMURL.cParameterForMe("URL naší DVM");</code></remarks>
    Public Overridable ReadOnly Property URL As clsISKAMURL
        Get
            Dim lTI As clsTypeInfo = clsTypeInfo.GetTypeInfo(Me.GetType())
            ' Returns Nothing when the type has no type info or no URL delegate.
            If (lTI Is Nothing) OrElse (lTI.DejURL Is Nothing) Then Return Nothing
            Return lTI.DejURL.Invoke(Me)
        End Get

    End Property


    ''' <summary>
    ''' Equality compares ID.ToString, so Integer 5 and Long 5 are equal. Both operands and
    ''' their IDs must not be Nothing.
    ''' </summary>
    Public Shared Operator =(x As DataRowBasedObject, y As DataRowBasedObject) As Boolean
        Return x.ID.ToString = y.ID.ToString
    End Operator

    Public Shared Operator <>(x As DataRowBasedObject, y As DataRowBasedObject) As Boolean
        Return x.ID.ToString <> y.ID.ToString
    End Operator

    ''' <summary>
    ''' Ordering is by text, not by number. With the default ToStringP, "Item 12" sorts before
    ''' "Item 9" because '1' comes before '9'.
    ''' </summary>
    Public Shared Operator <(x As DataRowBasedObject, y As DataRowBasedObject) As Boolean
        Return (x.StringForSort < y.StringForSort)
    End Operator

    Public Shared Operator >(x As DataRowBasedObject, y As DataRowBasedObject) As Boolean
        Return (x.StringForSort > y.StringForSort)
    End Operator

    Protected Function ValidaceEmailu(Email As String) As String
        If (Email <> "") Then
            Return IIf(Regex.IsMatch(Email, "^(([^<>()[\]\\.,;:\s@\""]+" & _
                        "(\.[^<>()[\]\\.,;:\s@\""]+)*)|(\"".+\""))@" & _
                        "((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\])|" & _
                        "(([a-zA-Z\-0-9]+\.)+[a-zA-Z]{2,}))$", RegexOptions.IgnoreCase), "", GRS(3728))
        Else
            Return ""
        End If
    End Function

    Protected Overridable Function ValidaceNeprazdneVlastnosti() As String()
        Return {}
    End Function

    Protected Overridable Function Validace(ByVal PropertyName As String) As String
        Return ""
    End Function

    Private ReadOnly mChyby As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim lResult As New StringBuilder
            For Each lKey In mChyby.Keys
                lResult.AppendLine(lKey + ": " + mChyby(lKey))
            Next
            Return lResult.ToString
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return (mChyby.Count > 0)
        End Get
    End Property

    Private ReadOnly Property IDataErrorInfo_Item(columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim lResult = ""
            ' Required properties are read by reflection under the name the binding passes in,
            ' so that name must be a readable public property. Nothing, or a string of only
            ' whitespace, counts as empty.
            If (ValidaceNeprazdneVlastnosti().Contains(columnName)) Then
                Dim lObj = Me.GetType().InvokeMember(columnName, Reflection.BindingFlags.GetProperty, Nothing, Me, Nothing)
                If (lObj Is Nothing) OrElse ((lObj.GetType.Equals(GetType(String))) AndAlso (String.IsNullOrWhiteSpace(lObj))) Then
                    lResult = GRS(3749)
                End If
            End If

            ' The required-field message and the subclass message are concatenated into one
            ' text.
            lResult &= Validace(columnName)

            If (String.IsNullOrEmpty(lResult)) Then
                Dim lRemoved As Boolean = mChyby.Remove(columnName)
                If (lRemoved) Then
                    OnPropertyChanged("Error")
                    lRemoved = (mChyby.Count = 0)
                    If (lRemoved) Then OnPropertyChanged("HasErrors")
                End If
            Else
                Dim lOriginalCount = mChyby.Count
                If (mChyby.ContainsKey(columnName)) Then
                    ' When the same message is already stored, no event is raised. This avoids
                    ' a loop when the binding re-reads errors after PropertyChanged.
                    If (mChyby(columnName) = lResult) Then
                        Return lResult
                    End If
                End If
                mChyby(columnName) = lResult
                OnPropertyChanged("Error")
                ' HasErrors is announced only when the error count goes from zero to nonzero,
                ' and from nonzero back to zero on removal.
                If (lOriginalCount = 0) Then OnPropertyChanged("HasErrors")

            End If

            Return lResult
        End Get
    End Property

    ''' <summary>
    ''' The connection is looked up by GetLoadParams().ConnectionName on every call.
    ''' </summary>
    Private Overloads Function SQL(Command As String, Params As clsSQLDatabase.QueryParams) As DataTable
        Return clsSQLDatabase.GetDatabase(GetLoadParams.ConnectionName).SQL(Command, Params)
    End Function

    Private Overloads Function SQLDS(Command As String, Params As clsSQLDatabase.QueryParams) As DataSet
        Return clsSQLDatabase.GetDatabase(GetLoadParams.ConnectionName).SQLDS(Command, Params)
    End Function
End Class
