Imports cz.solrovan.common

Public Class colOdbery
    Inherits TableBasedCollection(Of clsOdber, Guid)

    ''' <summary>
    ''' Statická privátní instance, která jinak není široce přístupná.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As colOdbery = New colOdbery(SharedDataTable)


    Shared Sub New()
        ' Orders the shared table's default view by pickup date. This runs after mMyCollection is
        ' created, because field initializers run before this body.
        SharedDataTable.DefaultView.Sort = "DatumOdberu"
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
