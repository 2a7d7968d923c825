Imports cz.solrovan.common
''' <summary>
''' Collection of clsUlohaLogy built from a DataTable and keyed by Int32.
''' </summary>
Public Class colUlohyLogy
    Inherits TableBasedCollection(Of clsUlohaLogy, Int32)
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
