Imports CO = cz.solrovan.common
Imports S = cz.solrovan.sys
Imports U = cz.solrovan.universal
Imports System.Collections.Concurrent

''' <summary>
''' Collection of clsVyuctovaniSluzby keyed by Integer, with behaviour inherited from
''' ViewBasedCollection.
''' </summary>
Public Class vcolVyuctovaniSluzeb
    Inherits CO.ViewBasedCollection(Of clsVyuctovaniSluzby, Integer)

    ''' <summary>
    ''' The service's billings that are not cancelled (clsSluzba loads them first).
    ''' </summary>
    Friend Sub New(ByVal Sluzba As clsSluzba)
        MyBase.New("IDSluzby=" & CO.clsSQLDatabase.NotNullFiltr(Sluzba.ID) & " AND Zruseno IS NULL", "Zacatek")
    End Sub

End Class
