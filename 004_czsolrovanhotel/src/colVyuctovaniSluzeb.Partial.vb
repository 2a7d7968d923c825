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

End Class
