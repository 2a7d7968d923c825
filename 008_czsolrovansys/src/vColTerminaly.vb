''' <summary>
''' Terminal list filtered and sorted by a row filter and a sort string.
''' </summary>
Public Class vcolTerminaly
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsTerminal, Int16)
    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub
End Class
