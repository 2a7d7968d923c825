' Backs a connection-loss dialog: it holds a message and a button caption that raise change
' notifications for binding, and implements IGarmeNixDialog so that GarmeNixDialog can close its
' window through the ZavriOkno event. The constructor subscribes to two online signals from the
' shared signaler, and either one closes the dialog. The reload and save commands close it with a
' null or True result. ZavritCommand closes the application's main window instead.
Imports System.Windows
Imports cz.solrovan.common

Public Class GarmeNixDisconnectedModel
    Inherits clsViewModelBase
    Implements IGarmeNixDialog

    Private mMessage, mPopisTlacitka As String

    Sub New(ByVal Message As String, ByVal PopisTlacitka As String)
        Me.Message = Message
        Me.PopisTlacitka = PopisTlacitka

        ' Both the transition to online and the online update are routed to ZavriDialog, so
        ' whichever arrives first closes the dialog.
        AddHandler clsCommonSignaler.GetSignaler.PrechodDoOnline, AddressOf ZavriDialog
        AddHandler clsCommonSignaler.GetSignaler.UpdateOnline, AddressOf ZavriDialog
    End Sub

    Public Property PopisTlacitka() As String
        Get
            Return Me.mPopisTlacitka
        End Get
        Set(ByVal value As String)
            Me.mPopisTlacitka = value
            OnPropertyChanged("PopisTlacitka")
        End Set
    End Property

    Public Property Message() As String
        Get
            Return mMessage
        End Get
        Set(ByVal value As String)
            mMessage = value
            OnPropertyChanged("Message")
        End Set
    End Property


    Public ReadOnly Property ZavritCommand As Windows.Input.ICommand
        Get
            ' Each read creates a new command object. Executing it closes the main window, not
            ' just this dialog.
            Return New clsGenericCommand(AddressOf ZavritAplikaci)
        End Get
    End Property

    Private Sub ZavritAplikaci(ByVal par As Object)
        clsJadroISKAM.GetJadro.MainWindow.Close()
    End Sub


#Region "IApSDIaLog interface"
    'událost pro zavření sebe jaoko okno
    Public Event ZavriOkno(ByVal sender As Object, ByVal e As IGarmeNixDialog.ZavriOknoEventArgs) Implements IGarmeNixDialog.ZavriOkno

    Public Overrides ReadOnly Property ReloadCommand As Windows.Input.ICommand Implements cz.solrovan.common.IGarmeNixDialog.ReloadCommand
        Get
            Return New clsGenericCommand(AddressOf MeStorno)
        End Get
    End Property

    Public Overrides ReadOnly Property UlozCommand As Windows.Input.ICommand Implements cz.solrovan.common.IGarmeNixDialog.UlozCommand
        Get
            Return New clsGenericCommand(AddressOf MeOk)
        End Get
    End Property

    Public Property ReturnParams As IGarmeNixDialog.ZavriOknoEventArgs Implements IGarmeNixDialog.ReturnParams

    Public Sub ZavriDialog()
        If Me IsNot Nothing Then
            ' Clears the core's stored reference to the connection-loss dialog before the close is
            ' queued.
            clsJadroISKAM.mZtrataSpojeniDialog = Nothing
            ' The event is queued on the application dispatcher, so the handlers run on that
            ' thread. A null DialogResult makes GarmeNixDialog keep its own DialogResult
            ' unchanged.
            Application.Current.Dispatcher.BeginInvoke(Sub() RaiseEvent ZavriOkno(Me, New IGarmeNixDialog.ZavriOknoEventArgs With {.DialogResult = Nothing}))
        End If
    End Sub

    Private Sub MeStorno(ByVal par As Object)
        ZaviraciUdalost(Nothing)
    End Sub

    Private Sub MeOk(ByVal par As Object)
        ZaviraciUdalost(True)
    End Sub

    ''' <summary>
    ''' Param is Nothing from reload and True from save. GarmeNixDialog copies only a non-null value
    ''' into its DialogResult.
    ''' </summary>
    Private Sub ZaviraciUdalost(Optional ByVal Param As Boolean? = Nothing)
        RaiseEvent ZavriOkno(Me, New IGarmeNixDialog.ZavriOknoEventArgs With {.DialogResult = Param})
    End Sub
#End Region

End Class
