Imports cz.solrovan.common

''' <summary>
''' Pohled pro kolekci dob vydeje
''' </summary>
Public Class vcolLOCDobyVydeje
    Inherits ViewBasedCollection(Of clsLOCDobaVydeje, Byte)


    ''' <summary>
    ''' RowFilter and Sort are passed unchanged to the base as view expressions.
    ''' </summary>
    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub
End Class
