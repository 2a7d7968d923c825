''' <summary>
''' Collection of constants. DejKonstanty always returns the one instance built over the shared
''' table.
''' </summary>
Public Class colKonstanty
    Inherits common.TableBasedCollection(Of clsKonstanta, Short)

    Private Shared ReadOnly mMyCollection As New colKonstanty(SharedDataTable)

    Public Shared Function DejKonstanty() As colKonstanty
        Return mMyCollection
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class
