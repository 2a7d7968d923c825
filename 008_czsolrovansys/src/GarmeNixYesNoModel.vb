' View model for a yes/no dialog that carries the message and a display scale for binding. Both
' commands close the dialog by raising ZavriOkno: UlozCommand passes DialogResult True and
' ReloadCommand passes DialogResult False.
Imports cz.solrovan.common

Public Class GarmeNixYesNoModel
    Inherits clsViewModelBase
    Implements cz.solrovan.common.IGarmeNixDialog

    Private mMessage As String
    ''' <summary>
    ''' The default of 1 is always overwritten by the constructor.
    ''' </summary>
    Private mScale As Double = 1

    Public Sub New(Message As String, Scale As Double)
        Me.Message = Message
        mScale = Scale
    End Sub

    Public ReadOnly Property Scale As Double
        Get
            Return mScale
        End Get
    End Property

    Public Property Message As String
        Get
            Return mMessage
        End Get
        Set(value As String)
            mMessage = value
            ' The notification lets a bound view refresh the text when Message changes after
            ' construction.
            OnPropertyChanged("Message")
        End Set
    End Property

#Region "Modal Dialog"

    ''' <summary>
    ''' Each read creates a new command object, and executing it raises ZavriOkno with DialogResult
    ''' False.
    ''' </summary>
    Public Overrides ReadOnly Property ReloadCommand As System.Windows.Input.ICommand Implements IGarmeNixDialog.ReloadCommand
        Get
            Return New clsGenericCommand(Sub() RaiseEvent ZavriOkno(Me, New IGarmeNixDialog.ZavriOknoEventArgs With {.DialogResult = False}))
        End Get
    End Property

    Public Overrides ReadOnly Property UlozCommand As System.Windows.Input.ICommand Implements IGarmeNixDialog.UlozCommand
        Get
            Return New clsGenericCommand(Sub() RaiseEvent ZavriOkno(Me, New IGarmeNixDialog.ZavriOknoEventArgs With {.DialogResult = True}))
        End Get
    End Property

    Public Event ZavriOkno(sender As Object, e As IGarmeNixDialog.ZavriOknoEventArgs) Implements IGarmeNixDialog.ZavriOkno
    Public Property ReturnParams As IGarmeNixDialog.ZavriOknoEventArgs Implements IGarmeNixDialog.ReturnParams

#End Region

End Class
