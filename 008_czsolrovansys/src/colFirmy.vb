' Provides the shared company collection, a cached view of faculties, and the entry point of the
' import task. The shared constructor sorts the shared table's default view by Nazev before any
' shared member is used. Fakulty builds its view on first access and reuses it afterwards.
Imports cz.solrovan.common

Public Class vcolFirmy
    Inherits ViewBasedCollection(Of clsFirma, Integer)

    Public Sub New(RowFilter As String, [Sort] As String)
        MyBase.New(RowFilter, [Sort])
    End Sub

End Class
Public Class colFirmy
    Inherits TableBasedCollection(Of clsFirma, Integer)

    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "Nazev"
    End Sub

#Region "Načítání dat"


    Private Shared mFakulty As vcolFirmy

    Public Shared ReadOnly Property Fakulty As vcolFirmy
        Get
            If mFakulty Is Nothing Then
                ' Selects only companies that have a ZkratkaFakulty, ordered by that abbreviation.
                mFakulty = New vcolFirmy("ZkratkaFakulty IS NOT NULL", "ZkratkaFakulty")
            End If
            Return mFakulty
        End Get
    End Property

#End Region

#Region "Přídání mazání"

    Private Shared mMyCollection As New colFirmy(SharedDataTable)

    Public Shared Function DejFirmy() As colFirmy
        Return mMyCollection
    End Function


#End Region

    ''' <summary>
    ''' Úloha jobworkeru (jako colKlienti.ImportujKlienty): import firem z databáze ImportExport.
    ''' Výjimku zapíše do logu úlohy a do jejího Status jádro (clsJadroISKAM.ProvedUlohu).
    ''' </summary>
    Public Shared Sub ImportujFirmy(ByVal Log As clsUlohaProvedena)
        ' Passes only the ID of the run's UlohaLogy to SystemDB, which does the import.
        SystemDB.ImportujFirmy(Log.UlohaLogy.ID)
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
