Imports cz.solrovan.common
''' <summary>
''' Obsahuje kolekci ciselnika typu LOCTypyZalozekTS. Data načítána na základě pokynů dodaných pro DT (viz metoda GetLoadParams()).
''' </summary>
''' <remarks></remarks>
Public Class colLOCTypyZalozekTS
    Inherits TableBasedCollection(Of clsLOCTypZalozkyTS, Int16)

    Private Shared ReadOnly mMyCollection As colLOCTypyZalozekTS

    Shared Sub New()
        ' Built once when the type is first used. DejVsechnyTypyZalozekTS always returns this
        ' instance over the shared table.
        mMyCollection = New colLOCTypyZalozekTS(TableBasedCollection(Of clsLOCTypZalozkyTS, Int16).SharedDataTable)

        'Výchozí řazení
        TableBasedCollection(Of clsLOCTypZalozkyTS, Int16).SharedDataTable.DefaultView.Sort = "Poradi"
    End Sub

    ''' <summary>
    ''' Vrací kolekci typů záložek tabulkové sestavy.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DejVsechnyTypyZalozekTS() As colLOCTypyZalozekTS
        Return mMyCollection
    End Function

    ''' <summary>
    ''' Not given the shared DataTable, unlike the instance returned by DejVsechnyTypyZalozekTS.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
