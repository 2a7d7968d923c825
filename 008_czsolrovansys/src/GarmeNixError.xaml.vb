Partial Public Class GarmeNixError
    Inherits System.Windows.Controls.UserControl
    Enum Modes
        [Error]
        Warning
        Info
    End Enum


    Sub New(ByVal Message As String, ByVal TimeOut As Integer, ByVal Mode As Modes)
        Me.InitializeComponent()
        ' Message, TimeOut and Mode are passed straight to GarmeNixErrorModel, which becomes the
        ' DataContext.
        Me.DataContext = New GarmeNixErrorModel(Message, TimeOut, Mode)
    End Sub
End Class
