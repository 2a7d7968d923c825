' Provides the single shared currency collection over the shared data table, along with views of
' uncancelled currencies that leave out the default one and a lookup by abbreviation that falls
' back to the database.
Imports cz.solrovan.common

Public Class colMeny
  Inherits TableBasedCollection(Of clsMena, Short)

  Private Shared ReadOnly mMyCollection As New colMeny(SharedDataTable)
  Shared Function DejMeny() As colMeny
    Return mMyCollection
  End Function

  Public Shared Function DejPrvniPouzivanouMenu() As clsMena
    ' The view excludes the default currency, so this returns the first used non-default currency
    ' in Poradi, Zkratka order.
    Return DejPouzivaneMeny(True).ItemAt(0)
  End Function

  Public Shared Function DejPouzivaneMeny(ByVal JenPouzivane As Boolean) As vcolMeny
    If clsParametr.Jadro.VychoziMena.Hodnota IsNot Nothing Then
      Return New vcolMeny(JenPouzivane, clsParametr.Jadro.VychoziMena.Hodnota.ID)
    Else
      ' With no default currency set, -1 is passed, so ID<>-1 excludes no row.
      Return New vcolMeny(JenPouzivane, -1)
    End If
  End Function

  Shared Function DejMenuDleZkratky(ByVal Zkratka As String) As clsMena
    ' The cached table is searched first. Only on a miss is the database queried, and its rows are
    ' merged into the shared table before GetItem so that the lookup finds them.
    Dim poleDocasnychRadku As DataRow() = SharedDataTable.Select("Zkratka=" & clsSQLDatabase.NotNullFiltr(Zkratka) & " AND Zruseno IS NULL")
    If poleDocasnychRadku.Length > 0 Then
      Return GetItem(CShort(CInt(poleDocasnychRadku(0)("ID"))))
    Else
      Dim Tabulka As DataTable = SystemDB.MenyDleZkratky(Zkratka)
      If Tabulka.Rows.Count > 0 Then
        UpdateSharedTable(Tabulka)
        Return GetItem(CShort(CInt(Tabulka.Rows(0)("ID"))))
      Else
        Return Nothing
      End If
    End If
  End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub
End Class

Public Class vcolMeny
  Inherits ViewBasedCollection(Of clsMena, Short)
  Friend Sub New()
    ' The filter 1=0 matches no row, so this view is always empty.
    MyBase.New("1=0", "")
  End Sub

  Friend Sub New(ByVal JenPouzivane As Boolean, ByVal IDVychoziMeny As Short)
    'vcolMeny implicitně řadíme podle poradi, nikoliv podle nazev jako colMeny
    MyBase.New("Zruseno IS NULL" & If(JenPouzivane, " AND Pouzivat=" & clsSQLDatabase.NotNullFiltr(JenPouzivane), "") & " AND ID<>" & clsSQLDatabase.NotNullFiltr(IDVychoziMeny), "Poradi, Zkratka")
  End Sub
End Class
