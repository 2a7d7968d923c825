' Reads the VAT rates from the kSazbyDPH table once, caches them as a read-only list sorted by
' description, and lets DejPopis find the label for a SazbyDPH value.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class colSazbyDPH
Private Shared mSeznam As ReadOnlyCollection(Of clsPopisEnumu(Of SazbyDPH))

Private Sub New()

End Sub

Public Shared ReadOnly Property DejKolekci As ReadOnlyCollection(Of clsPopisEnumu(Of SazbyDPH))
Get
If colSazbyDPH.mSeznam Is Nothing Then
Dim ListBuilder = New List(Of clsPopisEnumu(Of SazbyDPH))
Dim Tabulka As System.Data.DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kSazbyDPH ORDER BY Popis")
For Each RadekTabulky As System.Data.DataRow In Tabulka.Rows
ListBuilder.Add(New clsPopisEnumu(Of SazbyDPH)(Asc(RadekTabulky("ID")), CStr(RadekTabulky("Popis"))))
Next
' The shared field is assigned only after every row has been read, so a failed query leaves it
' empty and the next read tries again.
colSazbyDPH.mSeznam = ListBuilder.AsReadOnly()
End If
Return colSazbyDPH.mSeznam
End Get
End Property

Public Shared Function DejPopis(ByVal Hodnota As SazbyDPH) As String
' The result is an empty string when no rate matches, and SingleOrDefault throws on duplicate IDs.
Dim Prvek = colSazbyDPH.DejKolekci.SingleOrDefault(Function(f As clsPopisEnumu(Of SazbyDPH)) f.ID = Hodnota)
If Prvek IsNot Nothing Then
Return Prvek.Popis
End If
Return ""
End Function

End Class
