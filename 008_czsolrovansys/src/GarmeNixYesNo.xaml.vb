Public Class GarmeNixYesNo

    Public Sub New(Message As String)
        ' Uses a scale of 1, the same default the model holds.
        Me.New(Message, 1)
    End Sub


    Public Sub New(Message As String, Scale As Double)

        ' Toto volání je vyžadováno návrháem.
        InitializeComponent()

        ' Přidejte jakoukoli inicializaci po volání InitializeComponent().
        DataContext = New GarmeNixYesNoModel(Message, Scale)

    End Sub

End Class
