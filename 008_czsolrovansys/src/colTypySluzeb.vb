''' <summary>
''' Provides the shared collection of service types keyed by Short. It is created lazily on the
''' first DejTypySluzeb access over SharedDataTable, whose default view is then sorted by ID.
''' </summary>
Public Class colTypySluzeb
    Inherits cz.solrovan.common.TableBasedCollection(Of clsTypSluzby, Short)


    Private Shared mMyCol As colTypySluzeb = Nothing

    '''''''''' Is je klíčové slovo. Instance je PROMĚNNÁ!!!
    Public Shared ReadOnly Property DejTypySluzeb() As colTypySluzeb
        Get

            If mMyCol Is Nothing Then
                mMyCol = New colTypySluzeb(SharedDataTable)
                SharedDataTable.DefaultView.Sort = "ID"
            End If
            Return mMyCol
        End Get
    End Property

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
