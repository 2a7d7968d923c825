''' <summary>
''' Collection of clsUklid objects keyed by Integer, built over the given DataTable.
''' </summary>
Public Class colUklidy
    Inherits common.TableBasedCollection(Of clsUklid, Integer)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
