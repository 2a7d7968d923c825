' Integer-keyed collection of clsDopis items, built by the base class from a DataTable.
Imports cz.solrovan.common

Public Class colDopisy
    Inherits TableBasedCollection(Of clsDopis, Integer)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
