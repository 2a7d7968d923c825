' View of clsBunka objects defined by the given row filter and sort expression.
Imports cz.solrovan.common

Public Class vcolBunky
    Inherits ViewBasedCollection(Of clsBunka, Integer)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub
End Class
