' Maps rows of the Parametry table to clsParametr objects keyed by a Short ID, each carrying a
' Data string together with who changed it and when. GetLoadParams builds the load settings and
' then passes them through UpravLoadParams, which adds a callback that creates an in-memory row
' for an unknown ID; AlterSaveQuery makes saving such a row insert it first. A set of shared
' properties hands out module objects through their factory methods. ParamObj(Of T) wraps one
' parameter and converts its Data text to a typed Hodnota and back. RozsahDat and RozsahyDat turn
' one or more date pairs into that text and raise a Data change that ParamObj writes back into the
' parameter.
Imports cz.solrovan.common
Imports cz.solrovan.common.Roos

Partial Public Class clsParametr
    Inherits Common.DataRowBasedObject

    ''' <summary>
    ''' Runs at the end of GetLoadParams on the settings it has just built, so whatever is set here
    ''' takes precedence; it also registers the callback used when an ID not yet in the shared table
    ''' is requested.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As Common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = Common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.CreateRowForUnknownItemMethod = AddressOf VytvorZaznamPokudNeexistuje
    End Sub

    ''' <summary>
    ''' The DT argument is not used; the row is added to the shared table of colParametry. If no row
    ''' for the ID exists, a placeholder is added with Zmenil 0, Zmeneno 1.1.1900 and Data left
    ''' unset.
    ''' </summary>
    Private Shared Sub VytvorZaznamPokudNeexistuje(DT As DataTable, ID As Integer)
        Dim Rows = colParametry.MySharedDataTable.Select("ID" & clsSQLDatabase.NotNullFiltr(ID))
        If Rows.Count = 0 Then
            Dim NewRow = colParametry.MySharedDataTable.NewRow()
            NewRow("ID") = ID
            NewRow("Zmenil") = 0
            NewRow("Zmeneno") = New Date(1900, 1, 1)
            colParametry.MySharedDataTable.Rows.Add(NewRow)
            ' AcceptChanges marks the new row as Unchanged, so it exists only in memory; the
            ' matching database row comes from the insert that AlterSaveQuery puts in front of the
            ' save statement.
            colParametry.MySharedDataTable.AcceptChanges()
            ' CShort throws OverflowException for IDs outside the Short range, so such an ID fails
            ' here after the row has already been added.
            TableBasedCollection(Of clsParametr, Short).GetItem(CShort(ID))
        End If
    End Sub

    ''' <summary>
    ''' The text is inserted at position 0, so the conditional INSERT runs before the statement the
    ''' base class builds; a row that exists only in memory is created with the current Data, Zmenil
    ''' 0 and the server time before it is updated.
    ''' </summary>
    Protected Overrides Sub AlterSaveQuery(SQL As System.Text.StringBuilder)
        MyBase.AlterSaveQuery(SQL)
        SQL.Insert(0, "IF NOT EXISTS(SELECT * FROM Parametry WHERE ID=" & clsSQLDatabase.NotNull(ID) & ") INSERT INTO Parametry (ID, Data, Zmenil, Zmeneno) VALUES (" & clsSQLDatabase.NotNull(ID) & "," & clsSQLDatabase.NotNull(Data) & ",0,GetDate())")
    End Sub

#Region "Moduly"
    ''' <summary>
    ''' Each module property forwards every read to that module's own factory method and keeps no
    ''' state in this class.
    ''' </summary>
    Public Shared ReadOnly Property Jadro As ModulJadro
        Get
            Return ModulJadro.DejJadro()
        End Get
    End Property

    Public Shared ReadOnly Property Hotel As ModulHotel
        Get
            Return ModulHotel.DejHotel()
        End Get
    End Property

    Public Shared ReadOnly Property VzdalenaSprava As ModulVzdalenaSprava
        Get
            Return ModulVzdalenaSprava.DejVzdalenaSprava()
        End Get
    End Property

    Public Shared ReadOnly Property Banka As ModulBanka
        Get
            Return ModulBanka.DejBanka()
        End Get
    End Property

    Public Shared ReadOnly Property Prehledy As ModulPrehledy
        Get
            Return ModulPrehledy.DejPrehledy()
        End Get
    End Property

    Public Shared ReadOnly Property NaplanovaneUlohy As ModulNaplanovaneUlohy
        Get
            Return ModulNaplanovaneUlohy.DejNaplanovaneUlohy()
        End Get
    End Property

    Public Shared ReadOnly Property Web As ModulWeb
        Get
            Return ModulWeb.DejWeb()
        End Get
    End Property

    Public Shared ReadOnly Property Stravovani As ModulStravovani
        Get
            Return ModulStravovani.DejStravovani()
        End Get
    End Property

    Public Shared ReadOnly Property Sklady As ModulSklady
        Get
            Return ModulSklady.DejSklady()
        End Get
    End Property

    Public Shared ReadOnly Property ExtQuamelix As ModulExtQuamelix
        Get
            Return ModulExtQuamelix.DejExtQuamelix()
        End Get
    End Property

    Public Shared ReadOnly Property ExportDoES As ModulExportDoES
        Get
            Return ModulExportDoES.DejExportDoES()
        End Get
    End Property

    Public Shared ReadOnly Property MinoNo As ModulMinoNo
        Get
            Return ModulMinoNo.DejMinoNo()
        End Get
    End Property

    Public Shared ReadOnly Property ExtNORRONEX As ModulExtNORRONEX
        Get
            Return ModulExtNORRONEX.DejExtNORRONEX()
        End Get
    End Property

    Public Shared ReadOnly Property ExtGoPay As ModulExtGoPay
        Get
            Return ModulExtGoPay.DejExtGoPay()
        End Get
    End Property

    Public Shared ReadOnly Property Booking As ModulBooking
        Get
            Return ModulBooking.DejBooking()
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The assignment sets the function's return value and UpravLoadParams then adjusts it in place
    ''' through ByRef. The initial load query uses TOP 0, which returns the table's columns but no
    ''' rows.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As Common.DataRowBasedObject.LoadParams
        GetLoadParams = New Common.DataRowBasedObject.LoadParams() With
                {
                    .LoadCommandForAllMembers = "SELECT * FROM Parametry WHERE 1=1",
                    .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Parametry",
                    .PrimaryKeyNameForQuery = "ID",
                    .SharedCollectionLoadType = Common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic,
                    .ConnectionName = "System",
                    .TableName = "Parametry",
                    .HasValue = True,
                    .HasColumnZmenil = True,
                    .HasColumnZmeneno = True,
                    .CollectionName = NameOf(colParametry)
                }
        UpravLoadParams(GetLoadParams)
    End Function

#Region "Konstruktory"
    ''' <summary>
    ''' The Obsolete attribute makes any direct call a compiler warning; instances are meant to come
    ''' from the collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! " & _
                   "Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New
        '!!! ZDE NEDOPLŇOVAT ŽÁDNÝ KOD. VŠE POTŘEBNÉ SE STANE V TOMTO KONSTRUKTORU V BASE METODĚ!
    End Sub
#End Region

#Region "Properties"
    Public Property Data As String
        Get
            Return Me("Data")
        End Get
        Set(value As String)
            ' The column is written only when MenimHodnotuPropertky returns True for the new
            ' value.
            If MenimHodnotuPropertky(NameOf([Data]), value) Then
                Me("Data") = value
            End If
        End Set
    End Property

    Public ReadOnly Property ID As Short
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' Resolves the stored user ID through the user collection; placeholder rows created in
            ' VytvorZaznamPokudNeexistuje store 0 here.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property
#End Region

#Region "ParamObj"
    ''' <summary>
    ''' Binds one parameter to a typed value. The constructor fetches or creates the parameter,
    ''' Hodnota converts Data to T on read and to text on write, and Data_PropertyChanged writes
    ''' date-range edits back into the parameter.
    ''' </summary>
    Public Class ParamObj(Of T)
        Inherits clsViewModelBase
        Private ReadOnly mPopis As String
        Public ReadOnly Property Popis As String
            Get
                Return mPopis
            End Get
        End Property
        Private ReadOnly mToolTip As String
        Public ReadOnly Property ToolTip As String
            Get
                Return mToolTip
            End Get
        End Property
        Private ReadOnly mParametr As clsParametr
        Public ReadOnly Property Parametr As clsParametr
            Get
                Return mParametr
            End Get
        End Property
        Private ReadOnly mVychoziHodnota As T
        ''' <summary>
        ''' Popis and ToolTip are keys passed to GRS, not texts. For a value type T, an omitted
        ''' Default is that type's default value and is not Nothing, so a missing parameter of type
        ''' Integer is created with Data "0", while a reference type with no default is created with
        ''' "".
        ''' </summary>
        Public Sub New(IDParametru As Short, Popis As Integer, ToolTip As Integer, Optional [Default] As T = Nothing)
            mPopis = GRS(Popis)
            mToolTip = GRS(ToolTip)
            mParametr = TableBasedCollection(Of clsParametr, Short).GetItem(IDParametru)
            If mParametr Is Nothing AndAlso [Default] IsNot Nothing Then
                mParametr = SystemDB.VlozParametr(IDParametru, [Default].ToString())
            ElseIf mParametr Is Nothing Then
                mParametr = SystemDB.VlozParametr(IDParametru, "")
            End If
            mVychoziHodnota = [Default]
            ' Registers the wrapped parameter with SledujPropertyChanged under the mapping text
            ' "Data=>Hodnota".
            SledujPropertyChanged(mParametr, NameOf(Data) & "=>" & NameOf(Hodnota))
        End Sub

        Private mRozsahyDat As RozsahyDat
        Private ReadOnly mRozsahyDatSync As New Object()
        Public Property Hodnota As T
            Get
                ' Null Data yields Nothing except for String and RozsahyDat. String then falls
                ' through to the default value, and RozsahyDat builds an empty list from the null
                ' text. A null Data with T as RozsahDat also returns Nothing here.
                If Parametr.Data Is Nothing AndAlso GetType(T) IsNot GetType(RozsahyDat) And _
                    GetType(T) IsNot GetType(String) Then
                    Return Nothing
                End If
                ' A Static local in an instance member is kept per ParamObj instance. It is built
                ' once through the widening conversion from the Data text, and later reads return
                ' that same object without reading Parametr.Data again.
                Static rozsah As RozsahDat
                Dim typeinfo As clsTypeInfo
                Select Case GetType(T)
                    Case GetType(RozsahDat)
                        If rozsah Is Nothing Then
                            rozsah = Parametr.Data
                            AddHandler CType(rozsah, clsPropertyChangedBase).PropertyChanged, AddressOf Data_PropertyChanged
                        End If
                        Return CObj(rozsah)
                    Case GetType(RozsahyDat)
                        ' The instance is created only once. Later reads call nastavData, which
                        ' rebuilds the list only when the stored text differs from what the list
                        ' already produces.
                        If mRozsahyDat Is Nothing Then
                            SyncLock mRozsahyDatSync
                                mRozsahyDat = New RozsahyDat(Parametr.Data)
                                AddHandler CType(mRozsahyDat, clsPropertyChangedBase).PropertyChanged, AddressOf Data_PropertyChanged
                            End SyncLock
                        Else
                            mRozsahyDat.nastavData(Parametr.Data)
                        End If
                        Return CObj(mRozsahyDat)
                    Case Else
                        ' For types whose full name starts with "cz.solrovan.", the Data text is
                        ' treated as a key and resolved through clsTypeInfo.DejItem. When no type
                        ' info exists, the code falls through to the plain text handling.
                        If GetType(T).FullName.StartsWith("cz.solrovan.") Then
                            typeinfo = clsTypeInfo.GetTypeInfo(GetType(T))
                            If typeinfo IsNot Nothing Then
                                Return typeinfo.DejItem(Parametr.Data)
                            End If
                        End If
                        ' An empty or null Data yields the constructor's default; otherwise the
                        ' text itself is returned as the value.
                        If String.IsNullOrEmpty(Parametr.Data) Then
                            Return mVychoziHodnota
                        Else
                            Return CObj(Parametr.Data)
                        End If
                End Select
            End Get
            Set(value As T)
                ' For the project's own types, the ID is read from the value by reflection through
                ' IID.ID, resolved again with DejItem, and that item's ID is stored as Data. This
                ' branch raises the change notification even when the ID has not changed.
                Dim typeinfo As clsTypeInfo = clsTypeInfo.GetTypeInfo(GetType(T))
                If typeinfo IsNot Nothing AndAlso GetType(T).FullName.StartsWith("cz.solrovan.") Then
                    If value IsNot Nothing Then
                        Parametr.Data = DirectCast(typeinfo.DejItem(GetType(IID).GetProperty(NameOf(IID.ID)).GetValue(value, Nothing)), IID).ID
                    Else
                        Parametr.Data = Nothing
                    End If
                    OnPropertyChanged(NameOf(Hodnota))
                ElseIf Parametr.Data <> If(value Is Nothing, Nothing, value.ToString()) Then
                    Parametr.Data = If(value Is Nothing, Nothing, value.ToString())
                    OnPropertyChanged(NameOf(Hodnota))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Handles Data changes raised by the date-range object that Hodnota attached to. NameOf
        ''' gives "Data", which matches the event from either class. The new serialized text
        ''' replaces the parameter's Data.
        ''' </summary>
        Private Sub Data_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case NameOf(RozsahDat.Data)
                    If GetType(T) Is GetType(RozsahyDat) Then
                        mParametr.Data = CType(sender, RozsahyDat).Data
                    ElseIf GetType(T) Is GetType(RozsahDat) Then
                        mParametr.Data = CType(sender, RozsahDat).Data
                    End If
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Holds one pair of dates whose text form is "dd.MM.yyyy;dd.MM.yyyy". Each setter raises a
    ''' change for its own property and for Data, so listeners on Data see every edit.
    ''' </summary>
    Public Class RozsahDat
        Inherits clsViewModelBase

        Private mZacatek As DateTime
        Property Zacatek As DateTime
            Get
                Return mZacatek
            End Get
            Set(value As DateTime)
                ' Comparing first keeps an unchanged value from raising notifications.
                If mZacatek <> value Then
                    mZacatek = value
                    OnPropertyChanged(NameOf(Zacatek))
                    OnPropertyChanged(NameOf([Data]))
                End If
            End Set
        End Property

        Private mKonec As DateTime
        Property Konec As DateTime
            Get
                Return mKonec
            End Get
            Set(value As DateTime)
                If mKonec <> value Then
                    mKonec = value
                    OnPropertyChanged(NameOf(Konec))
                    OnPropertyChanged(NameOf([Data]))
                End If
            End Set
        End Property

        Sub New(Zacatek As Date, Konec As Date)
            mZacatek = Zacatek
            mKonec = Konec
        End Sub

        Friend Sub New(Data As String)
            NastavData(Data)
        End Sub

        Public Sub NastavData(Data As String)
            ' Empty or null text resets the range to today through tomorrow and always raises all
            ' three notifications.
            If String.IsNullOrEmpty(Data) Then
                mZacatek = Today
                mKonec = Today.AddDays(1)
                OnPropertyChanged(NameOf(Zacatek))
                OnPropertyChanged(NameOf(Konec))
                OnPropertyChanged(NameOf([Data]))
            Else
                ' The text must split on ';' into exactly two parts, or an ArgumentException is
                ' thrown. Each part must match dd.MM.yyyy exactly, or ParseExact throws
                ' FormatException. If only the second part is bad, the start has already been
                ' changed and its notification raised.
                Dim obdobi = Data.Split(";"c)
                If String.IsNullOrEmpty(Data) OrElse obdobi.Count <> 2 Then Throw New ArgumentException("Vstupní řetězec je ve špatném formátu. Vyžadován je formát datum;datum")
                Dim novyZacatek = Date.ParseExact(obdobi(0), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)
                Dim zmena As Boolean = False
                If mZacatek <> novyZacatek Then
                    mZacatek = novyZacatek
                    OnPropertyChanged(NameOf(Zacatek))
                    zmena = True
                End If
                Dim novyKonec = Date.ParseExact(obdobi(1), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)
                If novyKonec <> mKonec Then
                    mKonec = novyKonec
                    OnPropertyChanged(NameOf(Konec))
                    zmena = True
                End If
                ' Data is raised once at most, and only if either date actually changed.
                If zmena Then OnPropertyChanged(NameOf([Data]))
            End If
        End Sub

        ''' <summary>
        ''' Returning Data here is what lets RozsahyDat build its text with String.Join.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return [Data]
        End Function

        ReadOnly Property Data As String
            Get
                Return mZacatek.ToString("dd.MM.yyyy") & ";" & mKonec.ToString("dd.MM.yyyy")
            End Get
        End Property

        ''' <summary>
        ''' This conversion lets a Data string be assigned directly to a RozsahDat, as Hodnota does;
        ''' null text gives the today-to-tomorrow range.
        ''' </summary>
        Public Shared Widening Operator CType(Data As String) As RozsahDat
            Return New RozsahDat(Data)
        End Operator

        ''' <summary>
        ''' Compares both dates, and both operands must be non-null because their properties are
        ''' read directly.
        ''' </summary>
        Public Shared Operator =(RozsahDat1 As RozsahDat, RozsahDat2 As RozsahDat) As Boolean
            Return RozsahDat1.Zacatek = RozsahDat2.Zacatek And RozsahDat1.Konec = RozsahDat2.Konec
        End Operator

        Public Shared Operator <>(RozsahDat1 As RozsahDat, RozsahDat2 As RozsahDat) As Boolean
            Return Not RozsahDat1 = RozsahDat2
        End Operator
    End Class

    ''' <summary>
    ''' Holds a list of RozsahDat whose text form joins each range's text with '#', for example
    ''' "dd.MM.yyyy;dd.MM.yyyy#dd.MM.yyyy;dd.MM.yyyy" for two ranges.
    ''' </summary>
    Public Class RozsahyDat
        Inherits clsViewModelBase
        Sub New()
        End Sub

        Friend Sub New(RozsahyDat As String)
            nastavData(RozsahyDat)
        End Sub

        Public ReadOnly Property RozsahyDatColl As ObjectModel.ObservableCollection(Of RozsahDat)
            Get
                ' The Static local is kept per instance, so each RozsahyDat creates its collection
                ' and attaches the change handler on first access only.
                Static kolekce As ObjectModel.ObservableCollection(Of RozsahDat)
                If kolekce Is Nothing Then
                    kolekce = New ObjectModel.ObservableCollection(Of RozsahDat)()
                    AddHandler kolekce.CollectionChanged, AddressOf RozsahyDat_CollectionChanged
                End If
                Return kolekce
            End Get
        End Property

        ''' <summary>
        ''' New items are registered with SledujPropertyChanged for Data. Any change to the
        ''' collection, including removal or clearing, raises Data on this object.
        ''' </summary>
        Private Sub RozsahyDat_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each Polozka In e.NewItems
                    Dim radek = TryCast(Polozka, RozsahDat)
                    If radek IsNot Nothing Then SledujPropertyChanged(radek, NameOf([Data]))
                Next
            End If
            OnPropertyChanged(NameOf([Data]))
        End Sub

        Friend Sub nastavData(RozsahyDat As String)
            ' Null is treated as "", so a null input and an empty list compare as equal and
            ' nothing is rebuilt.
            If RozsahyDat Is Nothing Then RozsahyDat = ""
            If [Data] <> RozsahyDat Then
                SyncLock RozsahyDatColl
                    ' Detaching the handler during the rebuild keeps Clear and every Add from
                    ' raising Data. Because of that, each new item is registered by hand below.
                    RemoveHandler RozsahyDatColl.CollectionChanged, AddressOf RozsahyDat_CollectionChanged
                    RozsahyDatColl.Clear()
                    If Not String.IsNullOrEmpty(RozsahyDat) Then
                        For Each radek In RozsahyDat.Split("#"c)
                            Dim r As New RozsahDat(radek)
                            RozsahyDatColl.Add(r)
                            SledujPropertyChanged(r, NameOf([Data]))
                        Next
                    End If
                    AddHandler RozsahyDatColl.CollectionChanged, AddressOf RozsahyDat_CollectionChanged
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Joins the items' ToString results, which are each range's Data text, so this always
        ''' reflects the current list.
        ''' </summary>
        Public ReadOnly Property Data As String
            Get
                Return String.Join("#", RozsahyDatColl)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return [Data]
        End Function

        Public Shared Widening Operator CType(Data As String) As RozsahyDat
            Return New RozsahyDat(Data)
        End Operator

        ''' <summary>
        ''' Two lists are equal when their serialized text matches, including order.
        ''' </summary>
        Public Shared Operator =(RozsahyDat1 As RozsahyDat, RozsahyDat2 As RozsahyDat) As Boolean
            Return RozsahyDat1.Data = RozsahyDat2.Data
        End Operator

        Public Shared Operator <>(RozsahyDat1 As RozsahyDat, RozsahyDat2 As RozsahyDat) As Boolean
            Return Not RozsahyDat1 = RozsahyDat2
        End Operator

        ''' <summary>
        ''' A new command object is created on each read. Its parameter must be a RozsahDat, and
        ''' removing it raises CollectionChanged and then Data, which ParamObj writes back into the
        ''' parameter.
        ''' </summary>
        Public ReadOnly Property OdeberDataCommand() As System.Windows.Input.ICommand
            Get
                Return New Common.clsGenericCommand(Sub(Parameter As Object) RemoveDate(CType(Parameter, RozsahDat)))
            End Get
        End Property

        Private Sub RemoveDate(Rozshah As RozsahDat)
            RozsahyDatColl.Remove(Rozshah)
        End Sub
    End Class
#End Region
End Class
