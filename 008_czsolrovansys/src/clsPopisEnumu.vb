Imports cz.solrovan.common
''' <summary>
''' Pairs a value of T with a description. ToString returns the description and Nazev returns the
''' member name.
''' </summary>
<NenabizetDoMetadat()> _
Public Class clsPopisEnumu(Of T)
    Implements IID

    Private ReadOnly mID As T
    Private ReadOnly mPopis As String
    Public ReadOnly Property ID() As T
        Get
            Return mID
        End Get
    End Property
    Public ReadOnly Property Popis() As String
        Get
            Return mPopis
        End Get
    End Property
    Public Sub New(ByVal ID As T, ByVal Popis As String)
        mID = ID
        mPopis = Popis
    End Sub
    Public ReadOnly Property Nazev() As String
        Get
            ' T must be an enum type, or GetName throws. A value that is not a defined member
            ' gives Nothing.
            Return System.Enum.GetName(GetType(T), mID)
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return mPopis
    End Function

    ''' <summary>
    ''' This private implementation gives ID to code using IID as an Object, while the public ID
    ''' stays typed as T.
    ''' </summary>
    Private ReadOnly Property ID1() As Object Implements IID.ID
        Get
            Return ID
        End Get
    End Property
End Class
