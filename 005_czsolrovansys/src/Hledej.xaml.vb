' Search panel code-behind plus its view model, which wraps a search engine and exposes the query
' text and commands for searching and moving through highlighted results. Setting the query
' updates the engine and raises change notification. When a child window is present, it also
' pushes a Hledej URL that carries the query as the Co value.
Imports System.Windows.Controls
''' <summary>
''' Interaction logic for Hledej.xaml
''' </summary>
Public Partial Class Hledej
  Inherits UserControl

  Public Sub New()

    ' This call is required by the designer.
    InitializeComponent()

  End Sub

End Class

Public Class HledejModel
  Inherits cz.solrovan.common.clsViewModelBase

  Private ReadOnly mSearchEngine As cz.solrovan.common.clsSearchEngine = Nothing
  Public Sub New()
    MyBase.New()
    mSearchEngine = New cz.solrovan.common.clsSearchEngine

    ' Passes the mapping string CoHledat=>Hledat to the base class's change tracking for the
    ' engine.
    SledujPropertyChanged(mSearchEngine, "CoHledat=>Hledat")
  End Sub

  Public Property Hledat() As String
    Get
      Return SearchEngine.CoHledat
    End Get
    Set(ByVal value As String)
      SearchEngine.CoHledat = value
      OnPropertyChanged("Hledat")
      If ChildWindow IsNot Nothing Then
        ChildWindow.ChangeURL(cz.solrovan.common.clsISKAMURL.AddURL("", "Hledej").AddValue("Co", value))
      End If

    End Set
  End Property

  Public ReadOnly Property ComHledej() As System.Windows.Input.ICommand
    Get
      ' Builds a new command on every read. Searching is enabled only when the query has at least
      ' two characters, and the model and the Hledat property name are passed in with the
      ' handlers.
      Return New cz.solrovan.common.clsGenericCommand(Function() (Hledat IsNot Nothing AndAlso Hledat.Length >= 2),
                                                      AddressOf SearchEngine.Hledej,
                                                      Me, "Hledat")
    End Get
  End Property

  Public ReadOnly Property SearchEngine() As cz.solrovan.common.clsSearchEngine
    Get
      Return mSearchEngine
    End Get
  End Property
  Public ReadOnly Property ComVymazVyhledavani() As System.Windows.Input.ICommand
    Get
      ' Clears the query through the Hledat setter, so notification and the URL update run as they
      ' do for typed input.
      Return New cz.solrovan.common.clsGenericCommand(Sub() Hledat = "")
    End Get
  End Property

  Public ReadOnly Property ComDalsiHighLighted() As System.Windows.Input.ICommand
    Get
      Return New cz.solrovan.common.clsGenericCommand(Sub() SearchEngine.DalsiHighLightedResult())
    End Get
  End Property

  Public ReadOnly Property ComPredchoziHighLighted() As System.Windows.Input.ICommand
    Get
      Return New cz.solrovan.common.clsGenericCommand(Sub() SearchEngine.PredchoziHighLightedResult())
    End Get
  End Property

  Public ReadOnly Property ComZavolejCommandNaHighLighted() As System.Windows.Input.ICommand
    Get
      ' When nothing is highlighted, this runs a normal search instead of invoking a result.
      Return New cz.solrovan.common.clsGenericCommand(Sub()
                                                        If SearchEngine.HighLightedResult Is Nothing Then
                                                          ComHledej.Execute(Nothing)
                                                        Else
                                                          SearchEngine.ZavolejCommandNaHighLighted()
                                                        End If
                                                      End Sub)
    End Get
  End Property


End Class
