' Builds a shared read-only list of GoPay payment states from the kGoPayStavPlatby table and maps
' a state value to its description. DejPopis reads the list through DejKolekci, which loads it
' when it is first needed.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class colGoPayStavPlatby
Private Shared mSeznam As ReadOnlyCollection(Of clsPopisEnumu(Of GoPayStavPlatby))

Private Sub New()

End Sub

Public Shared ReadOnly Property DejKolekci As ReadOnlyCollection(Of clsPopisEnumu(Of GoPayStavPlatby))
Get
' The query runs only while the cache is empty, so later reads reuse the same list and do not see
' table changes made while the process runs.
If colGoPayStavPlatby.mSeznam Is Nothing Then
Dim ListBuilder = New List(Of clsPopisEnumu(Of GoPayStavPlatby))
Dim Tabulka As System.Data.DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kGoPayStavPlatby ORDER BY Popis")
For Each RadekTabulky As System.Data.DataRow In Tabulka.Rows
ListBuilder.Add(New clsPopisEnumu(Of GoPayStavPlatby)(Asc(RadekTabulky("ID")), CStr(RadekTabulky("Popis"))))
Next
colGoPayStavPlatby.mSeznam = ListBuilder.AsReadOnly()
End If
Return colGoPayStavPlatby.mSeznam
End Get
End Property

Public Shared Function DejPopis(ByVal Hodnota As GoPayStavPlatby) As String
' If no entry matches, the result is an empty string; if two entries share an ID, SingleOrDefault
' throws.
Dim Prvek = colGoPayStavPlatby.DejKolekci.SingleOrDefault(Function(f As clsPopisEnumu(Of GoPayStavPlatby)) f.ID = Hodnota)
If Prvek IsNot Nothing Then
Return Prvek.Popis
End If
Return ""
End Function

End Class
