Imports cz.solrovan.common
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Imports System.Windows.Documents

''' <summary>
''' Tohle je udělátko, které slouží k zabránění práce s preview controlou, kde je potřeba mít připojený dispatcher (standardní document viewer) 
''' Přiznám se, nerozumím tomu úplně, proč to tak je, ale tahle práce okolo doc viewer je alfa a omega programování, i tak ji chci mít tam kde mě to napadne. tak jsem si ji dal kus dál. 
''' </summary>
''' <remarks></remarks>
Public Class GarmeNixPrintPreview
    Inherits DocumentViewer
    ''' <summary>
    ''' Paginator, který se přiřazuje k controlce. v něm se nachazí design dokumentu pro tisk
    ''' </summary>
    ''' <remarks></remarks>
    Private mPaginator As GarmeNixPaginator
    ''' <summary>
    ''' Stream, který přenáší informace mezi prints preview a samotným frame working printing dokumentu (ten je umisťen uvnitř PaginatoruL
    ''' </summary>
    ''' <remarks></remarks>
    Private mMS As MemoryStream

    ''' <summary>
    ''' Kept so printing can paginate the fixed document when no flow document is set.
    ''' </summary>
    Private mFixedDocument As FixedDocument

    ''' <summary>
    ''' Zajišťuje, zobrazení zadaného dokumentu v preview. Je potřeba reaktivace pokud nahodíte .visible z false to true. nebo pokud na ně nemrknete, tak se nenačítá. takže můžete chodit po formu a není to entem zátěž
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly DokumentProperty As DependencyProperty =
        DependencyProperty.Register("Dokument", GetType(FlowDocument), GetType(GarmeNixPrintPreview), 
        New FrameworkPropertyMetadata(Nothing, AddressOf Dokument_Changed))

    Public Shared ReadOnly DokumentFixedProperty As DependencyProperty =
   DependencyProperty.Register("DokumentFixed", GetType(FixedDocument), GetType(GarmeNixPrintPreview),
   New FrameworkPropertyMetadata(Nothing, AddressOf DokumentFixed_Changed))

    ''' <summary>
    ''' Zajišťuje název tiskového jobu pro windows spooler
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly NazevProperty As DependencyProperty =
      DependencyProperty.Register("Nazev", GetType(String), GetType(GarmeNixPrintPreview),
      New FrameworkPropertyMetadata(Nothing))

    ''' <summary>
    ''' Orientace stránky pro tisk
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly OrientaceStrankyProperty As DependencyProperty =
        DependencyProperty.Register("OrientaceStranky", GetType(clsZpracovaniDokumentu.OrientaceStranky), GetType(GarmeNixPrintPreview),
        New FrameworkPropertyMetadata(clsZpracovaniDokumentu.OrientaceStranky.NaVysku)) 'lze nastavit a prepsat vjet na control
    Public Sub New()
        ' Closes the preview stream when the dispatcher shuts down. This covers the last stream,
        ' which no later document change would close.
        AddHandler Dispatcher.ShutdownStarted, AddressOf Dispatcher_ShutdownStarted
        AddHandler Loaded, AddressOf GarmeNixPrintPreview_Loaded
        AddHandler Unloaded, AddressOf GarmeNixPrintPreview_Unloaded
    End Sub

    Private Sub GarmeNixPrintPreview_Loaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler Dispatcher.ShutdownStarted, AddressOf Dispatcher_ShutdownStarted
        AddHandler Dispatcher.ShutdownStarted, AddressOf Dispatcher_ShutdownStarted
    End Sub

    Private Sub GarmeNixPrintPreview_Unloaded(sender As Object, e As RoutedEventArgs)
        RemoveHandler Dispatcher.ShutdownStarted, AddressOf Dispatcher_ShutdownStarted
    End Sub
    ''' <summary>
    ''' Název zobrazovaný na spool managerovi
    ''' </summary>
    ''' <value>text</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Nazev As String
        Get
            Return GetValue(NazevProperty)
        End Get
        Set(value As String)
            SetValue(NazevProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Dokument, který se bude tisknout
    ''' </summary>
    ''' <value>FlowDocument</value>
    ''' <returns>FlowDocument</returns>
    ''' <remarks></remarks>
    Public Property Dokument As FlowDocument
        Get
            Return GetValue(DokumentProperty)
        End Get
        Set(value As FlowDocument)
            SetValue(DokumentProperty, value)
        End Set
    End Property

    Public Property DokumentFixed As FixedDocument
        Get
            Return GetValue(DokumentFixedProperty)
        End Get
        Set(value As FixedDocument)
            SetValue(DokumentFixedProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Orientace Stránky
    ''' </summary>
    ''' <value>Standárd a landcape</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OrientaceStranky As clsZpracovaniDokumentu.OrientaceStranky
        Get
            Return GetValue(OrientaceStrankyProperty)
        End Get
        Set(value As clsZpracovaniDokumentu.OrientaceStranky)
            SetValue(OrientaceStrankyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Při změně dokumentu připraví jeho náhled.
    ''' </summary>
    ''' <param name="d">Reference na objekt</param>
    ''' <param name="e">vlastnosti </param>
    ''' <remarks></remarks>
    Private Shared Sub Dokument_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim x As GarmeNixPrintPreview = CType(d, GarmeNixPrintPreview)
        ' The previous stream is closed before it is replaced. The paginator field is cleared and
        ' handed to Nahled together with the fresh stream for the new document.
        If e.NewValue Is Nothing = False Then
            If Not x.mMS Is Nothing Then
                x.mMS.Close()
            End If
            x.mMS = New MemoryStream()
            x.mPaginator = Nothing
            x.Document = clsZpracovaniDokumentu.Nahled(CType(e.NewValue, FlowDocument), x.mPaginator, x.mMS)
        Else
            ' Clearing the document empties the viewer but leaves the current stream open until
            ' the next document or dispatcher shutdown.
            x.Document = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A fixed document is shown directly without Nahled. The stream is still recreated, so any
    ''' earlier flow-document stream is closed.
    ''' </summary>
    Private Shared Sub DokumentFixed_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim x As GarmeNixPrintPreview = CType(d, GarmeNixPrintPreview)
        If e.NewValue Is Nothing = False Then
            If Not x.mMS Is Nothing Then
                x.mMS.Close()
            End If
            x.mMS = New MemoryStream()
            x.mPaginator = Nothing
            x.Document = CType(e.NewValue, FixedDocument)
            x.mFixedDocument = CType(e.NewValue, FixedDocument)
        Else
            x.Document = Nothing
        End If
    End Sub

    Protected Overrides Sub OnPrintCommand()
        ' A set flow document takes precedence while its paginator from Nahled is current. Otherwise the
        ' stored fixed document is printed.
        If Not Dokument Is Nothing AndAlso Not mPaginator Is Nothing Then

            clsZpracovaniDokumentu.TiskniPaginator(mPaginator, Nazev, OrientaceStranky)
        Else
            ' The fixed document's own paginator is wrapped in a GarmeNixPaginator so both
            ' document kinds go through TiskniPaginator with the job name and orientation.
            Dim LP As New GarmeNixPaginator(mFixedDocument.DocumentPaginator, True)
            clsZpracovaniDokumentu.TiskniPaginator(LP, Nazev, OrientaceStranky)
        End If

    End Sub

    Private Sub Dispatcher_ShutdownStarted(sender As Object, e As EventArgs)
        If mMS Is Nothing = False Then
            ' Set to Nothing so that a later document change does not close the stream a second
            ' time.
            mMS.Close()
            mMS = Nothing
        End If
    End Sub
End Class
