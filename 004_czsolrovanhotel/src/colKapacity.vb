Imports cz.solrovan.common
Imports cz.solrovan.sys
Public Class colKapacity
    Inherits TableBasedCollection(Of clsKapacita, Integer)

#Region " Shared Collection Vytvoření "
    Friend Sub New(Where As String)
        MyBase.New(Where)
    End Sub
    Private Shared ReadOnly mVsechnyKapacity As New colKapacity(SharedDataTable)
    ''' <summary>
    ''' Tato kolekce funguje jako shared kolekce načtená při prvním přístupu o Initial kritérium a pak si již jen čte data ze sdíleného DT. Proto je potřeba ji načítat tímto způsobem.
    ''' </summary>
    Public Shared ReadOnly Property DejVsechnyKapacity As colKapacity
        Get
            ' The sort is set on the shared view on every access: by name, then the newest change
            ' first. It affects every consumer of that view.
            SharedDataTable.DefaultView.Sort = NameOf(clsKapacita.Nazev) & ", " & NameOf(clsKapacita.Zmeneno) & " DESC"
            Return mVsechnyKapacity
        End Get
    End Property
#End Region ' Shared Collection Vytvoření

    ''' <summary>
    ''' Vrací kapacity, které jsou použity na zadaných objektech
    ''' </summary>
    Public Shared ReadOnly Property DejKapacityNaBloku(Provoz As clsProvoz) As colKapacity
        Get
            ' Distinct capacities of rooms in the given block that are not cancelled. Only ID and
            ' Zmeneno are selected.
            Return New colKapacity("SELECT DISTINCT K.ID, K.Zmeneno FROM Kapacity K INNER JOIN Pokoje P ON P.IDKapacity=K.ID WHERE P.Zruseno IS NULL AND P.IDProvozyBlok=" & clsSQLDatabase.NotNull(Provoz.ID))
        End Get
    End Property

    Public Sub New()
    End Sub
    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
