' Builds one shared colTypyVypujcek over SharedDataTable, and DejTypyVypujcek returns that same
' instance each time it is called.
Option Explicit On
Option Strict On

Imports cz.solrovan.common

Public Class colTypyVypujcek
  Inherits TableBasedCollection(Of clsTypVypujcky, Short)

  Private Shared ReadOnly mMyCollection As New colTypyVypujcek(SharedDataTable)

  Public Shared Function DejTypyVypujcek() As colTypyVypujcek
    Return mMyCollection
  End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub

End Class 'colTypyVypujcek
