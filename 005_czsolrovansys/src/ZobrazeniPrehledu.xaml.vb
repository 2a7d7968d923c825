Imports cz.solrovan.common
''' <summary>
''' Okno přehledu ("Prehledy", "Prehled"): parametry a výsledek clsPrehledVysledek (DataContext) a jeho tisk.
''' </summary>
Public Partial Class ZobrazeniPrehledu
  Inherits UserControl

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

  End Sub

  ''' <summary>
  ''' Tisk přes dialog nastavení tisku (clsPrehledVysledek.Tisk).
  ''' </summary>
  Private Sub Tisk_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    Try
      DirectCast(DataContext, clsPrehledVysledek).Tisk()
    Catch ex As Exception
      clsLogError.LogError(ex)
    End Try
  End Sub

End Class
