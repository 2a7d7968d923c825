Option Explicit On

Imports System.Collections.ObjectModel
Imports cz.solrovan.common

''' <summary>
''' Collection of operating units keyed by a Short ID, filled from the shared table of all units.
''' </summary>
Public Class colProvozy
  Inherits TableBasedCollection(Of clsProvoz, Short)
  '=======================================================================================================================================================================

#Region "MyCollection"

  Private Shared ReadOnly mMyCollection As colProvozy 'kolekce všech provozy, její členy se přidávají v konstruktoru

  Shared Sub New()
    ' Assigned first, before SharedDataTable is used anywhere in this constructor.
    LzeNacistZLokalni = True 'pokud je záloha (DataSet.xml) na disku, pak se má načítat ze zálohy.
    mMyCollection = New colProvozy(SharedDataTable)
    ' Sorting by Nazev is set on the shared table's default view once, here, rather than in each
    ' collection built from it.
    SharedDataTable.DefaultView.Sort = "Nazev" 'nastavím defaultní řazení DefaultView na "Nazev", aby z něj kolekce uspořádané podle Nazev za mne jen kopírovala položky bez řazení
  End Sub

  ''' <summary>
  ''' Vrací kolekci všech provozů.
  ''' </summary>
  Public Shared Function DejVsechnyProvozy() As colProvozy
    Return mMyCollection
  End Function

  ''' <summary>
  ''' Vrací kolekci provozů, jejíochž bloky mohu čist
  ''' </summary>
  Public Shared Function DejBlokyCteni() As colProvozy
    Dim lBloky As ObservableCollection(Of Short) = clsOpravneniProvozy.DejBlokyCteniKomplet
    ' If lBloky is Nothing, the lifted comparison gives Nothing, which If treats as False, so
    ' the Else branch is taken.
    If lBloky?.Count > 0 Then
      ' Only cancelled-free blocks the user may read. IDs {3, 7} give "ID IN (3,7)".
      Return New colProvozy(SharedDataTable.Select($"IDkTypyProvozu='B' AND Zruseno IS NULL AND ID IN ({String.Join(",", lBloky)})", "Nazev").CopyToDataTable)
    Else
      ' An empty copy of the table's schema, so no blocks are listed when there is no read permission.
      Return New colProvozy(SharedDataTable.Clone())
    End If
  End Function
#End Region

  ''' <summary>Vrací kolejě, které lze použít pro zadávání poradníků.</summary>
  Public Shared Function KolejeProPoradniky() As colProvozy
    ' Ordered by PoradnikyPoradi first; Nazev only breaks ties.
    Return New colProvozy(SharedDataTable.Select("IDkTypyProvozu='K' AND Zruseno IS NULL", "PoradnikyPoradi, Nazev").CopyToDataTable)
  End Function

  Public Shared Function StravovaciProvozy() As vcolProvozy
    ' A Static local is built on the first call; every later call returns that same instance.
    Static mStravovaciProvozy As vcolProvozy = New vcolProvozy("IDkTypyProvozu='M' AND Zruseno IS NULL", "Nazev") 'kolekce, která vrací všechny stravovací provozy
    Return mStravovaciProvozy
  End Function
  Public Shared Function DejStravovaciProvozyCteni() As colProvozy
    Dim lProvozy As ObservableCollection(Of Short) = clsOpravneniProvozy.DejProvozyCteni
    If lProvozy?.Count > 0 Then
      Return New colProvozy(SharedDataTable.Select($"IDkTypyProvozu='M' AND Zruseno IS NULL AND ID IN ({String.Join(",", lProvozy)})", "Nazev").CopyToDataTable)
    Else
      Return New colProvozy(SharedDataTable.Clone())
    End If
  End Function

  Public Shared Function Bloky() As vcolProvozy
    Static mBloky As vcolProvozy = New vcolProvozy("IDkTypyProvozu='B' AND Zruseno IS NULL", "Nazev") 'kolecje, která vrací všechny bloky
    Return mBloky
  End Function

  Public Shared Function Bloky(ByVal Where As String) As vcolProvozy
    Return New vcolProvozy("IDkTypyProvozu='B' AND Zruseno IS NULL AND " & Where, "Nazev")
  End Function

  Public Shared Function BlokyCteni(ByVal Where As String) As vcolProvozy
    Dim lBloky As ObservableCollection(Of Short) = clsOpravneniProvozy.DejBlokyCteniKomplet
    Return New vcolProvozy("IDkTypyProvozu='B' AND Zruseno IS NULL AND ID IN (" & If(lBloky IsNot Nothing AndAlso lBloky.Count > 0, String.Join(",", lBloky), "''") & ") AND " & Where, "Nazev")
  End Function

  Public Shared Function BlokyZapis() As vcolProvozy
    Dim lBloky As ObservableCollection(Of Short) = clsOpravneniProvozy.DejBlokyZapisKomplet
    Static mBlokyZapis As vcolProvozy = New vcolProvozy("IDkTypyProvozu='B' AND Zruseno IS NULL AND ID IN (" & If(lBloky IsNot Nothing AndAlso lBloky.Count > 0, String.Join(",", lBloky), "''") & ")", "Nazev")
    Return mBlokyZapis
  End Function

  Public Shared Function Koleje() As vcolProvozy
    Static mKoleje As vcolProvozy = New vcolProvozy("IDkTypyProvozu='K' AND Zruseno IS NULL", "Nazev") 'kolecje, která vrací všechny koleje
    Return mKoleje
  End Function

  Public Shared Function SkladoveProvozy() As vcolProvozy
    ' Storage uses the unit types B, F, K and M together.
    Static mSkladoveProvozy As vcolProvozy = New vcolProvozy("IDkTypyProvozu IN ('B', 'F', 'K', 'M') AND Zruseno IS NULL", "Nazev") 'kolecje, která vrací všechny provozy, které se používají hk skladu
    Return mSkladoveProvozy
  End Function

  Public Shared Function DejSkladoveProvozy() As colProvozy
    ' Same filter as SkladoveProvozy, but each call copies the rows into a new colProvozy.
    Return New colProvozy(SharedDataTable.Select("IDkTypyProvozu IN ('B', 'F', 'K', 'M') AND Zruseno IS NULL ", "Nazev").CopyToDataTable)
  End Function

  Public Shared Function ProvozyRoot() As vcolProvozy
    ' Root units are the ones with no IDProvozySkupina group.
    Static mProvozyRoot As vcolProvozy = New vcolProvozy("IDProvozySkupina IS NULL AND Zruseno IS NULL", "Nazev")
    Return mProvozyRoot
  End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub

End Class
