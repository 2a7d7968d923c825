' Defines a pair of flags for documents, which Nastav sets to one shared value.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Printing
Imports System.Windows
Partial Class clsUbytovani


    Public Structure stcNastaveniDokladuOplaceno

        Public ZalohovyList As Boolean
        Public FakturaUctenka As Boolean

        ''' <summary>
        ''' Sets both flags at once, for example when both documents should be marked the same way.
        ''' </summary>
        Public Sub Nastav(ByVal Hodnota As Boolean)
            ZalohovyList = Hodnota
            FakturaUctenka = Hodnota
        End Sub

    End Structure



End Class
