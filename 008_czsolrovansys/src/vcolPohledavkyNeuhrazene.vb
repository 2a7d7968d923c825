' Holds a view-based collection of unpaid receivables filtered by Where and ordered by Splatnost,
' then Zmeneno. Its constructor also builds a colPohledavkyNeuhrazene with the same filter on a
' logged background thread and discards it.
Imports cz.solrovan.common
Imports System.Data.SqlTypes
Public Class vcolPohledavkyNeuhrazene
    Inherits ViewBasedCollection(Of clsPohledavkaNeuhrazena, Guid)
    Sub New(Where As String)
        MyBase.New(Where, "Splatnost, Zmeneno")
        clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                    Dim nactene As New colPohledavkyNeuhrazene(Where)
                                                End Sub)
    End Sub
End Class
