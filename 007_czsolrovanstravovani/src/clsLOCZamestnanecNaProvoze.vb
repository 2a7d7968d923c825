' Provides the record linking an employee to an operation (table LOCZamestnanciNaProvozech), read
' through the Local connection with no Zmenil or Zmeneno columns. UpravLoadParams makes the shared
' collection load the whole table at start. LOCKlient turns IDLOCKlienti into a client object, and
' JmenoAPrijmeni reads the name through it. Barva is kept only in the object.
' colLOCZamestnanciNaProvozech gives out one instance over the shared table, sorted by ID.
Imports System.Data
Imports cz.solrovan.common

Public Class clsLOCZamestnanecNaProvoze
    Inherits DataRowBasedObject
    ''' <summary>
    ''' Runs last in GetLoadParams, so these values replace the SmallWithTimestampNoUpdates type and the TOP 0
    ''' query set there. Unlike the other objects, the base version is not called.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCZamestnanciNaProvozech WHERE 1=1"
    End Sub

    ''' <summary>
    ''' Held only in this field, never in the row, so setting it does not go through
    ''' MenimHodnotuPropertky and does not change table data.
    ''' </summary>
    Private mBarva As Integer
    Public Property Barva As Integer
        Get
            Return mBarva
        End Get
        Set(value As Integer)
            mBarva = value
        End Set
    End Property

    ''' <summary>
    ''' With no client (IDLOCKlienti empty), LOCKlient is Nothing and the name is empty.
    ''' </summary>
    Public ReadOnly Property JmenoAPrijmeni() As String
        Get
            Dim Klient As clsLOCKlient = LOCKlient
            If Klient Is Nothing Then Return String.Empty
            Return Klient.JmenoAPrijmeni
        End Get
    End Property

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim MyLoadParams As New DataRowBasedObject.LoadParams

        MyLoadParams.LoadCommandForAllMembers = "SELECT * FROM LOCZamestnanciNaProvozech WHERE 1=1"

        MyLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCZamestnanciNaProvozech"

        MyLoadParams.PrimaryKeyNameForQuery = "ID"

        MyLoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ' Local selects a different connection from the Stravovani connection used by the other
        ' record types here.
        MyLoadParams.ConnectionName = "Local"
        MyLoadParams.TableName = "LOCZamestnanciNaProvozech"
        MyLoadParams.HasValue = True
        ' No Zmenil or Zmeneno properties are declared in this class, which matches these two
        ' False flags.
        MyLoadParams.HasColumnZmenil = False
        MyLoadParams.HasColumnZmeneno = False
        MyLoadParams.CollectionName = "colLOCZamestnanciNaProvozech"
        UpravLoadParams(MyLoadParams)
        Return MyLoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    ''' <summary>
    ''' Read-only: the client link can be read here but has no setter.
    ''' </summary>
    Public ReadOnly Property LOCKlient As clsLOCKlient
        Get
            If Me("IDLOCKlienti") Is Nothing Then
                Return Nothing
            Else
                ' Clients are keyed by Integer, so IDLOCKlienti goes through CInt before the
                ' lookup.
                Return TableBasedCollection(Of clsLOCKlient, Integer).GetItem(CInt(Me("IDLOCKlienti")))
            End If
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCKlienti"
                Return New String() {"LOCKlient"}
        End Select
        Return New String() {ColumnName}
    End Function

End Class


Public Class colLOCZamestnanciNaProvozech
    Inherits TableBasedCollection(Of clsLOCZamestnanecNaProvoze, Integer)


    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)

    End Sub

    ''' <summary>
    ''' Shared field initializers run before the body of Shared Sub New, so this instance is created
    ''' before the DefaultView sort by ID is set on the same table.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colLOCZamestnanciNaProvozech(TableBasedCollection(Of clsLOCZamestnanecNaProvoze, Integer).SharedDataTable)
    Shared Sub New()
        TableBasedCollection(Of clsLOCZamestnanecNaProvoze, Integer).SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    Public Shared Function DejVsechnyZamestnanceNaProvozech() As colLOCZamestnanciNaProvozech
        Return mMyCollection
    End Function

End Class
