' Collection of clsBookingSpecialniCena objects keyed by Integer, with a shared instance over the
' shared table. Each factory call builds a new collection over a table from HotelDB, holding
' either all rows or those returned for a date range.
Imports cz.solrovan.common
Imports System.Windows.Controls
Imports System.Data
Imports System.Windows


Public Class colBookingSpecialniCeny
    Inherits  TableBasedCollection(Of clsBookingSpecialniCena, Integer)

    'Collection
    '###########################################################

    Private Shared ReadOnly mMyCollection As New colBookingSpecialniCeny(SharedDataTable)

    Public Shared Function DejSpecialniCeny() As colBookingSpecialniCeny
        Return New colBookingSpecialniCeny(HotelDB.DejBookingSpecialniCeny)
    End Function

    Public Shared Function DejSpecialniCenyVObdobi(ByVal DatumOd As Date, ByVal DatumDo As Date) As colBookingSpecialniCeny
        Return New colBookingSpecialniCeny(HotelDB.DejBookingSpecialniCenyVObdobi(DatumOd, DatumDo))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
