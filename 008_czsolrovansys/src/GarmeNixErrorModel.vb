' View model for an error dialog that can close itself after a delay. It holds the message and
' mode for binding and implements the dialog interface, whose close command raises ZavriOkno with
' DialogResult False. A positive timeout makes the constructor start a logged background thread.
' That thread waits, then runs ReloadCommand on the creating thread's dispatcher, so the timer
' closes the dialog the same way the user would.
Imports cz.solrovan.common


Public Class GarmeNixErrorModel
    Inherits clsViewModelBase
    Implements cz.solrovan.common.IGarmeNixDialog

    Private mMessage As String
    Private mMode As GarmeNixError.Modes

    Public Sub New(Message As String, TimeOut As Integer, Mode As GarmeNixError.Modes)

        Me.Message = Message
        mMode = Mode


        ' Captured on the constructing thread, because CurrentDispatcher read inside the
        ' background thread would give a dispatcher for that thread and the close would not run on
        ' the dialog's thread.
        Dim d As System.Windows.Threading.Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher

        ' TimeOut is in milliseconds: 3000 closes the dialog after about three seconds, and zero
        ' or a negative value leaves it open until closed by hand.
        If TimeOut > 0 Then
            clsLogError.RunAsLoggedBackgroundThread(Sub()

                                                        Threading.Thread.Sleep(TimeOut)
                                                        d.Invoke(Sub()

                                                                     ReloadCommand.Execute(Nothing)
                                                                 End Sub)

                                                    End Sub)
        End If

    End Sub

    Public ReadOnly Property Mode As GarmeNixError.Modes
        Get
            Return mMode
        End Get
    End Property

    Public Property Message As String
        Get
            Return mMessage
        End Get
        Set(value As String)
            mMessage = value
            OnPropertyChanged("Message")
        End Set
    End Property

#Region "Modal Dialog"

    Public Overrides ReadOnly Property ReloadCommand As System.Windows.Input.ICommand Implements IGarmeNixDialog.ReloadCommand
        Get
            Return New clsGenericCommand(Sub() RaiseEvent ZavriOkno(Me, New IGarmeNixDialog.ZavriOknoEventArgs With {.DialogResult = False}))
        End Get
    End Property


    Public Overrides ReadOnly Property UlozCommand As System.Windows.Input.ICommand Implements IGarmeNixDialog.UlozCommand
        Get
            ' There is no save command, so closing through ReloadCommand is the only way out of
            ' this dialog.
            Return Nothing
        End Get
    End Property

    Public Event ZavriOkno(sender As Object, e As IGarmeNixDialog.ZavriOknoEventArgs) Implements IGarmeNixDialog.ZavriOkno
    
    Public Property ReturnParams As IGarmeNixDialog.ZavriOknoEventArgs Implements IGarmeNixDialog.ReturnParams

#End Region

End Class
