' Gives two ways to get jidelnicky. One is the single shared collection over the shared table,
' sorted by ID in the static constructor; the other is a fresh collection built from a query for
' today.
Imports cz.solrovan.common

''' <summary>
''' Kolekce jídelníčků
''' </summary>
Public Class colLOCJidelnicky
    Inherits TableBasedCollection(Of clsLOCJidelnicek, Int32)

    Private Shared ReadOnly mMyCollection As New colLOCJidelnicky(TableBasedCollection(Of clsLOCJidelnicek, Int32).SharedDataTable)

    Shared Sub New()
        TableBasedCollection(Of clsLOCJidelnicek, Int32).SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    Public Shared Function DejVsechnyJidelnicky() As colLOCJidelnicky
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Vrátí kolekci jídelníčků pro dnešní den
    ''' </summary>
    Public Shared Function DejJidelnickyDnes(ByVal DobaVydeje As clsLOCDobaVydeje) As colLOCJidelnicky
        ' The date is taken at call time, so a collection kept past midnight still holds the
        ' earlier day.
        Dim DT As DataTable = StravovaniDB.DejJidelnickyLOCDnes(DateTime.Today, DobaVydeje)
        Return New colLOCJidelnicky(DT)
    End Function


    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
