' Represents one item of the order catalogue: a KatalogObjednavek row joined with its menu
' (Jidelnicky), so that issue date, canteen and issue period are available on the row itself.
' Row-backed properties read and write the data row, while VypoctenaCena, Barva, Poradi and
' PovolenoObjednani live only in memory. Two lazily built views over one-off orders,
' ObjednavkyJednorazove and ObjednavkyVBurze, forward their CollectionChanged events as property
' notifications. OnPropertyChanged re-raises PocetZbyvajicich whenever the limit or the order list
' changes.
Imports cz.solrovan.sys
Imports cz.solrovan.common

Public Class clsKatalogObjednavek
    Inherits cz.solrovan.common.DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' Starts from the base adjustments, then replaces both queries with versions that join
        ' Jidelnicky. The join supplies the IDDobyVydeje, IDProvozy and DatumVydeje columns read
        ' by the properties of the same names.
        MyBase.UpravLoadParams(LoadParams)
        ' The join is wrapped in derived table A, so the trailing WHERE clause applies to the
        ' combined columns, including those taken from Jidelnicky.
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM (" &
                                              "SELECT KO.*, J.IDDobyVydeje, J.IDProvozy, J.DatumVydeje " &
                                              "FROM KatalogObjednavek AS KO " &
                                              "INNER JOIN " &
                                                    "Jidelnicky as J " &
                                                    "ON KO.IDJidelnicky = J.ID) AS A " &
                                              "WHERE 1=1 "
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        ' The initial load takes only items whose menu issue date is no earlier than 31 days
        ' before the current server date.
        LoadParams.LoadCommandForInitialLoad = "SELECT KO.*, J.IDDobyVydeje, J.IDProvozy, J.DatumVydeje " &
                                               "FROM KatalogObjednavek AS KO " &
                                               "INNER JOIN Jidelnicky as J " &
                                               "ON KO.IDJidelnicky = J.ID " &
                                               "WHERE J.DatumVydeje >= DATEADD(dd, -31, GETDATE())"
    End Sub

    Protected Overrides Sub OnPropertyChanged(PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        ' PocetZbyvajicich is derived from MaximalniPocet and the order count, so a change to
        ' either is re-announced under that name.
        Select Case PropertyName
            Case "MaximalniPocet" : OnPropertyChanged("PocetZbyvajicich")
            Case "ObjednavkyJednorazove" : OnPropertyChanged("PocetZbyvajicich")
        End Select
    End Sub

    Protected Overrides ReadOnly Property AutoCommit As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property MaximalniPocetNull As Integer?
        Get
            Return MaximalniPocet
        End Get
        Set(ByVal value As Integer?)
            ' Zero is stored as no limit: setting 0 stores Nothing and setting 25 stores 25.
            ' Setting Nothing also ends up as Nothing, because comparing Nothing with 0 is not
            ' True and the Else branch copies it.
            Dim pNothing As Integer? = Nothing
            If (value = 0) Then
                MaximalniPocet = pNothing
            Else
                MaximalniPocet = value
            End If
            OnPropertyChanged("MaximalniPocetNull")
        End Set
    End Property

    <PopisParametru(3219)> Public Property Jidelnicek() As clsJidelnicek
        Get
            ' A missing IDJidelnicky gives Nothing. Otherwise the menu is looked up by its integer
            ' key in the shared menu collection.
            If Me.Item("IDJidelnicky") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsJidelnicek, Integer).GetItem(CInt(Me.Item("IDJidelnicky")))
        End Get
        Set(ByVal value As clsJidelnicek)
            If value Is Nothing Then
                Me.Item("IDJidelnicky") = DBNull.Value
            Else
                Me.Item("IDJidelnicky") = value.ID
            End If
        End Set
    End Property

    Public Property CisloOkna() As Nullable(Of Short)
        Get
            Return Me.Item("CisloOkna")
        End Get
        Set(ByVal pValue As Nullable(Of Short))
            ' The row is written only when MenimHodnotuPropertky returns True for the new value.
            ' The same guard is used for MaximalniPocet and Zruseno.
            If Me.MenimHodnotuPropertky("CisloOkna", pValue) Then Me.Item("CisloOkna") = pValue
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me.Item("ID"))
        End Get
    End Property

    <PopisParametru(1430)> Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me.Item("IDUzivateleZrusil")))
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property MaximalniPocet() As Nullable(Of Integer)
        Get
            Return Me.Item("MaximalniPocet")
        End Get
        Set(ByVal pValue As Nullable(Of Integer))
            If Me.MenimHodnotuPropertky("MaximalniPocet", pValue) Then Me.Item("MaximalniPocet") = pValue
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me.Item("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Nullable(Of Date)
        Get
            Return Me.Item("Zruseno")
        End Get
        Set(ByVal pValue As Nullable(Of Date))
            If Me.MenimHodnotuPropertky("Zruseno", pValue) Then Me.Item("Zruseno") = pValue
        End Set
    End Property

    Public ReadOnly Property ObjednavkyJednorazove() As vcolObjednavkyJednorazove
        Get
            ' A Static local in an instance property is kept per object, so each catalogue item
            ' builds its view once and reuses it on later reads.
            Static mObjednavkyJednorazove As vcolObjednavkyJednorazove
            If mObjednavkyJednorazove Is Nothing Then
                ' The view holds this item's orders that are not cancelled, sorted by Objednano.
                ' Its count drives PocetZbyvajicich.
                mObjednavkyJednorazove = New vcolObjednavkyJednorazove("Zruseno IS NULL AND " & "IDKatalogObjednavek=" & clsSQLDatabase.NotNull(ID), "Objednano")
                ' colObjednavkyJednorazove.DejObjednavkyKatalogu is run for this item on a
                ' background thread through clsLogError.RunAsLoggedBackgroundThread, so the getter
                ' returns the view without waiting for that call.
                clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                            Dim pColObjednavkyKatalogu As colObjednavkyJednorazove = colObjednavkyJednorazove.DejObjednavkyKatalogu(Me)
                                                        End Sub)
                ' Each change in the view re-announces PocetZbyvajicich through
                ' ZmenaPoctuObjednavek.
                AddHandler mObjednavkyJednorazove.CollectionChanged, AddressOf ZmenaPoctuObjednavek
            End If
            Return mObjednavkyJednorazove
        End Get
    End Property

    Public ReadOnly Property ObjednavkyVBurze() As vcolObjednavkyJednorazove
        Get
            Static mObjednavkyVBurze As vcolObjednavkyJednorazove
            If mObjednavkyVBurze Is Nothing Then
                ' An order counts as being in the exchange when VlozenoDoBurzy is set and both
                ' Odebrano and Zruseno are empty. Orders are sorted by the time they were put in.
                mObjednavkyVBurze = New vcolObjednavkyJednorazove("VlozenoDoBurzy IS NOT NULL AND Odebrano IS NULL AND Zruseno IS NULL AND " & "IDKatalogObjednavek=" & clsSQLDatabase.NotNull(ID), "VlozenoDoBurzy")
                AddHandler mObjednavkyVBurze.CollectionChanged, AddressOf ZmenaPoctuBurzy
            End If
            Return mObjednavkyVBurze
        End Get
    End Property

    Public ReadOnly Property PocetZbyvajicich() As String
        Get
            Dim Zbyva As Integer?
            ' No limit, or a limit of 0, shows the fixed text ">30" without counting orders.
            If MaximalniPocet Is Nothing OrElse MaximalniPocet = 0 Then Return ">30"
            Dim Objednano As Integer = Me.ObjednavkyJednorazove.Count
            ' Example: a limit of 10 with 3 uncancelled orders gives "7". When orders exceed the
            ' limit, such as 12 orders against 10, the result is "-2".
            Zbyva = MaximalniPocet - Objednano
            Return Zbyva.ToString
        End Get
    End Property

    Private mPovolenoObjednani As Boolean = True
    ''' <summary>
    ''' Not stored in the row. Setting it also notifies ObjednavkyVBurze, so bindings to both
    ''' refresh together.
    ''' </summary>
    Public Property PovolenoObjednani() As Boolean
        Get
            Return mPovolenoObjednani
        End Get
        Set(ByVal value As Boolean)
            mPovolenoObjednani = value
            OnPropertyChanged("PovolenoObjednani")
            OnPropertyChanged("ObjednavkyVBurze")
        End Set
    End Property

    Public ReadOnly Property PoDeadlinuBurzy() As Boolean
        Get
            ' When the parameter is absent or switched off, Nothing is returned, which this
            ' Boolean property gives back as False.
            If clsParametr.Stravovani.PovolitDeadlineBurzy Is Nothing OrElse clsParametr.Stravovani.PovolitDeadlineBurzy.Hodnota = False Then Return Nothing
            ' The deadline is looked up for the canteen and issue period of this item's
            ' Jidelnicek.
            Dim DeadlineBurzy As clsDeadlineBurzy = colDeadlinyBurzy.DejDeadlineBurzy(Jidelnicek.Provoz, Jidelnicek.DobaVydeje)
            If DeadlineBurzy IsNot Nothing Then
                ' True only on the issue day itself, once the current time reaches the deadline
                ' time. With a 10:30 deadline, 11:00 on the issue date gives True, while any time
                ' on the day before gives False.
                If (Today = DatumVydeje AndAlso DateTime.Now.TimeOfDay >= DeadlineBurzy.CasDeadline) Then
                    Return True
                End If
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' VypoctenaCena, Barva and Poradi are held only in memory, not in the data row, and each
    ''' setter raises its own change notification.
    ''' </summary>
    Private mVypoctenaCena As clsVypoctenaCena
    Public Property VypoctenaCena() As clsVypoctenaCena
        Get
            Return mVypoctenaCena
        End Get
        Set(ByVal value As clsVypoctenaCena)
            mVypoctenaCena = value
            OnPropertyChanged("VypoctenaCena")
        End Set
    End Property

    Private mBarva As Integer
    Public Property Barva() As Integer
        Get
            Return mBarva
        End Get
        Set(value As Integer)
            mBarva = value
            OnPropertyChanged("Barva")
        End Set
    End Property

    Private mPoradi As Integer?
    Public Property Poradi() As Integer?
        Get
            Return mPoradi
        End Get
        Set(value As Integer?)
            mPoradi = value
            OnPropertyChanged("Poradi")
        End Set
    End Property

    ''' <summary>
    ''' These three columns exist only because the load queries join Jidelnicky.
    ''' </summary>
    Public ReadOnly Property IDProvozy() As Short
        Get
            Return CShort(Me.Item("IDProvozy"))
        End Get
    End Property

    Public ReadOnly Property IDDobyVydeje() As Short
        Get
            Return CShort(Me.Item("IDDobyVydeje"))
        End Get
    End Property

    Public ReadOnly Property DatumVydeje() As Date
        Get
            Return CDate(Me.Item("DatumVydeje"))
        End Get
    End Property

    Private Sub ZmenaPoctuObjednavek(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged("PocetZbyvajicich")
    End Sub

    ''' <summary>
    ''' A change in the exchange view is reported as a change of PovolenoObjednani.
    ''' </summary>
    Private Sub ZmenaPoctuBurzy(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        OnPropertyChanged("PovolenoObjednani")
    End Sub

    ''' <summary>
    ''' Generated defaults for the KatalogObjednavek table. UpravLoadParams runs last, so its joined
    ''' queries replace the plain ones.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim pGeneratedLoadParams As New LoadParams
        With pGeneratedLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM KatalogObjednavek WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM KatalogObjednavek"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
            .ConnectionName = "Stravovani"
            .TableName = "KatalogObjednavek"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colKatalogObjednavek"
        End With
        UpravLoadParams(pGeneratedLoadParams)
        Return pGeneratedLoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDJidelnicky"
                Return {"Jidelnicek"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case Else
                Return {ColumnName}
        End Select
    End Function
End Class
