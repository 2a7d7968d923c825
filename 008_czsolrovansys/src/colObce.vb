' Shared collection class for towns, keyed by Integer, with a helper that passes a catalog file
' path to SystemDB for loading.
Imports cz.solrovan.common

Public Class colObce
  Inherits TableBasedCollection(Of clsObec, Integer)

#Region "Naméíčníci"
#End Region
#Region "Metody sdílené"
  Shared Sub nactiKatalogObciCastiObciAUlic(ByVal Cesta As String)
    SystemDB.nactiKatalogObciCastiObciAUlic(Cesta)
  End Sub
  Shared Function NajdiNeboVytvorObec(ByVal Stat As clsStat, ByVal Mesto As String, ByVal PSC As String) As clsPSC
    Return Nothing
  End Function
#End Region

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub
End Class
