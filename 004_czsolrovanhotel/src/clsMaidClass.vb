Partial Public Class clsMaid
    Inherits DataRowBasedObject

End Class
