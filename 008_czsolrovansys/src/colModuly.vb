' Holds the single shared module collection, sorted by Nazev, and builds views of installed
' modules that hide Skryty ones from users who are not remote.
Imports cz.solrovan.common

Public Class colModuly
  Inherits TableBasedCollection(Of clsModul, Short)

#Region "Náměsíčníci"
  Shared Sub New()
    LzeNacistZLokalni = True
    mMyCollection = New colModuly(SharedDataTable)
    SharedDataTable.DefaultView.Sort = "Nazev"
  End Sub
  Private Shared ReadOnly mMyCollection As colModuly
#End Region

  Public Shared Function DejInstalovaneModuly() As vcolModuly
    Dim Filtr As String = "Instalovan=1"
    If Not clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsRemote Then Filtr &= " And Skryty=0"
    ' A Static local in a Shared function is built once, on the first call, with that call's
    ' filter. Every later call returns the same view, whoever is logged in by then.
    Static R As New vcolModuly(Filtr, "Nazev")
    Return R
  End Function

  Public Shared Function DejInstalovaneModulyPodleDLL(VybraneModuly As String) As vcolModuly
    ' VybraneModuly is inserted verbatim into IN (...), so it must already be a quoted list. A new
    ' view is built for each call's list.
    Dim Filtr As String = "Instalovan=1 AND DLL IN (" & VybraneModuly & ")"
    If Not clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsRemote Then Filtr &= " AND Skryty=0"
    Dim R As New vcolModuly(Filtr, "Nazev")
    Return R
  End Function

  Shared Function DejModuly() As colModuly
    Return mMyCollection
  End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub
End Class

Public Class vcolModuly
  Inherits ViewBasedCollection(Of clsModul, Short)
  Friend Sub New(ByVal Filtr As String, ByVal Sort As String)
    MyBase.New(Filtr, Sort)
  End Sub
End Class
