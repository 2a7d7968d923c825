Imports cz.solrovan.common
Imports System.Data.SqlTypes
Imports System.Data.DataTable
''' <summary>
''' A collection of clsPohledavkaNeuhrazena items keyed by Guid, filled by the TableBasedCollection
''' base from either a filter string or a ready DataTable. The shared functions hand stay IDs, with
''' or without service IDs, to SystemDB and return its Guid IDs.
''' </summary>
Public Class colPohledavkyNeuhrazene
    Inherits TableBasedCollection(Of clsPohledavkaNeuhrazena, Guid)

    Public Sub New(Where As String)
        MyBase.New(Where)
    End Sub
    ''' <summary>
    ''' Wraps the single stay in a list and passes Nothing for services.
    ''' </summary>
    Public Shared Function DejIDPohledavekKUbytovani(IDUbytovani As Integer) As IEnumerable(Of Guid)

        Dim idub As New Generic.List(Of Integer)
        idub.Add(IDUbytovani)

        Return DejIDPohledavekKUbytovanimASluzbam(idub, Nothing)
    End Function
    ''' <summary>
    ''' Calls its own SystemDB method rather than routing through DejIDPohledavekKUbytovanimASluzbam
    ''' with Nothing for services.
    ''' </summary>
    Public Shared Function DejIDPohledavekKUbytovanim(UbytovaniIDs As IEnumerable(Of Integer)) As IEnumerable(Of Guid)
        Return SystemDB.DejIDPohledavekSDluhemKUbytovanim(UbytovaniIDs)
    End Function
    Public Shared Function DejIDPohledavekKUbytovanimASluzbam(UbytovaniIDs As IEnumerable(Of Integer), SluzbyIDs As IEnumerable(Of Integer)) As IEnumerable(Of Guid)
        Return SystemDB.DejIDPohledavekSDluhemKUbytovanimASluzbam(UbytovaniIDs, SluzbyIDs)
    End Function

    ''' <summary>
    ''' Lets already loaded rows be wrapped without a new query.
    ''' </summary>
    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
