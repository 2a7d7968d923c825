' Loads the frequency descriptions from the kFrekvence table of the System database on first use
' and keeps them in a shared read-only list sorted by Popis. DejPopis searches that list to turn a
' Frekvence value into its text.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class colFrekvence
Private Shared mSeznam As ReadOnlyCollection(Of clsPopisEnumu(Of Frekvence))

Private Sub New()

End Sub

Public Shared ReadOnly Property DejKolekci As ReadOnlyCollection(Of clsPopisEnumu(Of Frekvence))
Get
If colFrekvence.mSeznam Is Nothing Then
Dim ListBuilder = New List(Of clsPopisEnumu(Of Frekvence))
Dim Tabulka As System.Data.DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kFrekvence ORDER BY Popis")
For Each RadekTabulky As System.Data.DataRow In Tabulka.Rows
' Asc converts ID to text and takes the character code of its first character, so an ID of "A"
' becomes 65.
ListBuilder.Add(New clsPopisEnumu(Of Frekvence)(Asc(RadekTabulky("ID")), CStr(RadekTabulky("Popis"))))
Next
colFrekvence.mSeznam = ListBuilder.AsReadOnly()
End If
Return colFrekvence.mSeznam
End Get
End Property

Public Shared Function DejPopis(ByVal Hodnota As Frekvence) As String
Dim Prvek = colFrekvence.DejKolekci.SingleOrDefault(Function(f As clsPopisEnumu(Of Frekvence)) f.ID = Hodnota)
If Prvek IsNot Nothing Then
Return Prvek.Popis
End If
Return ""
End Function

End Class
