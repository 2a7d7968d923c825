' Collection of clsKdoSmiKam items keyed by Short. Its shared helpers pass queries and changes
' through to HotelDB.
Imports cz.solrovan.common


Public Class colKdoSmiKam
    Inherits TableBasedCollection(Of clsKdoSmiKam, Short)

    Public Shared Function KdoSmiKamKDatu(ByVal Den As Date) As DataTable
        Return HotelDB.KdoSmiKamKDatu(Den)
    End Function

    ''' <summary>
    ''' Returns the table produced by HotelDB and then refreshes the shared table, so cached items
    ''' reflect the change just written.
    ''' </summary>
    Public Shared Function NastavKdoSmiKam(ByVal TypOsoby As clsTypOsoby, ByVal TypPokoje As clsTypPokoje, ByVal Den As Date, ByVal NovaHodnota As Boolean) As DataTable
        NastavKdoSmiKam = HotelDB.NastavKdoSmiKam(TypOsoby.ID, TypPokoje.ID, Den, NovaHodnota)
        UpdateSharedTable()
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub


End Class
