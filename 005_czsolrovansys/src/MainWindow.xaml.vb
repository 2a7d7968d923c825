Imports cz.solrovan.common

''' <summary>
''' Klasická hlavní obrazovka
''' </summary>
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Both core assignments run before InitializeComponent, so the core is set before any XAML
    ''' element exists.
    ''' </summary>
    Public Sub New()
        ' Skutečný výkonný jádrový program je v jednotném jádru
        clsJadroISKAM.GetJadro.MainWindow = Me
        ' Musím nastavit referenci na jádro, jinak deadlock
        clsChildWindow.SetJadroISKAM(clsJadroISKAM.GetJadro())
        ' Vyžádané obrazovkou
        InitializeComponent()

    End Sub


    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        clsJadroISKAM.GetJadro.MainWindow = Me

        ' DataContext must already be a MainWindowModel here, or TryCast yields Nothing and
        ' reading Noui throws.
        If TryCast(Me.DataContext, MainWindowModel).Noui Then
            Me.Visibility = System.Windows.Visibility.Collapsed
        Else
            Me.Visibility = System.Windows.Visibility.Visible
        End If
    End Sub

End Class
''' <summary>
''' Converter z řetězce - jméno uživatele na dolním panelu.
''' </summary>
Public Class ConvFullName : Inherits cz.solrovan.common.ConvFunction

    Public Sub New()
        ' The bound value must be a clsUzivatel or Nothing; any other type makes CType throw.
        MyBase.New(
            Function(x) GetValue(CType(x, clsUzivatel)))
    End Sub

    Private Shared Function GetValue(x As clsUzivatel) As String
        If x Is Nothing Then
            ' Nothing means no user is signed in.
            Return "(nepřihlášen)"
        Else
            Return x.Jmeno & " " & x.Prijmeni
        End If

    End Function

End Class
