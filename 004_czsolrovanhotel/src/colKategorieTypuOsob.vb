' Holds one shared, Nazev-sorted collection of person-type categories over the shared table. The
' shared constructor builds it and DejKategorieTypuOsob returns it. In design mode the constructor
' stops early and the getter returns Nothing.
Imports cz.solrovan.sys
Public Class colKategorieTypuOsob
    Inherits common.TableBasedCollection(Of clsKategorieTypuOsoby, Int16)

#Region " Shared Collection Vytvoření "
    Shared ReadOnly mMyCollectionVsechny As colKategorieTypuOsob
    Shared Sub New()
        If clsJadroISKAM.GetJadro.DesignMode Then
            Exit Sub
        End If
        SharedDataTable.DefaultView.Sort = NameOf(clsKategorieTypuOsoby.Nazev)
        mMyCollectionVsechny = New colKategorieTypuOsob(SharedDataTable)
    End Sub
    Public Shared Function DejKategorieTypuOsob() As colKategorieTypuOsob
        If clsJadroISKAM.GetJadro.DesignMode Then
            Return Nothing
        End If
        Return mMyCollectionVsechny
    End Function
#End Region 'Shared Collection Vytvoření

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
