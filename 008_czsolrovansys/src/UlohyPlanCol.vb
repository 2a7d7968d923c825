' Holds task plans: one shared collection built over the shared table, plus filtered views that
' are created anew on each call. DejNezruseneUlohy shows plans that are not cancelled;
' DejAktivniUlohy also requires them to be active.
Imports cz.solrovan.common

Public Class colUlohyPlan
    Inherits TableBasedCollection(Of clsUlohaPlan, Integer)

    ''' <summary>
    ''' Built once, when the class is first used, and returned by every DejKolekci call.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colUlohyPlan(SharedDataTable)

    Public Shared Function DejKolekci() As colUlohyPlan
        Return mMyCollection
    End Function

    Public Shared Function DejAktivniUlohy() As vcolUlohyPlan
        Return New vcolUlohyPlan
    End Function

    Public Shared Function DejNezruseneUlohy() As vcolUlohyPlan
        Return New vcolUlohyPlan(True)
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolUlohyPlan
    Inherits ViewBasedCollection(Of clsUlohaPlan, Integer)

    '------------tady vsechny pomocne kolekce-------------

    Friend Sub New()
        MyBase.New("Aktivni=1 AND Zruseno IS NULL", "")
    End Sub

    Friend Sub New(ByVal Zrusene As Boolean)
        MyBase.New("Zruseno IS NULL", "")
    End Sub

End Class
