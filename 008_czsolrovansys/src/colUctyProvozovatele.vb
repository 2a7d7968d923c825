Imports cz.solrovan.common

''' <summary>
''' Holds the operator accounts, with DejUctyProvozovatele lazily creating one cached collection
''' over SharedDataTable and sorting its default view by Nazev on that first creation only.
''' </summary>
Public Class colUctyProvozovatele

    Inherits TableBasedCollection(Of clsUcetProvozovatele, Short)

    Private Shared mMyCollection As colUctyProvozovatele = Nothing

    Public Sub New()
        ' Creates a separate, uncached collection over the same shared table and does not set the
        ' sort.
        MyBase.New(SharedDataTable)
    End Sub

    Public Shared ReadOnly Property DejUctyProvozovatele() As colUctyProvozovatele
        Get
            If mMyCollection Is Nothing Then
                mMyCollection = New colUctyProvozovatele(SharedDataTable)
                SharedDataTable.DefaultView.Sort = "Nazev"
            End If

            Return mMyCollection
        End Get
    End Property

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)

    End Sub

End Class
