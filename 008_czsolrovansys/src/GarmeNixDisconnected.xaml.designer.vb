Partial Public Class GarmeNixDisconnected
    Inherits System.Windows.Controls.UserControl


End Class
