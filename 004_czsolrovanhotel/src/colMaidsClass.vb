Imports cz.solrovan.common
Partial Public Class colMaids
    Inherits TableBasedCollection(Of clsMaid, Int16)

End Class
