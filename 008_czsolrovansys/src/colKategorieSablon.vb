' Lists the template categories from the kKategorieSablon table, ordered by Popis, and returns the
' description for a KategorieSablon value. The list is filled by one query on first access and is
' then shared by all callers.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class colKategorieSablon
Private Shared mSeznam As ReadOnlyCollection(Of clsPopisEnumu(Of KategorieSablon))

Private Sub New()

End Sub

Public Shared ReadOnly Property DejKolekci As ReadOnlyCollection(Of clsPopisEnumu(Of KategorieSablon))
Get
If colKategorieSablon.mSeznam Is Nothing Then
Dim ListBuilder = New List(Of clsPopisEnumu(Of KategorieSablon))
Dim Tabulka As System.Data.DataTable = clsSQLDatabase.GetDatabase("System").SQL("SELECT ID,Popis FROM kKategorieSablon ORDER BY Popis")
For Each RadekTabulky As System.Data.DataRow In Tabulka.Rows
' Each enum value comes from the character code of the first character of ID, so only that
' character counts. For example, "B" and "Bx" both give 66.
ListBuilder.Add(New clsPopisEnumu(Of KategorieSablon)(Asc(RadekTabulky("ID")), CStr(RadekTabulky("Popis"))))
Next
colKategorieSablon.mSeznam = ListBuilder.AsReadOnly()
End If
Return colKategorieSablon.mSeznam
End Get
End Property

Public Shared Function DejPopis(ByVal Hodnota As KategorieSablon) As String
' An unknown value gives an empty string, and an ID that appears twice makes SingleOrDefault
' throw.
Dim Prvek = colKategorieSablon.DejKolekci.SingleOrDefault(Function(f As clsPopisEnumu(Of KategorieSablon)) f.ID = Hodnota)
If Prvek IsNot Nothing Then
Return Prvek.Popis
End If
Return ""
End Function

End Class
