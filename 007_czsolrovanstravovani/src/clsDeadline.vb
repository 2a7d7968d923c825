' Provides the order-deadline record (table Deadline): an issue date, a deadline, and links to a
' serving time and an operation. GetLoadParams sets the defaults, then lets UpravLoadParams swap
' in on-demand loading and an initial query limited to recent deadlines. The link properties turn
' stored IDs into objects through TableBasedCollection.GetItem, and setting one to Nothing writes
' DBNull. colDeadline.DejDeadlineObjednavek asks StravovaniDB for the deadline ID for an
' operation, serving time and date, then gets the object from the shared collection.
Imports cz.solrovan.common

Public Class clsDeadline
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' The base version runs first, so the two settings below replace anything it sets for the
        ' load type and initial query.
        MyBase.UpravLoadParams(LoadParams)

        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

        ' Only deadlines no older than seven days before the database's current time are loaded at
        ' start. A deadline eight days old is left out until it is asked for by ID.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Deadline WHERE Deadline>=dateadd(d,-7,GetDate())"
    End Sub

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams

        ' Used for the whole table; the condition 1=1 is always true, so every row matches.
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Deadline WHERE 1=1"
        ' TOP 0 gives the columns with no rows; the seven-day query from UpravLoadParams replaces
        ' it.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Deadline"

        LoadParams.PrimaryKeyNameForQuery = "ID"

        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "Stravovani"
        LoadParams.TableName = "Deadline"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colDeadline"
        ' Called last, so LargeOnDemandUpdateIfPossible and the seven-day query replace SmallWithTimestampNoUpdates and TOP 0.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

    Public Property DatumVydeje() As Date
        Get
            Return CDate(Me("DatumVydeje"))
        End Get
        Set(value As Date)
            ' When MenimHodnotuPropertky returns False, the column stays unchanged; the same check
            ' guards the Deadline setter.
            If Not Me.MenimHodnotuPropertky("DatumVydeje", value) Then Exit Property
            Me("DatumVydeje") = value
        End Set
    End Property

    Public Property Deadline() As Date
        Get
            Return CDate(Me("Deadline"))
        End Get
        Set(value As Date)
            If Not Me.MenimHodnotuPropertky("Deadline", value) Then Exit Property
            Me("Deadline") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property DobaVydeje() As clsDobaVydeje
        Get
            If Me("IDDobyVydeje") Is Nothing Then
                Return Nothing
            Else
                ' Serving times are keyed by Byte, so the stored ID is converted with CByte before
                ' the lookup.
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

    <PopisParametru(23)> _
    Public Property Provoz() As sys.clsProvoz
        Get
            If Me("IDProvozy") Is Nothing Then
                Return Nothing
            Else
                ' Operations are keyed by Int16, so IDProvozy is converted with CShort.
                Return TableBasedCollection(Of sys.clsProvoz, Int16).GetItem(CShort(Me("IDProvozy")))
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
    ''' Maps the ID columns IDDobyVydeje and IDProvozy to the link properties DobaVydeje and Provoz;
    ''' every other column keeps its own name.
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

Public Class colDeadline
    Inherits TableBasedCollection(Of clsDeadline, Integer)

    Private Shared ReadOnly mMyCollection As colDeadline
    ''' <summary>
    ''' Unlike colCeniky, no sort is set on the DefaultView before the instance is created.
    ''' </summary>
    Shared Sub New()


        mMyCollection = New colDeadline(TableBasedCollection(Of clsDeadline, Integer).SharedDataTable)
    End Sub

    ''' <summary>
    ''' Returns Nothing when StravovaniDB finds no deadline for the operation, serving time and
    ''' date. Otherwise it looks up the ID in the shared collection, so a deadline older than the
    ''' initial seven days can still be returned.
    ''' </summary>
    Public Shared Function DejDeadlineObjednavek(ByVal pProvoz As sys.clsProvoz, ByVal pDobaVydeje As clsDobaVydeje, ByVal pDatum As Date) As clsDeadline
        Dim IDDeadline As Integer? = StravovaniDB.DejDeadlineObjednavky(pProvoz, pDobaVydeje, pDatum)
        If Not IDDeadline.HasValue Then Return Nothing

        Return TableBasedCollection(Of clsDeadline, Integer).GetItem(IDDeadline)
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)

    End Sub
End Class
