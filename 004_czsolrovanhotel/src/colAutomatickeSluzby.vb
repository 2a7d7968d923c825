' Holds collections of automatic services: one shared instance built once from SharedDataTable, a
' view of the non-cancelled services, and a collection filtered by a WHERE condition.
Imports cz.solrovan.common

''' <summary>
''' Kolekce všech automatických služeb.
''' </summary>
Public Class colAutomatickeSluzby
    Inherits TableBasedCollection(Of clsAutomatickaSluzba, Integer)

    ''' <summary>
    ''' This is created when the type initializes, and DejKolekci returns this same instance on
    ''' every call.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colAutomatickeSluzby(SharedDataTable)
    Friend Sub New(Where As String)
        MyBase.New(Where)
    End Sub

    Public Shared Function DejKolekci() As colAutomatickeSluzby
        Return mMyCollection
    End Function

    Public Shared Function DejAutomatickeSluzby() As vcolAutomatickeSluzby
        Return New vcolAutomatickeSluzby
    End Function

    Public Shared Function DejAutSluzbyPriUbytovaniBezCenikoveCeny() As colAutomatickeSluzby

        ' The condition selects non-cancelled services whose IDkTypyUbytovani is 'U' and whose
        ' DleCeniku is 0, and each call builds a new collection.
        Return New colAutomatickeSluzby("Zruseno IS NULL AND IDkTypyUbytovani='U' AND DleCeniku=0")
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

  
End Class


''' <summary>
''' Kolekce všech automatických služeb.
''' </summary>
Public Class vcolAutomatickeSluzby
    Inherits ViewBasedCollection(Of clsAutomatickaSluzba, Integer)

    Friend Sub New()
        MyBase.New("Zruseno IS NULL", "Nazev")
    End Sub


End Class
