Imports cz.solrovan.common

''' <summary>
''' Row-backed object for one record of the Opravneni table on the System connection. A record ties
''' a right (IDPrava) to either a user or a user group and carries a Boolean Hodnota. The class is
''' also the shared home of the rights checks. The nested pr* classes expose one Boolean property
''' per right, and each property calls DejPravo with a fixed right ID. The shared properties below
''' hand out one instance of each pr* class.
''' </summary>
Public Class clsOpravneni
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Rights table of the logged-in user. InitPravaPrihlasenehoUzivatele fetches it once, and
    ''' every later DejPravo(ID) call reuses it. Column 0 is made its primary key and is the column
    ''' DejPravo searches by right ID. The field stays Nothing until the first check that actually
    ''' reaches the lookup. Checks that return early (no user, remote user, offline mode) never fill
    ''' it.
    ''' </summary>
    Private Shared mPravaPrihlasenehoUzivatele As DataTable = Nothing

    ''' <summary>
    ''' GetLoadParams calls this hook as its last step, so anything written here overrides the
    ''' earlier assignments there. The object is passed ByRef. Here the hook sets the same
    ''' SmallWithTimestampNoUpdates load type that GetLoadParams has already assigned, so the
    ''' resulting load parameters are unchanged by it.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
    End Sub

    ''' <summary>
    ''' Lazy initialiser for the cached rights table. The query to SystemDB runs only while the
    ''' field is Nothing; once the table is stored, later calls do nothing. The logged-in user is
    ''' read from the core object at that moment. DejPravo only calls this after confirming that a
    ''' local user is logged in, so the user passed to OpravneniUzivatele is never Nothing on that
    ''' path.
    ''' </summary>
    Private Shared Sub InitPravaPrihlasenehoUzivatele()
        If mPravaPrihlasenehoUzivatele Is Nothing Then
            mPravaPrihlasenehoUzivatele = SystemDB.OpravneniUzivatele(clsJadroISKAM.GetJadro.PrihlasenyUzivatel)
            ' DataRowCollection.Find works only on a table that has a primary key; otherwise it
            ' throws MissingPrimaryKeyException. Making column 0 the key is what lets DejPravo
            ' search by right ID. Setting a primary key also requires unique values in that
            ' column, so a right ID repeated in the fetched rows would make this assignment throw.
            mPravaPrihlasenehoUzivatele.PrimaryKey = New DataColumn() {mPravaPrihlasenehoUzivatele.Columns(0)}
        End If
    End Sub
    ''' <summary>
    ''' Answers a rights question for the logged-in user in a fixed order. No user gives False, a
    ''' remote user gives True, offline mode gives True, and only then is the cached table searched.
    ''' Example: prJadro.Modul calls DejPravo(5). An online, non-remote user whose rights rows
    ''' include one keyed 5 gets True; a user without such a row gets False.
    ''' </summary>
    Friend Shared Function DejPravo(ByVal ID As Short) As Boolean
        ' The user is read once, so all of the following checks test the same object even if the
        ' core's logged-in user changes during the call.
        Dim u As clsUzivatel = clsJadroISKAM.GetJadro.PrihlasenyUzivatel
        ' Checked before the remote and offline shortcuts, so with nobody logged in every right is
        ' refused, even in offline mode.
        If u Is Nothing Then Return False
        ' A remote user is granted every right without any lookup, so the cached table is neither
        ' filled nor consulted for that user.
        If u.IsRemote Then Return True
        ' Offline mode also grants every right and skips the lookup. It comes after the null-user
        ' test, so it applies only when someone is logged in.
        If clsCommonSignaler.GetSignaler.Offline Then Return True
        ' Must run before Find on the next line, which would otherwise dereference a table that is
        ' still Nothing on the first real check.
        InitPravaPrihlasenehoUzivatele()
        ' Find returns Nothing when no row carries this key, which becomes False. Any matching row
        ' counts as granted; the other columns of that row are not inspected.
        Return Not mPravaPrihlasenehoUzivatele.Rows.Find(ID) Is Nothing
    End Function
    ''' <summary>
    ''' Variant for an arbitrary user. It keeps the null and remote shortcuts but has no offline
    ''' shortcut and uses no cache. Every call queries OpravneniUzivatele again and builds a fresh
    ''' keyed table, so each check costs one query and reflects whatever the database returns at
    ''' that moment.
    ''' </summary>
    Friend Shared Function DejPravo(ByVal Uzivatel As clsUzivatel, ByVal ID As Short) As Boolean
        ' A Nothing user is refused every right, matching the first overload.
        If Uzivatel Is Nothing Then Return False
        If Uzivatel.IsRemote Then Return True
        Dim sd As DataTable = SystemDB.OpravneniUzivatele(Uzivatel)
        ' Same key setup as the cached path, required for Find. A right ID repeated in this user's
        ' rows would make the assignment throw in the same way.
        sd.PrimaryKey = New DataColumn() {sd.Columns(0)}
        Return Not sd.Rows.Find(ID) Is Nothing
    End Function

    ''' <summary>
    ''' Each shared property returns one instance of its pr* class. A Static local creates the
    ''' instance on the first read and returns the same object afterwards. The pr* classes have no
    ''' fields, so every property read on them goes straight to DejPravo and reflects the session
    ''' and cache at that moment. The property name matches the DLL value of the DejData Skupiny
    ''' rows whose rights the class reads; here that value is Jadro.
    ''' </summary>
    Public Shared ReadOnly Property Jadro() As prJadro
        Get
            ' A Static local with an initializer is initialised only once, with the first
            ' initialisation guarded, so concurrent first reads still receive the same instance.
            Static mJadro As New prJadro
            Return mJadro
        End Get
    End Property
    ''' <summary>
    ''' Same single-instance pattern. prHotel reads rights from groups 7, 18 to 22, 28, 29, 42 and
    ''' 47 of DejData, all of which carry DLL Hotel.
    ''' </summary>
    Public Shared ReadOnly Property Hotel() As prHotel
        Get
            Static mHotel As New prHotel
            Return mHotel
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. The only right read through this instance is 9, the single Prava row of group
    ''' 9, whose DLL is VzdalenaSprava.
    ''' </summary>
    Public Shared ReadOnly Property VzdalenaSprava() As prVzdalenaSprava
        Get
            Static mVzdalenaSprava As New prVzdalenaSprava
            Return mVzdalenaSprava
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. Every right prBanka reads belongs to group 10, the only Skupiny row with DLL
    ''' Banka.
    ''' </summary>
    Public Shared ReadOnly Property Banka() As prBanka
        Get
            Static mBanka As New prBanka
            Return mBanka
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. prPrehledy reads groups 11, 17 and 40, each labelled DLL Prehledy.
    ''' </summary>
    Public Shared ReadOnly Property Prehledy() As prPrehledy
        Get
            Static mPrehledy As New prPrehledy
            Return mPrehledy
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. prNaplanovaneUlohy reads groups 12, 23 and 24, each labelled DLL
    ''' NaplanovaneUlohy.
    ''' </summary>
    Public Shared ReadOnly Property NaplanovaneUlohy() As prNaplanovaneUlohy
        Get
            Static mNaplanovaneUlohy As New prNaplanovaneUlohy
            Return mNaplanovaneUlohy
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. prWeb reads only right 108 of group 39, the single group labelled DLL Web.
    ''' </summary>
    Public Shared ReadOnly Property Web() As prWeb
        Get
            Static mWeb As New prWeb
            Return mWeb
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. prStravovani reads groups 31, 32, 34, 37, 38, 41 and 46, each labelled DLL
    ''' Stravovani.
    ''' </summary>
    Public Shared ReadOnly Property Stravovani() As prStravovani
        Get
            Static mStravovani As New prStravovani
            Return mStravovani
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. prSklady reads groups 35, 36 and 43, each labelled DLL Sklady.
    ''' </summary>
    Public Shared ReadOnly Property Sklady() As prSklady
        Get
            Static mSklady As New prSklady
            Return mSklady
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. The single right read here, 144, is the only Prava row of group 44 (DLL
    ''' ExtQuamelix).
    ''' </summary>
    Public Shared ReadOnly Property ExtQuamelix() As prExtQuamelix
        Get
            Static mExtQuamelix As New prExtQuamelix
            Return mExtQuamelix
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. prExportDoES reads group 48 for its module right and group 49 for its two
    ''' export rights.
    ''' </summary>
    Public Shared ReadOnly Property ExportDoES() As prExportDoES
        Get
            Static mExportDoES As New prExportDoES
            Return mExportDoES
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. The single right read here, 180, is the only Prava row of group 50 (DLL
    ''' MinoNo).
    ''' </summary>
    Public Shared ReadOnly Property MinoNo() As prMinoNo
        Get
            Static mMinoNo As New prMinoNo
            Return mMinoNo
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. The single right read here, 198, is the only Prava row of group 51 (DLL
    ''' ExtNORRONEX).
    ''' </summary>
    Public Shared ReadOnly Property ExtNORRONEX() As prExtNORRONEX
        Get
            Static mExtNORRONEX As New prExtNORRONEX
            Return mExtNORRONEX
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. The single right read here, 200, is the only Prava row of group 52 (DLL
    ''' ExtGoPay).
    ''' </summary>
    Public Shared ReadOnly Property ExtGoPay() As prExtGoPay
        Get
            Static mExtGoPay As New prExtGoPay
            Return mExtGoPay
        End Get
    End Property
    ''' <summary>
    ''' Same pattern. prBooking reads groups 54, 55 and 56, each labelled DLL Booking.
    ''' </summary>
    Public Shared ReadOnly Property Booking() As prBooking
        Get
            Static mBooking As New prBooking
            Return mBooking
        End Get
    End Property

    ''' <summary>
    ''' The Obsolete attribute makes the compiler warn wherever this constructor is called directly.
    ''' Its message says the collection needs the constructor and that instances should be obtained
    ''' through the collection's GetItem. Because the attribute raises a warning rather than an
    ''' error, direct calls still compile.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Boolean value of the assignment, stored in the Hodnota column. The setter writes the column
    ''' only when MenimHodnotuPropertky returns True for the column name and the new value. When it
    ''' returns False, the property exits and the row keeps its previous value.
    ''' </summary>
    Property Hodnota() As Boolean
        Get
            Return Me("Hodnota")
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("Hodnota", value) Then Exit Property
            Me("Hodnota") = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only because it is the row key that GetLoadParams names through PrimaryKeyNameForQuery.
    ''' </summary>
    ReadOnly Property ID() As Short
        Get
            Return Me("ID")
        End Get
    End Property
    ''' <summary>
    ''' ID of the right this record applies to. Its setter uses the same MenimHodnotuPropertky guard
    ''' as Hodnota, so a rejected change leaves the column untouched.
    ''' </summary>
    Property IDPrava() As Short
        Get
            Return Me("IDPrava")
        End Get
        Set(ByVal value As Short)
            If Not MenimHodnotuPropertky("IDPrava", value) Then Exit Property
            Me("IDPrava") = value
        End Set
    End Property
    ''' <summary>
    ''' The getter resolves the stored IDUzivatele through colUzivatele.GetItem; for example, a row
    ''' holding 12 returns colUzivatele.GetItem(12). The setter stores DBNull for Nothing and
    ''' otherwise the user's ID. Unlike Hodnota and IDPrava, it writes the column directly, without
    ''' the MenimHodnotuPropertky check. TranslateColumnNameToProperty links the IDUzivatele column
    ''' back to this property name.
    ''' </summary>
    Public Property Uzivatel() As clsUzivatel
        Get
            If Me("IDUzivatele") Is Nothing Then
                Return Nothing
            Else
                Return colUzivatele.GetItem(Me("IDUzivatele"))
            End If
        End Get
        Set(ByVal Value As clsUzivatel)
            If Value Is Nothing Then
                Me("IDUzivatele") = DBNull.Value
            Else
                Me("IDUzivatele") = Value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' Group counterpart of Uzivatel. The getter looks the stored IDUzivateleSkupiny up in
    ''' colUzivateleSkupiny. The setter writes DBNull for Nothing and otherwise the group's ID, also
    ''' without the MenimHodnotuPropertky check. TranslateColumnNameToProperty maps the column to
    ''' this property.
    ''' </summary>
    Public Property UzivateleSkupina() As clsUzivateleSkupina
        Get
            If Me("IDUzivateleSkupiny") Is Nothing Then
                Return Nothing
            Else
                Return colUzivateleSkupiny.GetItem(Me("IDUzivateleSkupiny"))
            End If
        End Get
        Set(ByVal Value As clsUzivateleSkupina)
            If Value Is Nothing Then
                Me("IDUzivateleSkupiny") = DBNull.Value
            Else
                Me("IDUzivateleSkupiny") = Value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' Change timestamp read straight from the row. GetLoadParams declares the column through
    ''' HasColumnZmeneno, and no setter exists here.
    ''' </summary>
    ReadOnly Property Zmeneno() As DateTime
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    ''' <summary>
    ''' The user who last changed the record, resolved from the Zmenil column through
    ''' colUzivatele.GetItem. GetLoadParams declares the column through HasColumnZmenil.
    ''' </summary>
    <PopisParametru(102)>
    ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' Tells the base class which property names correspond to a column. The two foreign-key
    ''' columns map to their object properties, and every other column maps to a property of the
    ''' same name. Example: "IDUzivatele" gives {"Uzivatel"}, while "Hodnota" gives {"Hodnota"}. The
    ''' result is an array, but every case here yields exactly one name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivatele"
                Return New String() {"Uzivatel"}
            Case "IDUzivateleSkupiny"
                Return New String() {"UzivateleSkupina"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
    ''' <summary>
    ''' Builds the complete load description for this class. It supplies the full-load query, the
    ''' schema-only initial query, the key column, the connection, table and collection names, and
    ''' flags for the Hodnota, Zmenil and Zmeneno columns. It then passes the result through
    ''' UpravLoadParams before returning it.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        ' The always-true condition means any condition appended with AND still forms valid SQL.
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Opravneni WHERE 1=1"
        ' TOP 0 returns the column structure with no rows, so the initial load produces an empty
        ' table of the right shape.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Opravneni"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        ' UpravLoadParams assigns this same value again a few lines later.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "Opravneni"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colOpravneni"
        ' Runs after every assignment above, so the hook has the final say on any field it
        ' changes.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    ''' <summary>
    ''' Returns a fixed XML document with two kinds of records. Skupiny records (ID, DLL, Poradi,
    ''' NazevROOS) define groups labelled with a DLL value. Prava records (ID, IDSkupiny, NazevROOS)
    ''' attach a right ID to a group through IDSkupiny. The Prava IDs are the numbers the pr*
    ''' properties pass to DejPravo. Example: right 6 has IDSkupiny 7, whose Skupiny row has DLL
    ''' Hotel, and prHotel.Modul calls DejPravo(6).
    ''' </summary>
    Friend Shared Function DejData() As String
        ' The root and the repeated element names follow the layout DataSet.WriteXml produces for
        ' a data set named NewDataSet with tables Skupiny and Prava. Group IDs run from 4 to 56
        ' with 25 to 27 absent. Group 33 has no Prava rows. Prava IDs ascend but skip 99, 113,
        ' 114, 121, 123, 146, 172 and 196.
        Return "<NewDataSet>" & _
"<Skupiny>" & _
"<ID>4</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>2</Poradi>" & _
"<NazevROOS>243</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>5</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3874</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>6</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>0</Poradi>" & _
"<NazevROOS>3857</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>7</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>0</Poradi>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>8</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>5</Poradi>" & _
"<NazevROOS>680</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>9</ID>" & _
"<DLL>VzdalenaSprava</DLL>" & _
"<Poradi>0</Poradi>" & _
"<NazevROOS>338</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>10</ID>" & _
"<DLL>Banka</DLL>" & _
"<Poradi>0</Poradi>" & _
"<NazevROOS>433</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>11</ID>" & _
"<DLL>Prehledy</DLL>" & _
"<Poradi>0</Poradi>" & _
"<NazevROOS>163</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>12</ID>" & _
"<DLL>NaplanovaneUlohy</DLL>" & _
"<Poradi>0</Poradi>" & _
"<NazevROOS>717</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>13</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>7</Poradi>" & _
"<NazevROOS>3311</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>14</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>6</Poradi>" & _
"<NazevROOS>3690</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>15</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>3</Poradi>" & _
"<NazevROOS>477</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>16</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>4</Poradi>" & _
"<NazevROOS>3871</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>17</ID>" & _
"<DLL>Prehledy</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>164</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>18</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>2</Poradi>" & _
"<NazevROOS>623</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>19</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>588</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>20</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>6</Poradi>" & _
"<NazevROOS>3311</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>21</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>4</Poradi>" & _
"<NazevROOS>65</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>22</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>3</Poradi>" & _
"<NazevROOS>50</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>23</ID>" & _
"<DLL>NaplanovaneUlohy</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3934</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>24</ID>" & _
"<DLL>NaplanovaneUlohy</DLL>" & _
"<Poradi>2</Poradi>" & _
"<NazevROOS>3935</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>28</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>655</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>29</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3622</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>30</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>8</Poradi>" & _
"<NazevROOS>75</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>31</ID>" & _
"<DLL>Stravovani</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3042</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>32</ID>" & _
"<DLL>Stravovani</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3311</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>33</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>606</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>34</ID>" & _
"<DLL>Stravovani</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3219</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>35</ID>" & _
"<DLL>Sklady</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>294</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>36</ID>" & _
"<DLL>Sklady</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3311</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>37</ID>" & _
"<DLL>Stravovani</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>2068</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>38</ID>" & _
"<DLL>Stravovani</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>355</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>39</ID>" & _
"<DLL>Web</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3622</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>40</ID>" & _
"<DLL>Prehledy</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>4445</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>41</ID>" & _
"<DLL>Stravovani</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>1736</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>42</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>5</Poradi>" & _
"<NazevROOS>1290</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>43</ID>" & _
"<DLL>Sklady</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>295</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>44</ID>" & _
"<DLL>ExtQuamelix</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>42</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>45</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>606</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>46</ID>" & _
"<DLL>Stravovani</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>4989</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>47</ID>" & _
"<DLL>Hotel</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>592</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>48</ID>" & _
"<DLL>ExportDoES</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>49</ID>" & _
"<DLL>ExportDoES</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>89</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>50</ID>" & _
"<DLL>MinoNo</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3753</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>51</ID>" & _
"<DLL>ExtNORRONEX</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>43</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>52</ID>" & _
"<DLL>ExtGoPay</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>5375</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>53</ID>" & _
"<DLL>Jadro</DLL>" & _
"<Poradi>9</Poradi>" & _
"<NazevROOS>5338</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>54</ID>" & _
"<DLL>Booking</DLL>" & _
"<Poradi>0</Poradi>" & _
"<NazevROOS>5402</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>55</ID>" & _
"<DLL>Booking</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>3311</NazevROOS>" & _
"</Skupiny>" & _
"<Skupiny>" & _
"<ID>56</ID>" & _
"<DLL>Booking</DLL>" & _
"<Poradi>1</Poradi>" & _
"<NazevROOS>2567</NazevROOS>" & _
"</Skupiny>" & _
"<Prava>" & _
"<ID>1</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>156</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>2</ID>" & _
"<IDSkupiny>4</IDSkupiny>" & _
"<NazevROOS>159</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>3</ID>" & _
"<IDSkupiny>4</IDSkupiny>" & _
"<NazevROOS>158</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>4</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>155</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>5</ID>" & _
"<IDSkupiny>6</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>6</ID>" & _
"<IDSkupiny>7</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>7</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>2349</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>8</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>2350</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>9</ID>" & _
"<IDSkupiny>9</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>10</ID>" & _
"<IDSkupiny>10</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>11</ID>" & _
"<IDSkupiny>11</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>12</ID>" & _
"<IDSkupiny>12</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>13</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>3864</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>14</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>1275</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>15</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>3863</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>16</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>279</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>17</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>51</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>18</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>387</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>19</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>405</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>20</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>1435</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>21</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>1436</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>22</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>413</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>23</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>3865</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>24</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>3866</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>25</ID>" & _
"<IDSkupiny>15</IDSkupiny>" & _
"<NazevROOS>3867</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>26</ID>" & _
"<IDSkupiny>15</IDSkupiny>" & _
"<NazevROOS>2468</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>27</ID>" & _
"<IDSkupiny>16</IDSkupiny>" & _
"<NazevROOS>3868</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>28</ID>" & _
"<IDSkupiny>16</IDSkupiny>" & _
"<NazevROOS>3869</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>29</ID>" & _
"<IDSkupiny>4</IDSkupiny>" & _
"<NazevROOS>1424</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>30</ID>" & _
"<IDSkupiny>16</IDSkupiny>" & _
"<NazevROOS>3872</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>31</ID>" & _
"<IDSkupiny>16</IDSkupiny>" & _
"<NazevROOS>3873</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>32</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>1637</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>33</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4442</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>34</ID>" & _
"<IDSkupiny>17</IDSkupiny>" & _
"<NazevROOS>164</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>35</ID>" & _
"<IDSkupiny>17</IDSkupiny>" & _
"<NazevROOS>495</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>36</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>983</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>37</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>1743</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>38</ID>" & _
"<IDSkupiny>19</IDSkupiny>" & _
"<NazevROOS>582</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>39</ID>" & _
"<IDSkupiny>19</IDSkupiny>" & _
"<NazevROOS>3881</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>40</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>560</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>41</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>561</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>42</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>3773</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>43</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>3882</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>44</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>3883</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>45</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>2252</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>46</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>2253</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>47</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>3884</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>48</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>3885</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>49</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>2715</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>50</ID>" & _
"<IDSkupiny>22</IDSkupiny>" & _
"<NazevROOS>3888</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>51</ID>" & _
"<IDSkupiny>22</IDSkupiny>" & _
"<NazevROOS>3889</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>52</ID>" & _
"<IDSkupiny>22</IDSkupiny>" & _
"<NazevROOS>3890</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>53</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>3891</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>54</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>2928</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>55</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>2716</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>56</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>3912</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>57</ID>" & _
"<IDSkupiny>15</IDSkupiny>" & _
"<NazevROOS>3913</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>58</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>1493</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>59</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>2752</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>60</ID>" & _
"<IDSkupiny>23</IDSkupiny>" & _
"<NazevROOS>718</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>61</ID>" & _
"<IDSkupiny>23</IDSkupiny>" & _
"<NazevROOS>719</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>62</ID>" & _
"<IDSkupiny>24</IDSkupiny>" & _
"<NazevROOS>3935</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>63</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>3944</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>64</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>1130</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>65</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>1129</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>66</ID>" & _
"<IDSkupiny>10</IDSkupiny>" & _
"<NazevROOS>3672</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>67</ID>" & _
"<IDSkupiny>10</IDSkupiny>" & _
"<NazevROOS>434</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>68</ID>" & _
"<IDSkupiny>10</IDSkupiny>" & _
"<NazevROOS>3673</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>69</ID>" & _
"<IDSkupiny>16</IDSkupiny>" & _
"<NazevROOS>3969</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>70</ID>" & _
"<IDSkupiny>16</IDSkupiny>" & _
"<NazevROOS>3970</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>71</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>1134</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>72</ID>" & _
"<IDSkupiny>28</IDSkupiny>" & _
"<NazevROOS>3975</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>73</ID>" & _
"<IDSkupiny>29</IDSkupiny>" & _
"<NazevROOS>2574</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>74</ID>" & _
"<IDSkupiny>28</IDSkupiny>" & _
"<NazevROOS>4000</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>75</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4029</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>76</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>4037</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>77</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>4038</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>78</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>1092</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>79</ID>" & _
"<IDSkupiny>22</IDSkupiny>" & _
"<NazevROOS>1157</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>80</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>843</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>81</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>922</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>82</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>75</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>83</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>1117</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>84</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>1116</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>85</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4088</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>86</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>1437</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>87</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4166</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>88</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>4168</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>89</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>4171</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>90</ID>" & _
"<IDSkupiny>31</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>91</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>3882</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>92</ID>" & _
"<IDSkupiny>45</IDSkupiny>" & _
"<NazevROOS>4197</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>93</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>4214</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>94</ID>" & _
"<IDSkupiny>34</IDSkupiny>" & _
"<NazevROOS>4202</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>95</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>4219</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>96</ID>" & _
"<IDSkupiny>35</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>97</ID>" & _
"<IDSkupiny>36</IDSkupiny>" & _
"<NazevROOS>3882</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>98</ID>" & _
"<IDSkupiny>37</IDSkupiny>" & _
"<NazevROOS>2068</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>100</ID>" & _
"<IDSkupiny>38</IDSkupiny>" & _
"<NazevROOS>4328</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>101</ID>" & _
"<IDSkupiny>36</IDSkupiny>" & _
"<NazevROOS>4389</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>102</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4395</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>103</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4396</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>104</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4400</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>105</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4398</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>106</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4399</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>107</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4397</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>108</ID>" & _
"<IDSkupiny>39</IDSkupiny>" & _
"<NazevROOS>1251</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>109</ID>" & _
"<IDSkupiny>40</IDSkupiny>" & _
"<NazevROOS>4446</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>110</ID>" & _
"<IDSkupiny>28</IDSkupiny>" & _
"<NazevROOS>4449</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>111</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4464</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>112</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4466</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>115</ID>" & _
"<IDSkupiny>40</IDSkupiny>" & _
"<NazevROOS>499</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>116</ID>" & _
"<IDSkupiny>40</IDSkupiny>" & _
"<NazevROOS>4475</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>117</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4496</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>118</ID>" & _
"<IDSkupiny>10</IDSkupiny>" & _
"<NazevROOS>3882</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>119</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>4530</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>120</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>4532</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>122</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>4539</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>124</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4540</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>125</ID>" & _
"<IDSkupiny>41</IDSkupiny>" & _
"<NazevROOS>1727</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>126</ID>" & _
"<IDSkupiny>41</IDSkupiny>" & _
"<NazevROOS>1736</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>127</ID>" & _
"<IDSkupiny>41</IDSkupiny>" & _
"<NazevROOS>3446</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>128</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>4596</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>129</ID>" & _
"<IDSkupiny>30</IDSkupiny>" & _
"<NazevROOS>4597</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>130</ID>" & _
"<IDSkupiny>22</IDSkupiny>" & _
"<NazevROOS>4618</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>131</ID>" & _
"<IDSkupiny>45</IDSkupiny>" & _
"<NazevROOS>4631</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>132</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>274</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>133</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>1632</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>134</ID>" & _
"<IDSkupiny>42</IDSkupiny>" & _
"<NazevROOS>4717</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>135</ID>" & _
"<IDSkupiny>42</IDSkupiny>" & _
"<NazevROOS>4718</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>136</ID>" & _
"<IDSkupiny>10</IDSkupiny>" & _
"<NazevROOS>4794</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>137</ID>" & _
"<IDSkupiny>42</IDSkupiny>" & _
"<NazevROOS>1453</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>138</ID>" & _
"<IDSkupiny>42</IDSkupiny>" & _
"<NazevROOS>1297</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>139</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>1618</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>140</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>4821</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>141</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>4836</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>142</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>4837</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>143</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>4869</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>144</ID>" & _
"<IDSkupiny>44</IDSkupiny>" & _
"<NazevROOS>4883</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>145</ID>" & _
"<IDSkupiny>37</IDSkupiny>" & _
"<NazevROOS>4919</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>147</ID>" & _
"<IDSkupiny>38</IDSkupiny>" & _
"<NazevROOS>1725</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>148</ID>" & _
"<IDSkupiny>38</IDSkupiny>" & _
"<NazevROOS>3445</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>149</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>2123</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>150</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>3218</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>151</ID>" & _
"<IDSkupiny>38</IDSkupiny>" & _
"<NazevROOS>2128</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>152</ID>" & _
"<IDSkupiny>38</IDSkupiny>" & _
"<NazevROOS>4815</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>153</ID>" & _
"<IDSkupiny>43</IDSkupiny>" & _
"<NazevROOS>4944</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>154</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>1654</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>155</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4973</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>156</ID>" & _
"<IDSkupiny>46</IDSkupiny>" & _
"<NazevROOS>4987</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>157</ID>" & _
"<IDSkupiny>46</IDSkupiny>" & _
"<NazevROOS>4988</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>158</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>4301</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>159</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>4243</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>160</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>4990</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>161</ID>" & _
"<IDSkupiny>32</IDSkupiny>" & _
"<NazevROOS>3048</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>162</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>4991</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>163</ID>" & _
"<IDSkupiny>47</IDSkupiny>" & _
"<NazevROOS>4534</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>164</ID>" & _
"<IDSkupiny>47</IDSkupiny>" & _
"<NazevROOS>5047</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>165</ID>" & _
"<IDSkupiny>47</IDSkupiny>" & _
"<NazevROOS>1157</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>166</ID>" & _
"<IDSkupiny>47</IDSkupiny>" & _
"<NazevROOS>5065</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>167</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>5048</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>168</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>4107</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>169</ID>" & _
"<IDSkupiny>48</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>170</ID>" & _
"<IDSkupiny>49</IDSkupiny>" & _
"<NazevROOS>5050</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>171</ID>" & _
"<IDSkupiny>49</IDSkupiny>" & _
"<NazevROOS>5051</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>173</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>5069</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>174</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>5070</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>175</ID>" & _
"<IDSkupiny>22</IDSkupiny>" & _
"<NazevROOS>5101</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>176</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>5105</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>177</ID>" & _
"<IDSkupiny>45</IDSkupiny>" & _
"<NazevROOS>1649</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>178</ID>" & _
"<IDSkupiny>15</IDSkupiny>" & _
"<NazevROOS>5111</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>179</ID>" & _
"<IDSkupiny>28</IDSkupiny>" & _
"<NazevROOS>5116</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>180</ID>" & _
"<IDSkupiny>50</IDSkupiny>" & _
"<NazevROOS>387</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>181</ID>" & _
"<IDSkupiny>38</IDSkupiny>" & _
"<NazevROOS>5129</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>182</ID>" & _
"<IDSkupiny>36</IDSkupiny>" & _
"<NazevROOS>5131</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>183</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>1646</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>184</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>5143</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>185</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>5145</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>186</ID>" & _
"<IDSkupiny>47</IDSkupiny>" & _
"<NazevROOS>5153</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>187</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>5179</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>188</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>5184</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>189</ID>" & _
"<IDSkupiny>47</IDSkupiny>" & _
"<NazevROOS>2265</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>190</ID>" & _
"<IDSkupiny>14</IDSkupiny>" & _
"<NazevROOS>5297</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>191</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>5310</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>192</ID>" & _
"<IDSkupiny>28</IDSkupiny>" & _
"<NazevROOS>5311</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>193</ID>" & _
"<IDSkupiny>19</IDSkupiny>" & _
"<NazevROOS>5318</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>194</ID>" & _
"<IDSkupiny>5</IDSkupiny>" & _
"<NazevROOS>5320</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>195</ID>" & _
"<IDSkupiny>18</IDSkupiny>" & _
"<NazevROOS>5329</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>197</ID>" & _
"<IDSkupiny>20</IDSkupiny>" & _
"<NazevROOS>5350</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>198</ID>" & _
"<IDSkupiny>51</IDSkupiny>" & _
"<NazevROOS>5358</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>199</ID>" & _
"<IDSkupiny>10</IDSkupiny>" & _
"<NazevROOS>4531</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>200</ID>" & _
"<IDSkupiny>52</IDSkupiny>" & _
"<NazevROOS>5382</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>201</ID>" & _
"<IDSkupiny>21</IDSkupiny>" & _
"<NazevROOS>5442</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>202</ID>" & _
"<IDSkupiny>53</IDSkupiny>" & _
"<NazevROOS>5338</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>203</ID>" & _
"<IDSkupiny>8</IDSkupiny>" & _
"<NazevROOS>5471</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>204</ID>" & _
"<IDSkupiny>16</IDSkupiny>" & _
"<NazevROOS>4816</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>205</ID>" & _
"<IDSkupiny>53</IDSkupiny>" & _
"<NazevROOS>5477</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>206</ID>" & _
"<IDSkupiny>53</IDSkupiny>" & _
"<NazevROOS>5388</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>207</ID>" & _
"<IDSkupiny>13</IDSkupiny>" & _
"<NazevROOS>5484</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>208</ID>" & _
"<IDSkupiny>54</IDSkupiny>" & _
"<NazevROOS>3859</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>209</ID>" & _
"<IDSkupiny>55</IDSkupiny>" & _
"<NazevROOS>5403</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>210</ID>" & _
"<IDSkupiny>55</IDSkupiny>" & _
"<NazevROOS>5430</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>211</ID>" & _
"<IDSkupiny>55</IDSkupiny>" & _
"<NazevROOS>5494</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>212</ID>" & _
"<IDSkupiny>55</IDSkupiny>" & _
"<NazevROOS>5462</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>213</ID>" & _
"<IDSkupiny>55</IDSkupiny>" & _
"<NazevROOS>5466</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>214</ID>" & _
"<IDSkupiny>56</IDSkupiny>" & _
"<NazevROOS>5496</NazevROOS>" & _
"</Prava>" & _
"<Prava>" & _
"<ID>215</ID>" & _
"<IDSkupiny>56</IDSkupiny>" & _
"<NazevROOS>5431</NazevROOS>" & _
"</Prava>" & _
"</NewDataSet>"
    End Function

#Region "PRAVA"
    ''' <summary>
    ''' Core rights. Each property returns DejPravo for one fixed right ID and holds no state. The
    ''' nested classes call the containing class's Friend Shared DejPravo unqualified, which a
    ''' nested type may do. The properties are laid out in runs that follow the groups of DejData:
    ''' group 6, then groups 5, 45, 4, 15, 16, 8, 14, 13, 30 and 53. All of these groups are
    ''' labelled DLL Jadro.
    ''' </summary>
    Public Class prJadro
        ''' <summary>
        ''' Right 5 is the only Prava row of group 6.
        ''' </summary>
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(5)
            End Get
        End Property
        ''' <summary>
        ''' Right 154 opens the run of group-5 rights (154, 1, 194, 4, 174, 32, 15, 191, 173). The
        ''' run ends at ZobrazitStudijniInformace and covers every Prava row of that group.
        ''' </summary>
        Public ReadOnly Property OdstranovacDuplicit() As Boolean
            Get
                Return DejPravo(154)
            End Get
        End Property
        Public ReadOnly Property OsobniUdaje() As Boolean
            Get
                Return DejPravo(1)
            End Get
        End Property
        Public ReadOnly Property PovolitResetovaniHesla() As Boolean
            Get
                Return DejPravo(194)
            End Get
        End Property
        Public ReadOnly Property ZalozitNovehoKlienta() As Boolean
            Get
                Return DejPravo(4)
            End Get
        End Property
        Public ReadOnly Property ZobrazitBankovniInformace() As Boolean
            Get
                Return DejPravo(174)
            End Get
        End Property
        Public ReadOnly Property ZobrazitKonto() As Boolean
            Get
                Return DejPravo(32)
            End Get
        End Property
        Public ReadOnly Property ZobrazitOsobniUdaje() As Boolean
            Get
                Return DejPravo(15)
            End Get
        End Property
        Public ReadOnly Property ZobrazitRC() As Boolean
            Get
                Return DejPravo(191)
            End Get
        End Property
        Public ReadOnly Property ZobrazitStudijniInformace() As Boolean
            Get
                Return DejPravo(173)
            End Get
        End Property
        ''' <summary>
        ''' Rights 131, 177 and 92 are the three Prava rows of group 45. MenitHlavickuDokladu,
        ''' RusitDoklady and VystavitNa read them in that order.
        ''' </summary>
        Public ReadOnly Property MenitHlavickuDokladu() As Boolean
            Get
                Return DejPravo(131)
            End Get
        End Property
        Public ReadOnly Property RusitDoklady() As Boolean
            Get
                Return DejPravo(177)
            End Get
        End Property
        Public ReadOnly Property VystavitNa() As Boolean
            Get
                Return DejPravo(92)
            End Get
        End Property
        ''' <summary>
        ''' Rights 2, 3 and 29, read by this property and the next two, are all the Prava rows of
        ''' group 4.
        ''' </summary>
        Public ReadOnly Property EditovatFirmy() As Boolean
            Get
                Return DejPravo(2)
            End Get
        End Property
        Public ReadOnly Property NovaFirma() As Boolean
            Get
                Return DejPravo(3)
            End Get
        End Property
        Public ReadOnly Property ZobrazovatFirmy() As Boolean
            Get
                Return DejPravo(29)
            End Get
        End Property
        ''' <summary>
        ''' PriraditKartu through ZobrazovatKarty read rights 178, 57, 25 and 26, the four Prava
        ''' rows of group 15.
        ''' </summary>
        Public ReadOnly Property PriraditKartu() As Boolean
            Get
                Return DejPravo(178)
            End Get
        End Property
        Public ReadOnly Property SimulaceNacteniKarty() As Boolean
            Get
                Return DejPravo(57)
            End Get
        End Property
        Public ReadOnly Property VytvoritKartu() As Boolean
            Get
                Return DejPravo(25)
            End Get
        End Property
        Public ReadOnly Property ZobrazovatKarty() As Boolean
            Get
                Return DejPravo(26)
            End Get
        End Property
        ''' <summary>
        ''' Dojezdnosti through ZobrazitObce read rights 204, 30, 28, 69, 27, 70 and 31, the seven
        ''' Prava rows of group 16.
        ''' </summary>
        Public ReadOnly Property Dojezdnosti() As Boolean
            Get
                Return DejPravo(204)
            End Get
        End Property
        Public ReadOnly Property EditovatObce() As Boolean
            Get
                Return DejPravo(30)
            End Get
        End Property
        Public ReadOnly Property EditovatStaty() As Boolean
            Get
                Return DejPravo(28)
            End Get
        End Property
        Public ReadOnly Property VytvoritDomaciObce() As Boolean
            Get
                Return DejPravo(69)
            End Get
        End Property
        Public ReadOnly Property VytvoritNovyStat() As Boolean
            Get
                Return DejPravo(27)
            End Get
        End Property
        Public ReadOnly Property VytvoritZahranicniObec() As Boolean
            Get
                Return DejPravo(70)
            End Get
        End Property
        Public ReadOnly Property ZobrazitObce() As Boolean
            Get
                Return DejPravo(31)
            End Get
        End Property
        ''' <summary>
        ''' MenitDUZPPoUhrazeniPohledavky through ZadavatRucniPohledavkyPriNabijeni read rights 203,
        ''' 77, 76, 184, 8, 185, 63, 7 and 143, which make up group 8.
        ''' </summary>
        Public ReadOnly Property MenitDUZPPoUhrazeniPohledavky() As Boolean
            Get
                Return DejPravo(203)
            End Get
        End Property
        Public ReadOnly Property MenitDUZPZdrojProvoz() As Boolean
            Get
                Return DejPravo(77)
            End Get
        End Property
        Public ReadOnly Property MenitSplatnost() As Boolean
            Get
                Return DejPravo(76)
            End Get
        End Property
        Public ReadOnly Property MenitTerminalPohledavky() As Boolean
            Get
                Return DejPravo(184)
            End Get
        End Property
        Public ReadOnly Property NastavovatRucniPohledavky() As Boolean
            Get
                Return DejPravo(8)
            End Get
        End Property
        Public ReadOnly Property PrevestPohledavkuNaHotove() As Boolean
            Get
                Return DejPravo(185)
            End Get
        End Property
        Public ReadOnly Property StornovatPohledavky() As Boolean
            Get
                Return DejPravo(63)
            End Get
        End Property
        Public ReadOnly Property VkladatRucniPohledavky() As Boolean
            Get
                Return DejPravo(7)
            End Get
        End Property
        Public ReadOnly Property ZadavatRucniPohledavkyPriNabijeni() As Boolean
            Get
                Return DejPravo(143)
            End Get
        End Property
        ''' <summary>
        ''' FakturovatVsechnyBloky through ZobrazitPrehledDokladu read rights 190, 80, 21, 20, 24,
        ''' 183, 86 and 22, which make up group 14.
        ''' </summary>
        Public ReadOnly Property FakturovatVsechnyBloky() As Boolean
            Get
                Return DejPravo(190)
            End Get
        End Property
        Public ReadOnly Property PredpisyAUhrady() As Boolean
            Get
                Return DejPravo(80)
            End Get
        End Property
        Public ReadOnly Property RusitUzaverky() As Boolean
            Get
                Return DejPravo(21)
            End Get
        End Property
        Public ReadOnly Property VytvaretUzaverky() As Boolean
            Get
                Return DejPravo(20)
            End Get
        End Property
        Public ReadOnly Property VytvoritNovyZdroj() As Boolean
            Get
                Return DejPravo(24)
            End Get
        End Property
        Public ReadOnly Property ZadavatRucniAviza() As Boolean
            Get
                Return DejPravo(183)
            End Get
        End Property
        Public ReadOnly Property ZobrazitFakturaci() As Boolean
            Get
                Return DejPravo(86)
            End Get
        End Property
        Public ReadOnly Property ZobrazitPrehledDokladu() As Boolean
            Get
                Return DejPravo(22)
            End Get
        End Property
        ''' <summary>
        ''' BeziciTerminaly through ZobrazitOpravneniKProvozum read the thirteen rights of group 13:
        ''' 132, 19, 23, 207, 119, 14, 89, 18, 16, 17, 140, 13 and 88.
        ''' </summary>
        Public ReadOnly Property BeziciTerminaly() As Boolean
            Get
                Return DejPravo(132)
            End Get
        End Property
        Public ReadOnly Property EditorSablonDokladu() As Boolean
            Get
                Return DejPravo(19)
            End Get
        End Property
        Public ReadOnly Property EditovatUzivatele() As Boolean
            Get
                Return DejPravo(23)
            End Get
        End Property
        Public ReadOnly Property NastaveniAktualizaceISKAMu() As Boolean
            Get
                Return DejPravo(207)
            End Get
        End Property
        Public ReadOnly Property NastaveniHodnotSazebDPH() As Boolean
            Get
                Return DejPravo(119)
            End Get
        End Property
        ''' <summary>
        ''' Right 14, which decides who may set permissions, is checked through the same DejPravo
        ''' path as every other right. It is therefore also granted automatically to a remote user
        ''' and in offline mode.
        ''' </summary>
        Public ReadOnly Property NastavitOpravneni() As Boolean
            Get
                Return DejPravo(14)
            End Get
        End Property
        Public ReadOnly Property NastavitOpravneniKProvozum() As Boolean
            Get
                Return DejPravo(89)
            End Get
        End Property
        Public ReadOnly Property NastavitParametry() As Boolean
            Get
                Return DejPravo(18)
            End Get
        End Property
        Public ReadOnly Property SpravaDatabazi() As Boolean
            Get
                Return DejPravo(16)
            End Get
        End Property
        Public ReadOnly Property StrukturaOrganizace() As Boolean
            Get
                Return DejPravo(17)
            End Get
        End Property
        Public ReadOnly Property TestLocalDB() As Boolean
            Get
                Return DejPravo(140)
            End Get
        End Property
        Public ReadOnly Property ZobrazitOpravneni() As Boolean
            Get
                Return DejPravo(13)
            End Get
        End Property
        Public ReadOnly Property ZobrazitOpravneniKProvozum() As Boolean
            Get
                Return DejPravo(88)
            End Get
        End Property
        ''' <summary>
        ''' DialogPokladna through ZadavatVyberHotovosti read the twelve rights of group 30: 82, 85,
        ''' 84, 83, 107, 103, 105, 106, 104, 129, 102 and 33.
        ''' </summary>
        Public ReadOnly Property DialogPokladna() As Boolean
            Get
                Return DejPravo(82)
            End Get
        End Property
        Public ReadOnly Property DotacePokladny() As Boolean
            Get
                Return DejPravo(85)
            End Get
        End Property
        Public ReadOnly Property OdvadetTrzbu() As Boolean
            Get
                Return DejPravo(84)
            End Get
        End Property
        Public ReadOnly Property PrevzitSmenu() As Boolean
            Get
                Return DejPravo(83)
            End Get
        End Property
        Public ReadOnly Property ZadavatOdepsaniDluhu() As Boolean
            Get
                Return DejPravo(107)
            End Get
        End Property
        Public ReadOnly Property ZadavatPlatbyKartou() As Boolean
            Get
                Return DejPravo(103)
            End Get
        End Property
        Public ReadOnly Property ZadavatPlatbyPostovniPoukazkou() As Boolean
            Get
                Return DejPravo(105)
            End Get
        End Property
        Public ReadOnly Property ZadavatPlatbySlozenkou() As Boolean
            Get
                Return DejPravo(106)
            End Get
        End Property
        Public ReadOnly Property ZadavatPlatbyZeMzdy() As Boolean
            Get
                Return DejPravo(104)
            End Get
        End Property
        Public ReadOnly Property ZadavatPozadavkyNaUhrady() As Boolean
            Get
                Return DejPravo(129)
            End Get
        End Property
        Public ReadOnly Property ZadavatVkladHotovosti() As Boolean
            Get
                Return DejPravo(102)
            End Get
        End Property
        Public ReadOnly Property ZadavatVyberHotovosti() As Boolean
            Get
                Return DejPravo(33)
            End Get
        End Property
        ''' <summary>
        ''' The last three Jadro rights, 205, 206 and 202, are the Prava rows of group 53.
        ''' </summary>
        Public ReadOnly Property EditaceKurzu() As Boolean
            Get
                Return DejPravo(205)
            End Get
        End Property
        Public ReadOnly Property NastaveniMen() As Boolean
            Get
                Return DejPravo(206)
            End Get
        End Property
        Public ReadOnly Property Smenarna() As Boolean
            Get
                Return DejPravo(202)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Hotel rights. The properties follow the same one-ID-per-property pattern and run through the
    ''' DejData groups in this order: 7, 19, 28, 29, 47, 18, 22, 21, 42 and 20. All of these groups
    ''' are labelled DLL Hotel. Group 33 also carries DLL Hotel but has no Prava rows, so no
    ''' property here reads it.
    ''' </summary>
    Public Class prHotel
        ''' <summary>
        ''' Right 6 is the only Prava row of group 7.
        ''' </summary>
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(6)
            End Get
        End Property
        ''' <summary>
        ''' ObjednavkyUbytovani, RezervaceNaKapacitu and VyuctovatBezPokoje read rights 38, 39 and
        ''' 193, the whole of group 19.
        ''' </summary>
        Public ReadOnly Property ObjednavkyUbytovani() As Boolean
            Get
                Return DejPravo(38)
            End Get
        End Property
        Public ReadOnly Property RezervaceNaKapacitu() As Boolean
            Get
                Return DejPravo(39)
            End Get
        End Property
        Public ReadOnly Property VyuctovatBezPokoje() As Boolean
            Get
                Return DejPravo(193)
            End Get
        End Property
        ''' <summary>
        ''' EditovatPokoj through ZobrazitPokoj read rights 110, 192, 72, 74 and 179, which make up
        ''' group 28.
        ''' </summary>
        Public ReadOnly Property EditovatPokoj() As Boolean
            Get
                Return DejPravo(110)
            End Get
        End Property
        Public ReadOnly Property MimoProvozKratkodobe() As Boolean
            Get
                Return DejPravo(192)
            End Get
        End Property
        Public ReadOnly Property PridatAtributPokoje() As Boolean
            Get
                Return DejPravo(72)
            End Get
        End Property
        Public ReadOnly Property RusitPokoje() As Boolean
            Get
                Return DejPravo(74)
            End Get
        End Property
        Public ReadOnly Property ZobrazitPokoj() As Boolean
            Get
                Return DejPravo(179)
            End Get
        End Property
        ''' <summary>
        ''' Right 73 is the only Prava row of group 29.
        ''' </summary>
        Public ReadOnly Property ZachovatTypOsoby() As Boolean
            Get
                Return DejPravo(73)
            End Get
        End Property
        ''' <summary>
        ''' AutomatickeSluzbyKatalog through ZobrazeniTypu read rights 165, 163, 186, 189, 166 and
        ''' 164, which make up group 47.
        ''' </summary>
        Public ReadOnly Property AutomatickeSluzbyKatalog() As Boolean
            Get
                Return DejPravo(165)
            End Get
        End Property
        Public ReadOnly Property Elektromery() As Boolean
            Get
                Return DejPravo(163)
            End Get
        End Property
        Public ReadOnly Property HlavickyExportuProCP() As Boolean
            Get
                Return DejPravo(186)
            End Get
        End Property
        Public ReadOnly Property NastaveniAllotmentu() As Boolean
            Get
                Return DejPravo(189)
            End Get
        End Property
        Public ReadOnly Property PokojeAKapacity() As Boolean
            Get
                Return DejPravo(166)
            End Get
        End Property
        Public ReadOnly Property ZobrazeniTypu() As Boolean
            Get
                Return DejPravo(164)
            End Get
        End Property
        ''' <summary>
        ''' DetailUbytovani through ZrusitVyuctovani read the nineteen rights of group 18, starting
        ''' with 53 and ending with 139. This is the largest group in DejData.
        ''' </summary>
        Public ReadOnly Property DetailUbytovani() As Boolean
            Get
                Return DejPravo(53)
            End Get
        End Property
        Public ReadOnly Property ExportProPolicii() As Boolean
            Get
                Return DejPravo(162)
            End Get
        End Property
        Public ReadOnly Property MenitCastkuVyuctovani() As Boolean
            Get
                Return DejPravo(188)
            End Get
        End Property
        Public ReadOnly Property NoveUbytovani() As Boolean
            Get
                Return DejPravo(36)
            End Get
        End Property
        Public ReadOnly Property NoveUbytovaniMenu() As Boolean
            Get
                Return DejPravo(167)
            End Get
        End Property
        Public ReadOnly Property Obsazenost() As Boolean
            Get
                Return DejPravo(37)
            End Get
        End Property
        Public ReadOnly Property OdectyElektromeru() As Boolean
            Get
                Return DejPravo(122)
            End Get
        End Property
        Public ReadOnly Property OdectyElektromeruOprava() As Boolean
            Get
                Return DejPravo(195)
            End Get
        End Property
        Public ReadOnly Property PovolitHromadnouKorespondenci() As Boolean
            Get
                Return DejPravo(128)
            End Get
        End Property
        Public ReadOnly Property PrehledUbytovaniMenu() As Boolean
            Get
                Return DejPravo(176)
            End Get
        End Property
        Public ReadOnly Property RucniCenaZaNoc() As Boolean
            Get
                Return DejPravo(187)
            End Get
        End Property
        Public ReadOnly Property Stafle() As Boolean
            Get
                Return DejPravo(81)
            End Get
        End Property
        Public ReadOnly Property Stehovani() As Boolean
            Get
                Return DejPravo(78)
            End Get
        End Property
        Public ReadOnly Property TiskStafli() As Boolean
            Get
                Return DejPravo(133)
            End Get
        End Property
        Public ReadOnly Property UbytovatNavzdoryKdoSmiKam() As Boolean
            Get
                Return DejPravo(120)
            End Get
        End Property
        Public ReadOnly Property ZrusitOdhlaseni() As Boolean
            Get
                Return DejPravo(64)
            End Get
        End Property
        Public ReadOnly Property ZrusitPrihlaseni() As Boolean
            Get
                Return DejPravo(65)
            End Get
        End Property
        Public ReadOnly Property ZrusitUbytovani() As Boolean
            Get
                Return DejPravo(71)
            End Get
        End Property
        Public ReadOnly Property ZrusitVyuctovani() As Boolean
            Get
                Return DejPravo(139)
            End Get
        End Property
        ''' <summary>
        ''' AutomatickeSluzby through ZadatDatumZacatku read rights 79, 50, 130, 52, 175 and 51, the
        ''' six Prava rows of group 22.
        ''' </summary>
        Public ReadOnly Property AutomatickeSluzby() As Boolean
            Get
                Return DejPravo(79)
            End Get
        End Property
        Public ReadOnly Property PridavatSluzby() As Boolean
            Get
                Return DejPravo(50)
            End Get
        End Property
        Public ReadOnly Property PridavatSluzbyVUbytPruvodci() As Boolean
            Get
                Return DejPravo(130)
            End Get
        End Property
        Public ReadOnly Property SmiZadatDlouhouSluzbu() As Boolean
            Get
                Return DejPravo(52)
            End Get
        End Property
        Public ReadOnly Property VymenaPradla() As Boolean
            Get
                Return DejPravo(175)
            End Get
        End Property
        Public ReadOnly Property ZadatDatumZacatku() As Boolean
            Get
                Return DejPravo(51)
            End Get
        End Property
        ''' <summary>
        ''' KontrolaVstupu through ZalozkaVypujcky read the thirteen rights of group 21: 56, 55, 46,
        ''' 58, 44, 201, 141, 142, 49, 54, 47, 48 and 45.
        ''' </summary>
        Public ReadOnly Property KontrolaVstupu() As Boolean
            Get
                Return DejPravo(56)
            End Get
        End Property
        Public ReadOnly Property PovolitOdhlaseni() As Boolean
            Get
                Return DejPravo(55)
            End Get
        End Property
        Public ReadOnly Property PovolitPrehledy() As Boolean
            Get
                Return DejPravo(46)
            End Get
        End Property
        Public ReadOnly Property UbytovaciPruvodce() As Boolean
            Get
                Return DejPravo(58)
            End Get
        End Property
        Public ReadOnly Property Vratnice() As Boolean
            Get
                Return DejPravo(44)
            End Get
        End Property
        Public ReadOnly Property VratniceNovaSluzbaBezVyuctovani() As Boolean
            Get
                Return DejPravo(201)
            End Get
        End Property
        Public ReadOnly Property ZalozkaOdbavit() As Boolean
            Get
                Return DejPravo(141)
            End Get
        End Property
        Public ReadOnly Property ZalozkaOdbavitEditace() As Boolean
            Get
                Return DejPravo(142)
            End Get
        End Property
        Public ReadOnly Property ZalozkaOdhlasit() As Boolean
            Get
                Return DejPravo(49)
            End Get
        End Property
        Public ReadOnly Property ZalozkaProdlouzit() As Boolean
            Get
                Return DejPravo(54)
            End Get
        End Property
        Public ReadOnly Property ZalozkaSluzby() As Boolean
            Get
                Return DejPravo(47)
            End Get
        End Property
        Public ReadOnly Property ZalozkaUbytovani() As Boolean
            Get
                Return DejPravo(48)
            End Get
        End Property
        Public ReadOnly Property ZalozkaVypujcky() As Boolean
            Get
                Return DejPravo(45)
            End Get
        End Property
        ''' <summary>
        ''' MenitStavZadosti through ZobrazovatZadosti read rights 137, 138, 135 and 134, which make
        ''' up group 42.
        ''' </summary>
        Public ReadOnly Property MenitStavZadosti() As Boolean
            Get
                Return DejPravo(137)
            End Get
        End Property
        Public ReadOnly Property NovaZadost() As Boolean
            Get
                Return DejPravo(138)
            End Get
        End Property
        Public ReadOnly Property ZobrazovatPoradniky() As Boolean
            Get
                Return DejPravo(135)
            End Get
        End Property
        Public ReadOnly Property ZobrazovatZadosti() As Boolean
            Get
                Return DejPravo(134)
            End Get
        End Property
        ''' <summary>
        ''' CenikUbytovani through SablonyDopisu read the fourteen rights of group 20, from 41 to
        ''' 168.
        ''' </summary>
        Public ReadOnly Property CenikUbytovani() As Boolean
            Get
                Return DejPravo(41)
            End Get
        End Property
        Public ReadOnly Property CenikyAtributuPokoje() As Boolean
            Get
                Return DejPravo(111)
            End Get
        End Property
        Public ReadOnly Property CenikySluzeb() As Boolean
            Get
                Return DejPravo(87)
            End Get
        End Property
        Public ReadOnly Property DefiniceElektromeru() As Boolean
            Get
                Return DejPravo(124)
            End Get
        End Property
        Public ReadOnly Property EditorSablonDopisu() As Boolean
            Get
                Return DejPravo(42)
            End Get
        End Property
        Public ReadOnly Property KdoSmiKam() As Boolean
            Get
                Return DejPravo(40)
            End Get
        End Property
        Public ReadOnly Property KopirovaniVCeniku() As Boolean
            Get
                Return DejPravo(112)
            End Get
        End Property
        Public ReadOnly Property NahledNaCeniky() As Boolean
            Get
                Return DejPravo(197)
            End Get
        End Property
        Public ReadOnly Property NastaveniHromVyuctovani() As Boolean
            Get
                Return DejPravo(59)
            End Get
        End Property
        Public ReadOnly Property NastaveniParametruHotelu() As Boolean
            Get
                Return DejPravo(75)
            End Get
        End Property
        Public ReadOnly Property NovePolozkyKatalogu() As Boolean
            Get
                Return DejPravo(43)
            End Get
        End Property
        Public ReadOnly Property ParametryElektromeru() As Boolean
            Get
                Return DejPravo(155)
            End Get
        End Property
        Public ReadOnly Property PokojoveBunky() As Boolean
            Get
                Return DejPravo(117)
            End Get
        End Property
        Public ReadOnly Property SablonyDopisu() As Boolean
            Get
                Return DejPravo(168)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Has a single property. Its right, 9, is also the ID of its group in DejData.
    ''' </summary>
    Public Class prVzdalenaSprava
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(9)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Banking rights. All seven (136, 10, 66, 118, 199, 67, 68) belong to group 10. Modul is not
    ''' the first property here, but its right ID equals the group ID, as with the other
    ''' single-group modules.
    ''' </summary>
    Public Class prBanka
        Public ReadOnly Property MenitCastkuVPrikazu() As Boolean
            Get
                Return DejPravo(136)
            End Get
        End Property
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(10)
            End Get
        End Property
        Public ReadOnly Property NacitaniVypisu() As Boolean
            Get
                Return DejPravo(66)
            End Get
        End Property
        Public ReadOnly Property NovePolozkyKatalogu() As Boolean
            Get
                Return DejPravo(118)
            End Get
        End Property
        Public ReadOnly Property ParametryBanky() As Boolean
            Get
                Return DejPravo(199)
            End Get
        End Property
        Public ReadOnly Property PrehledVypisu() As Boolean
            Get
                Return DejPravo(67)
            End Get
        End Property
        Public ReadOnly Property VytvareniVypisu() As Boolean
            Get
                Return DejPravo(68)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Overview rights. Modul reads right 11 of group 11. The two editor and list rights, 34 and
    ''' 35, come from group 17. The three assignment and display rights, 115, 109 and 116, come from
    ''' group 40.
    ''' </summary>
    Public Class prPrehledy
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(11)
            End Get
        End Property
        Public ReadOnly Property EditorPrehledu() As Boolean
            Get
                Return DejPravo(34)
            End Get
        End Property
        Public ReadOnly Property SeznamPrehledu() As Boolean
            Get
                Return DejPravo(35)
            End Get
        End Property
        Public ReadOnly Property PrirazeniPrehledu() As Boolean
            Get
                Return DejPravo(115)
            End Get
        End Property
        Public ReadOnly Property ZobrazitPrehledy() As Boolean
            Get
                Return DejPravo(109)
            End Get
        End Property
        Public ReadOnly Property ZobrazitVsechnyPrehledy() As Boolean
            Get
                Return DejPravo(116)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Scheduled-task rights. Modul reads right 12 (group 12). PlanovatUlohy and ZobrazitProvadeni
    ''' read rights 60 and 61 (group 23). ProvadetUlohy reads right 62, the only row of group 24.
    ''' </summary>
    Public Class prNaplanovaneUlohy
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(12)
            End Get
        End Property
        Public ReadOnly Property PlanovatUlohy() As Boolean
            Get
                Return DejPravo(60)
            End Get
        End Property
        Public ReadOnly Property ZobrazitProvadeni() As Boolean
            Get
                Return DejPravo(61)
            End Get
        End Property
        Public ReadOnly Property ProvadetUlohy() As Boolean
            Get
                Return DejPravo(62)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Has no Modul property. Its single right, 108, belongs to group 39.
    ''' </summary>
    Public Class prWeb
        Public ReadOnly Property ParametryWebu() As Boolean
            Get
                Return DejPravo(108)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Catering rights, spread over seven groups. Modul reads 90 (group 31). The next nine
    ''' properties read group 32, and EditovatJidenicek reads 94 (group 34). The closure rights 98
    ''' and 145 come from group 37, and the dispensing rights from group 38. Order rights 125 to 127
    ''' come from group 41, and catalogue definitions 156 and 157 from group 46.
    ''' </summary>
    Public Class prStravovani
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(90)
            End Get
        End Property
        Public ReadOnly Property NovePolozkyKatalogu() As Boolean
            Get
                Return DejPravo(91)
            End Get
        End Property
        Public ReadOnly Property Parametry() As Boolean
            Get
                Return DejPravo(159)
            End Get
        End Property
        Public ReadOnly Property Prirazeni() As Boolean
            Get
                Return DejPravo(93)
            End Get
        End Property
        Public ReadOnly Property PrirazeniEkonomicke() As Boolean
            Get
                Return DejPravo(160)
            End Get
        End Property
        Public ReadOnly Property RuseniProduktuAKomodit() As Boolean
            Get
                Return DejPravo(95)
            End Get
        End Property
        Public ReadOnly Property SkladoveCeny() As Boolean
            Get
                Return DejPravo(161)
            End Get
        End Property
        Public ReadOnly Property StromProduktu() As Boolean
            Get
                Return DejPravo(158)
            End Get
        End Property
        Public ReadOnly Property ZalozkyTS() As Boolean
            Get
                Return DejPravo(150)
            End Get
        End Property
        Public ReadOnly Property ZamestnanciNaProvozech() As Boolean
            Get
                Return DejPravo(149)
            End Get
        End Property
        Public ReadOnly Property EditovatJidenicek() As Boolean
            Get
                Return DejPravo(94)
            End Get
        End Property
        ''' <summary>
        ''' UzaverkyOdberu and UzaverkyOdberuVsechnyProvozy read rights 98 and 145, the two Prava
        ''' rows of group 37.
        ''' </summary>
        Public ReadOnly Property UzaverkyOdberu() As Boolean
            Get
                Return DejPravo(98)
            End Get
        End Property
        Public ReadOnly Property UzaverkyOdberuVsechnyProvozy() As Boolean
            Get
                Return DejPravo(145)
            End Get
        End Property
        ''' <summary>
        ''' PovolitVydejStravy through ZadavatNulovyOdber read rights 100, 151, 147, 148, 152 and
        ''' 181, which make up group 38.
        ''' </summary>
        Public ReadOnly Property PovolitVydejStravy() As Boolean
            Get
                Return DejPravo(100)
            End Get
        End Property
        Public ReadOnly Property StavVydejnihoSkladu() As Boolean
            Get
                Return DejPravo(151)
            End Get
        End Property
        Public ReadOnly Property VydavanePolozky() As Boolean
            Get
                Return DejPravo(147)
            End Get
        End Property
        Public ReadOnly Property VydavanePolozkyVsechnyProvozy() As Boolean
            Get
                Return DejPravo(148)
            End Get
        End Property
        Public ReadOnly Property VydejniTerminaly() As Boolean
            Get
                Return DejPravo(152)
            End Get
        End Property
        Public ReadOnly Property ZadavatNulovyOdber() As Boolean
            Get
                Return DejPravo(181)
            End Get
        End Property
        Public ReadOnly Property DefiniceObjednavek() As Boolean
            Get
                Return DejPravo(125)
            End Get
        End Property
        Public ReadOnly Property ObjednavkyJidel() As Boolean
            Get
                Return DejPravo(126)
            End Get
        End Property
        Public ReadOnly Property VydejObjednavek() As Boolean
            Get
                Return DejPravo(127)
            End Get
        End Property
        Public ReadOnly Property DefiniceHlavnichKatalogu() As Boolean
            Get
                Return DejPravo(156)
            End Get
        End Property
        Public ReadOnly Property DefiniceVzorcu() As Boolean
            Get
                Return DejPravo(157)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Warehouse rights. Modul reads 96 (group 35). The catalogue, deletion and bulk-insert rights
    ''' 97, 101 and 182 come from group 36. PovolitNormovani reads 153, the only row of group 43.
    ''' </summary>
    Public Class prSklady
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(96)
            End Get
        End Property
        Public ReadOnly Property NovePolozkyKatalogu() As Boolean
            Get
                Return DejPravo(97)
            End Get
        End Property
        Public ReadOnly Property RuseniKategoriiAKomodit() As Boolean
            Get
                Return DejPravo(101)
            End Get
        End Property
        Public ReadOnly Property VlozitVseZeSkladu() As Boolean
            Get
                Return DejPravo(182)
            End Get
        End Property
        Public ReadOnly Property PovolitNormovani() As Boolean
            Get
                Return DejPravo(153)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Has one property, reading right 144, the single Prava row of group 44.
    ''' </summary>
    Public Class prExtQuamelix
        Public ReadOnly Property ExportSrazekZeMzdy() As Boolean
            Get
                Return DejPravo(144)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Modul reads right 169 (group 48). The two export rights, 170 and 171, come from group 49.
    ''' </summary>
    Public Class prExportDoES
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(169)
            End Get
        End Property
        Public ReadOnly Property ExportFaktur() As Boolean
            Get
                Return DejPravo(170)
            End Get
        End Property
        Public ReadOnly Property ExportPredpisu() As Boolean
            Get
                Return DejPravo(171)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Has one property, reading right 180, the only Prava row of group 50.
    ''' </summary>
    Public Class prMinoNo
        Public ReadOnly Property Parametry() As Boolean
            Get
                Return DejPravo(180)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Has one property, reading right 198, the only Prava row of group 51.
    ''' </summary>
    Public Class prExtNORRONEX
        Public ReadOnly Property PrevodDluhuNaFakturu() As Boolean
            Get
                Return DejPravo(198)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Has one property, reading right 200, the only Prava row of group 52.
    ''' </summary>
    Public Class prExtGoPay
        Public ReadOnly Property ParametryGoPay() As Boolean
            Get
                Return DejPravo(200)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Booking rights. Modul reads 208 (group 54). Ceny, Omezeni, Parametry, Parovani and Sluzby
    ''' read rights 212, 213, 209, 210 and 211, which make up group 55. The last two properties read
    ''' group 56.
    ''' </summary>
    Public Class prBooking
        Public ReadOnly Property Modul() As Boolean
            Get
                Return DejPravo(208)
            End Get
        End Property
        Public ReadOnly Property Ceny() As Boolean
            Get
                Return DejPravo(212)
            End Get
        End Property
        Public ReadOnly Property Omezeni() As Boolean
            Get
                Return DejPravo(213)
            End Get
        End Property
        Public ReadOnly Property Parametry() As Boolean
            Get
                Return DejPravo(209)
            End Get
        End Property
        Public ReadOnly Property Parovani() As Boolean
            Get
                Return DejPravo(210)
            End Get
        End Property
        Public ReadOnly Property Sluzby() As Boolean
            Get
                Return DejPravo(211)
            End Get
        End Property
        ''' <summary>
        ''' InfoOKreditniKarte and NahraniDostupnosti read rights 214 and 215, the two Prava rows of
        ''' group 56 and the highest right IDs in DejData.
        ''' </summary>
        Public ReadOnly Property InfoOKreditniKarte() As Boolean
            Get
                Return DejPravo(214)
            End Get
        End Property
        Public ReadOnly Property NahraniDostupnosti() As Boolean
            Get
                Return DejPravo(215)
            End Get
        End Property
    End Class
#End Region

End Class
