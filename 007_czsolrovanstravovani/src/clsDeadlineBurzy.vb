' Provides the exchange deadlines (table DeadlinyBurzy): one time of day per operation and serving
' time. CasDeadline holds the stored time, and DatumACas shows it as that time on today's date.
' OnPropertyChanged also raises DatumACas whenever CasDeadline changes, so anything bound to
' either value updates. The whole table is loaded at start with a static load type.
' colDeadlinyBurzy.DejDeadlineBurzy gets the deadline ID from StravovaniDB for an operation and
' serving time, then looks it up in the shared collection.
Imports cz.solrovan.common

Public Class clsDeadlineBurzy
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' The base version runs first, so the load type and query set below win.
        MyBase.UpravLoadParams(LoadParams)

        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate

        ' No filter and no TOP 0, so every exchange deadline is read at start, replacing the empty
        ' TOP 0 query from GetLoadParams.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM DeadlinyBurzy "
    End Sub

    ''' <summary>
    ''' DatumACas has no column of its own, so it is announced here each time its source,
    ''' CasDeadline, changes.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "CasDeadline"
                MyBase.OnPropertyChanged("DatumACas")
        End Select
    End Sub


    Public Property DatumACas As Date
        Get
            ' Computed on each read, not stored: a CasDeadline of 10:30 reads as today at 10:30,
            ' and the date moves forward each day.
            Return Date.Today.Add(Me.CasDeadline)
        End Get
        Set(value As Date)
            ' Only the time part is kept; the date in the value is dropped. A value at 14:15 on
            ' any day stores 14:15 and reads back as today at 14:15.
            Me.CasDeadline = value.TimeOfDay
            MyBase.OnPropertyChanged("DatumACas")
        End Set
    End Property

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams

        LoadParams.LoadCommandForAllMembers = "SELECT * FROM DeadlinyBurzy WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM DeadlinyBurzy"

        LoadParams.PrimaryKeyNameForQuery = "ID"

        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "Stravovani"
        LoadParams.TableName = "DeadlinyBurzy"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colDeadlinyBurzy"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

    Public Property CasDeadline() As TimeSpan
        Get
            ' DirectCast does no conversion, so the column value must already be a TimeSpan.
            Return DirectCast(Me("CasDeadline"), TimeSpan)
        End Get
        Set(value As TimeSpan)
            If Not Me.MenimHodnotuPropertky("CasDeadline", value) Then Exit Property
            Me("CasDeadline") = value
        End Set
    End Property

    ''' <summary>
    ''' The Short key matches the Short key type of colDeadlinyBurzy.
    ''' </summary>
    Public ReadOnly Property ID As Short
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    Public Property DobaVydeje() As clsDobaVydeje
        Get
            If Me("IDDobyVydeje") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsDobaVydeje, Byte).GetItem(CByte(Me("IDDobyVydeje")))
            End If
        End Get
        Set(value As clsDobaVydeje)
            If value Is Nothing Then
                Me("IDDobyVydeje") = DBNull.Value
            Else
                Me("IDDobyVydeje") = value.ID
            End If
        End Set
    End Property

    Public Property Provoz() As sys.clsProvoz
        Get
            If Me("IDProvozy") Is Nothing Then
                Return Nothing
            Else
                ' Short is the same type as the Int16 used for operation lookups in the other
                ' objects, so CShort matches the key.
                Return TableBasedCollection(Of sys.clsProvoz, Short).GetItem(CShort(Me("IDProvozy")))
            End If
        End Get
        Set(value As sys.clsProvoz)
            If value Is Nothing Then
                Me("IDProvozy") = DBNull.Value
            Else
                Me("IDProvozy") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As DateTime
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return TableBasedCollection(Of sys.clsUzivatel, Int16).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property


    ''' <summary>
    ''' Maps the ID columns to the link properties DobaVydeje and Provoz; any other column keeps its
    ''' own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDDobyVydeje"
                Return New String() {"DobaVydeje"}
            Case "IDProvozy"
                Return New String() {"Provoz"}
        End Select
        Return New String() {ColumnName}
    End Function

End Class

Public Class colDeadlinyBurzy
    Inherits TableBasedCollection(Of clsDeadlineBurzy, Short)

    Private Shared ReadOnly mMyCollection As colDeadlinyBurzy
    Shared Sub New()


        mMyCollection = New colDeadlinyBurzy(TableBasedCollection(Of clsDeadlineBurzy, Short).SharedDataTable)
    End Sub

    ''' <summary>
    ''' Unlike the order deadline, this lookup takes no date, because one exchange deadline exists
    ''' per operation and serving time. It returns Nothing when StravovaniDB gives no ID.
    ''' </summary>
    Public Shared Function DejDeadlineBurzy(ByVal pProvoz As sys.clsProvoz, ByVal pDobaVydeje As clsDobaVydeje) As clsDeadlineBurzy
        Dim IDDeadline As Integer? = StravovaniDB.DejDeadlineBurzy(pProvoz, pDobaVydeje)
        If Not IDDeadline.HasValue Then Return Nothing

        Return TableBasedCollection(Of clsDeadlineBurzy, Short).GetItem(IDDeadline)
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)


    End Sub

End Class
