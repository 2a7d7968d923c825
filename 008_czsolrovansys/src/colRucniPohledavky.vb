' Collections over the shared RucniPohledavky rows. One static instance wraps the shared DataTable
' and is handed out by DejRucniPohledavky, while vcolRucniPohledavky gives filtered, sorted views.
Option Strict On
Option Explicit On
Public Class colRucniPohledavky
    Inherits cz.solrovan.common.TableBasedCollection(Of clsRucniPohledavka, Short)

    Private Shared ReadOnly mMyCollection As New colRucniPohledavky(cz.solrovan.common.TableBasedCollection(Of clsRucniPohledavka, Short).SharedDataTable)

    Public Shared Function DejRucniPohledavky() As colRucniPohledavky
        Return mMyCollection
    End Function

    Public Shared Function DejRucniPohledavkyProNabijeciDialog() As vcolRucniPohledavky
        ' Builds a new view on every call, keeping rows with NabijeciDialog=1 ordered by Popis.
        Return New vcolRucniPohledavky("NabijeciDialog=1", "Popis")
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class

Public Class vcolRucniPohledavky
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsRucniPohledavka, Short)
    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub
End Class
