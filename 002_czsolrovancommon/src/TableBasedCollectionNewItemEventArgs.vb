''' <summary>
''' Event data holding a single DataRow, set once by the constructor and returned by a read-only
''' property.
''' </summary>
Public Class TableBasedCollectionNewItemEventArgs

    Private ReadOnly mItem As DataRow

    Public Sub New(ByVal Item As DataRow)
        mItem = Item
    End Sub

    Public ReadOnly Property Item() As DataRow
        Get
            Return mItem
        End Get
    End Property

End Class
