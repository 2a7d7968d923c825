Imports System.Windows
Imports System.Windows.Input
Imports cz.solrovan.common

''' <summary>
''' Interaction logic for GarmeNixDialog.xaml
''' </summary>
Partial Public Class GarmeNixDialog
    Inherits Window

    Dim mIGarmeNixDialogResult As IGarmeNixDialog.ZavriOknoEventArgs

    Private Sub New()
        'pro spravny zbehnuti DesignTime kontroly
    End Sub

    ''' <summary>
    ''' Obsah must not be Nothing, because its DataContext is read. Obsah must not already belong to
    ''' another parent, because adding it to the grid throws in that case.
    ''' </summary>
    Public Sub New(ByVal Obsah As FrameworkElement, ByVal Nazev As String)

        ' Required for Visual Studio
        InitializeComponent()

        Title = Nazev
        'nastaveni dataCotextu
        DataContext = Obsah.DataContext

        grdMistoProObjekt.Children.Add(Obsah)
        ResizeMode = Windows.ResizeMode.NoResize
        InputBindings.Add(New KeyBinding(New clsGenericCommand(Sub() clsJadroISKAM.GetJadro.UdelejScreenShot()), Key.F12, ModifierKeys.None))

    End Sub

    ''' <summary>
    ''' Zjisti zda muze napojit udalost. jestli ma spravny interface IGarmeNixDialog
    ''' </summary>
    ''' <returns>vrati true pokud ho ma</returns>
    ''' <remarks>aby tam nepadal bindinExeption
    ''' Tam je totiž pasivní vazba ke spravnému objektu.
    ''' </remarks>
    Private Function MaSpravnyInterface() As Boolean
        Try
            Return (TypeOf (Me.DataContext) Is IGarmeNixDialog)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub winNovyObjekt_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Try
            ' Only an IGarmeNixDialog DataContext can close the window. Any other DataContext
            ' leaves closing to the user. Errors are logged, not rethrown.
            If TypeOf e.NewValue Is IGarmeNixDialog Then
                AddHandler DirectCast(e.NewValue, IGarmeNixDialog).ZavriOkno, AddressOf zavriMe
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    Public Property IGarmeNixDialogResult() As IGarmeNixDialog.ZavriOknoEventArgs
        Get
            Return Me.mIGarmeNixDialogResult
        End Get
        Set(ByVal value As IGarmeNixDialog.ZavriOknoEventArgs)
            Me.mIGarmeNixDialogResult = value
        End Set
    End Property

    Private Sub zavriMe(ByVal sender As Object, ByVal e As cz.solrovan.common.IGarmeNixDialog.ZavriOknoEventArgs)
        ' A null DialogResult leaves the result unset, so ShowDialog then returns False.
        If e.DialogResult IsNot Nothing Then
            DialogResult = e.DialogResult
        End If
        ' The result is stored before Close, so it can still be read after ShowDialog returns.
        IGarmeNixDialogResult = e
        If MaSpravnyInterface() = True Then
            DirectCast(Me.DataContext, IGarmeNixDialog).ReturnParams = e
        End If

        Close()
    End Sub

End Class
