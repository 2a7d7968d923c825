Imports cz.solrovan.common

''' <summary>
''' Číselník Uživatelské skupiny
'''    Připravovaný Write.vb
'''    Vytvořen k dnešnímu datu 14.2.2013 9:18:39
'''    Na základě MasterSqlTable UzivateleSkupiny dostupném z databáze.
''' </summary>
Public Class colUzivateleSkupiny
    Inherits TableBasedCollection(Of clsUzivateleSkupina, Short)

#Region "Sdílené vlastnosti"
    ''' <summary>
    ''' Kolekce připravená pro potřeby sdílení
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mMycollection As colUzivateleSkupiny = Nothing


    ''' <summary>
    ''' vrací připravenou kolekci pro tento typ
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DejUzivateleSkupiny() As colUzivateleSkupiny
        Get
            ' Created on first access, not when the type is initialised.
            If mMycollection Is Nothing Then
                mMycollection = New colUzivateleSkupiny(SharedDataTable)
                ' The sort is set only when the collection is first created. It applies to the
                ' shared table's default view.
                SharedDataTable.DefaultView.Sort = "Nazev"
            End If
            Return mMycollection
        End Get
    End Property
#End Region

#Region "Konstruktory"
    ''' <summary>
    ''' Instanciuje novou kolekci
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

#End Region

End Class
