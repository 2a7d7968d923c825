''' <summary>
''' Dialog nastavení tisku (adresa "Jadro", "NastaveniTiskuDlg"), který čte clsPrehledVysledek.Tisk.
''' </summary>
Public Class GarmeNixNastaveniTisku

    Public Sub New(Prehled As clsPrehled)

        ' Toto volání je vyžadováno návrhářem.
        InitializeComponent()

        DataContext = New GarmeNixNastaveniTiskuModel(Prehled)

    End Sub

End Class
