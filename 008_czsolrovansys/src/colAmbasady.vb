''' <summary>
''' Kolekce Ambasad
''' </summary>
Public Class colAmbasady
    Inherits common.TableBasedCollection(Of clsAmbasada, Integer)

    Private Shared ReadOnly mMyCollection As colAmbasady = Nothing

    Public Shared Shadows Function DejAmbasady() As colAmbasady
        ' Wraps the base collection's shared DataTable, so the result lists every loaded embassy.
        ' DejAmbasadyDleStatu instead wraps the table that SystemDB returns for one clsStat.
        Return New colAmbasady(common.TableBasedCollection(Of clsAmbasada, Integer).SharedDataTable)
    End Function

    Public Shared Function DejAmbasadyDleStatu(ByVal Stat As clsStat) As colAmbasady
        Return New colAmbasady(SystemDB.DejAmbasadyDleStatu(Stat))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
