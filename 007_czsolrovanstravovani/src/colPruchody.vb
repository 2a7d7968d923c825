' Collection of clsPruchod keyed by Guid. The static constructor sorts the shared table's default
' view by DatumPruchodu. DejPruchodyKlienta wraps one client's passages for a date range, read
' through StravovaniDB, in a new collection.
Imports cz.solrovan.common

Public Class colPruchody
    Inherits TableBasedCollection(Of clsPruchod, Guid)

    Private Shared ReadOnly mMyCollection As New colPruchody(TableBasedCollection(Of clsPruchod, Guid).SharedDataTable)

    Shared Sub New()
        With TableBasedCollection(Of clsPruchod, Guid).SharedDataTable.DefaultView
            .Sort = "DatumPruchodu"
        End With
    End Sub

#Region "Pomocné funkce"
  Public Shared Function DejPruchodyKlienta(KlientID As Integer, DatumOd As Date, DatumDo As Date, Optional JenomMnouZadane As Boolean = False) As colPruchody
    Return New colPruchody(StravovaniDB.DejPruchodyKlienta(KlientID, DatumOd, DatumDo, JenomMnouZadane))
  End Function
#End Region

  Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)

    End Sub
End Class
