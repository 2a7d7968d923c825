' Collection of clsBunka objects keyed by Short. DejVsechnyBunky wraps the shared table in a new
' collection, while DejBunkyPodleBlokuAPatra returns the DataTable that HotelDB gives for
' IDProvozyBlok and Patro without wrapping it.
Imports cz.solrovan.common
Imports System.Data

Public Class colBunky
    Inherits TableBasedCollection(Of clsBunka, Short)


    Public Shared Function DejVsechnyBunky() As colBunky
        Return New colBunky(SharedDataTable)
    End Function

    Public Shared Function DejBunkyPodleBlokuAPatra(ByVal IDProvozyBlok As Integer, ByVal Patro As Integer) As DataTable
        Return HotelDB.DejBunkyPodleBlokuAPatra(IDProvozyBlok, Patro)
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class
