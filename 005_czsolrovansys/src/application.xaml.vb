' Sets up app-wide startup and shutdown for a WPF application. Startup sets every element's
' default language to the current culture, logs unhandled UI and app-domain exceptions, and stores
' the command-line arguments. Exit runs the core object's shutdown routine and logs any failure.
Imports cz.solrovan.common
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Markup
Imports System
Imports System.AppDomain
Imports System.Windows.Threading
Imports System.Reflection
Imports System.Runtime.InteropServices

''' <summary>
''' Interaction logic for Application.xaml
''' </summary>
Partial Public Class Application
    Inherits Windows.Application

    Protected Overrides Sub OnStartup(ByVal e As StartupEventArgs)
        ' This overrides WPF's default en-US language, so formatting in all elements follows the
        ' current culture.
        FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement), _
         New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))
        ' Ošetření neodchycených chyb
        AddHandler System.Windows.Application.Current.DispatcherUnhandledException, AddressOf Me.neodchycenaVyjimkaUI
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Me.neodchycenaVyjimka

        ' Arguments are stored before base startup so Startup event handlers can read them.
        clsCommandLineArgs.CommandLineArgs = e.Args
        MyBase.OnStartup(e)
    End Sub

    ''Docasne odstraneni selhani, kdyz Platy vrati NULL
    Protected Overrides Sub OnExit(ByVal e As ExitEventArgs)
        Try
            clsJadroISKAM.GetJadro.OnExitApplication()
        Catch ex As Exception
            ' Errors while logging are swallowed so that base OnExit still runs.
            Try

                common.clsLogError.LogError(ex)
            Catch ex1 As Exception

            End Try
        End Try
        MyBase.OnExit(e)

    End Sub

#Region "neodchycena vyjimka"
    Private Sub neodchycenaVyjimkaUI(ByVal sender As Object, ByVal e As DispatcherUnhandledExceptionEventArgs)
        common.clsLogError.LogError(e.Exception)

        ' Marking it handled keeps the application running after UI-thread exceptions.
        e.Handled = True
    End Sub

    Private Sub neodchycenaVyjimka(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        ' This handler only logs and cannot prevent process termination.
        Dim vyjimka As Exception = CType(e.ExceptionObject, Exception)

        common.clsLogError.LogError(vyjimka)

    End Sub
#End Region

    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()> _
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
