Imports cz.solrovan.common
''' <summary>
''' Editor přehledu ("Prehledy", "EditorPrehledu"): šablona zobrazení (DefiniceControlu) přehledu clsPrehled (DataContext
''' panelu Obsah; DataContext záložky je model s OnClose) nad strukturou jeho datového typu.
''' </summary>
Public Partial Class EditorPrehledu
  Inherits UserControl

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

  End Sub

  Private Sub Uloz_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    Try
      DirectCast(Obsah.DataContext, clsPrehled).SaveMe()
    Catch ex As Exception
      clsLogError.LogError(ex)
      clsJadroISKAM.GetJadro.ErrorDialog(ex.Message)
    End Try
  End Sub

End Class
