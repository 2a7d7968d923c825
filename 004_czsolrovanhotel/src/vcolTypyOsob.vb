''' <summary>
''' Offers filtered, name-sorted views of person types, built only through its shared members
''' because the constructor is private; each member returns Nothing in design mode.
''' </summary>
Public Class vcolTypyOsob
    Inherits cz.solrovan.common.ViewBasedCollection(Of clsTypOsoby, Short)

    Private Sub New(RowFiltr As String, Sort As String)
        MyBase.New(RowFiltr, Sort)
    End Sub

    Public Shared Function DejPlatneTypyOsob() As vcolTypyOsob
        ' Returning before the Static line means design mode never builds the view.
        If sys.clsJadroISKAM.GetJadro.DesignMode Then Return Nothing

        ' Built on the first call outside design mode, then the same instance is returned, so
        ' every caller shares it.
        Static shMyCollection As New vcolTypyOsob("Zruseno IS NULL", "Nazev")
        Return shMyCollection
    End Function

    Public Shared Function DejTypyOsobProVratnici() As vcolTypyOsob
        If sys.clsJadroISKAM.GetJadro.DesignMode Then Return Nothing

        Static shMyCollection As New vcolTypyOsob("Zruseno IS NULL AND UbytovaciPruvodce=1", "Nazev")
        Return shMyCollection
    End Function
    Public Shared Function DejTypyOsobProNavstevy() As vcolTypyOsob
        If sys.clsJadroISKAM.GetJadro.DesignMode Then Return Nothing

        Static shMyCollection As New vcolTypyOsob("Zruseno IS NULL AND Navsteva=1", "Nazev")
        Return shMyCollection
    End Function

    Public Shared ReadOnly Property DejNezruseneTypyOsob() As vcolTypyOsob
        Get
            If sys.clsJadroISKAM.GetJadro.DesignMode Then Return Nothing
            ' Unlike DejPlatneTypyOsob, which has the same filter, each read builds a new view.
            Return New vcolTypyOsob("Zruseno IS NULL", "Nazev")
        End Get
    End Property

End Class
