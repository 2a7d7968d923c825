Imports cz.solrovan.common

''' <summary>
''' Číselník  Zdroje
'''    Připravovaný Write.vb
'''    Vytvořen k dnešnímu datu 27.9.2013 16:18:34
'''    Na základě MasterSqlTable Zdroje dostupném z databáze.
''' Viz. také třídy: clsZdroj
''' </summary>
Public Class colZdroje
    Inherits TableBasedCollection(Of clsZdroj, Short)


    ''' <summary>
    ''' Built once, when the type is initialised, over the shared table.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colZdroje(SharedDataTable)
    ''' <summary>
    ''' Vrací připravenou kolekci pro tento typ
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejZdroje() As colZdroje
        ' No lazy creation. Every caller gets the same shared instance.
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Instanciuje novou kolekci
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
