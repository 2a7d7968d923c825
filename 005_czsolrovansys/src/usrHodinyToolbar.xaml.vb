Imports cz.solrovan.common
Imports cz.solrovan.utils

Partial Public Class usrHodinyToolbar

End Class
