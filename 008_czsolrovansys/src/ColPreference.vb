' Keeps one shared preference collection built on the base class's shared data table, and finds a
' single preference by its number.
Imports cz.solrovan.common

Public Class colPreference
    Inherits TableBasedCollection(Of clsPreference, Int16)

    Private Shared ReadOnly mMyCollection As New colPreference(TableBasedCollection(Of clsPreference, Int16).SharedDataTable)

    Public Shared Function DejMePreference() As colPreference
        Return mMyCollection
    End Function

    Public Shared Function DejPreferenci(ByVal CisloPreference As Int16) As clsPreference
        ' SingleOrDefault returns Nothing when no item has the number and throws when two items
        ' share it.
        Return (From aItem In DejMePreference() Where aItem.CisloPreference = CisloPreference).SingleOrDefault
    End Function

    Public Sub New(ByVal DT As System.data.DataTable)
        MyBase.New(DT)
    End Sub


End Class
