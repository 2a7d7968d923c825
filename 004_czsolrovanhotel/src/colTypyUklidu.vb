' Builds one shared colTypyUklidu over SharedDataTable, and DejTypyUklidu hands out that same
' instance on every call.
Option Explicit On
Option Strict On

Imports cz.solrovan.common

Public Class colTypyUklidu
  Inherits TableBasedCollection(Of clsTypUklidu, Short)

  Private Shared ReadOnly mMyCollection As New colTypyUklidu(SharedDataTable)

  Public Shared Function DejTypyUklidu() As colTypyUklidu
    Return mMyCollection
  End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub

End Class 'colTypyUklidu
