' Loads the kIntervaly lookup table once and serves it as a shared, read-only list of Intervaly
' values with their descriptions. DejKolekci fills the cache on first use, and DejPopis searches
' it.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class colIntervaly

    Private Sub New()
    End Sub

    Private Shared mSeznam As ReadOnlyCollection(Of clsPopisEnumu(Of Intervaly))

    Public Shared ReadOnly Property DejKolekci As ReadOnlyCollection(Of clsPopisEnumu(Of Intervaly))
        Get
            ' Later calls return the cached list, so rows changed after the first load are not
            ' seen.
            If mSeznam Is Nothing Then
                Dim novyList As New List(Of clsPopisEnumu(Of Intervaly))
                Dim dtsData As DataTable = clsSQLDatabase.GetDatabase("Stravovani").SQL(
                        "SELECT ID,Popis FROM kIntervaly " &
                        "ORDER BY Popis")
                For Each r As DataRow In dtsData.Rows
                    ' Each ID is read as one character, and the code of that character becomes the
                    ' enum value.
                    novyList.Add(New clsPopisEnumu(Of Intervaly)(CType(CByte(Asc(r("ID"))), Intervaly), CStr(r("Popis"))))
                Next
                mSeznam = novyList.AsReadOnly
            End If
            Return mSeznam
        End Get
    End Property
    Public Shared Function DejPopis(ByVal Hodnota As Intervaly) As String
        Dim hodnotaEnum = colIntervaly.DejKolekci.SingleOrDefault(Function(f) f.ID = Hodnota)
        If hodnotaEnum IsNot Nothing Then Return hodnotaEnum.Popis
        Return ""
    End Function
End Class
