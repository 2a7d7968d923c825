Partial Public Class GarmeNixError
    Inherits System.Windows.Controls.UserControl


End Class
