' Hosts the disconnection message and button caption in a GarmeNixDisconnectedModel set as
' DataContext.
Partial Public Class GarmeNixDisconnected
    Inherits System.Windows.Controls.UserControl


    Sub New(ByVal Message As String, ByVal PopisTlacitka As String)
        Me.InitializeComponent()
        Me.DataContext = New GarmeNixDisconnectedModel(Message, PopisTlacitka)
    End Sub
End Class
