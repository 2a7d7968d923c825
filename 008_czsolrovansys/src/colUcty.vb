' Holds the single shared collection of accounts, built once in the shared constructor over
' SharedDataTable sorted by IBAN; in design mode nothing is built and DejUcty returns Nothing.
Imports cz.solrovan.common

Public Class colUcty
    Inherits TableBasedCollection(Of clsUcet, Integer)


    Private Shared ReadOnly mMyCollectionVsechny As colUcty

    Shared Sub New()
        If Not clsJadroISKAM.GetJadro.DesignMode Then

            SharedDataTable.DefaultView.Sort = "IBAN"
            mMyCollectionVsechny = New colUcty(SharedDataTable)
        End If
    End Sub

    '''''''''' Is je klíčové slovo. Instance je PROMĚNNÁ!!!
    Public Shared Function DejUcty() As colUcty
        If clsJadroISKAM.GetJadro.DesignMode Then Return Nothing
        Return mMyCollectionVsechny
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
