' Wraps two delegates as a WPF ICommand. Execute runs the action, CanExecute runs the predicate,
' and a failure in either is logged instead of thrown. CanExecute remembers the last predicate
' result and raises CanExecuteChanged only when that result flips. The model constructor repeats
' that check whenever one of the listed model properties changes. Each CanExecuteChanged
' subscriber is reached through a dispatcher when one is available.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class clsGenericCommand
    Implements ICommand
    
#Region "Konstruktory"
    Sub New(ByVal Action As System.Action(Of Object))
        MyClass.New(Nothing, Action, Nothing, Nothing)
    End Sub
    Sub New(ByVal Predicate As Predicate(Of Object), ByVal Action As Action(Of Object))
        MyClass.New(Predicate, Action, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' The model is subscribed only when it is non-null and at least one property name is given.
    ''' Otherwise the command never re-checks itself and mBasedOnProperties stays Nothing.
    ''' </summary>
    Sub New(ByVal Predicate As Predicate(Of Object), ByVal Action As Action(Of Object), ByVal Model As INotifyPropertyChanged, ByVal ParamArray BasedOnProperties() As String)
        mPredicate = Predicate
        mAction = Action
        If Not BasedOnProperties Is Nothing AndAlso BasedOnProperties.Length > 0 AndAlso Not Model Is Nothing Then
            mBasedOnProperties = BasedOnProperties
            AddHandler Model.PropertyChanged, AddressOf Model_PropertyChanged
        End If
    End Sub
    Private Sub Model_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            ' The result is discarded, because the call is made only so that CanExecute raises
            ' CanExecuteChanged on a changed answer. It passes Nothing, so the predicate must
            ' accept a Nothing parameter.
            If mBasedOnProperties.Contains(e.PropertyName) Then CanExecute(Nothing)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub
#End Region    'Konstruktory

#Region "Promenne"
    Private ReadOnly mPredicate As Predicate(Of Object)
    Private ReadOnly mAction As Action(Of Object)
    Private ReadOnly mBasedOnProperties As String()

    ''' <summary>
    ''' Shared by every instance. When set, it receives CanExecuteChanged calls for subscribers that
    ''' are not cross-thread DispatcherObjects.
    ''' </summary>
    Public Shared Property MainDispatcher As Dispatcher
#End Region    'Promenne

#Region "Public metody ICommand"
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' A Static local in an instance method is kept per command. The first check only records
        ' the value. For example, stored False followed by a True from the predicate stores True,
        ' raises the event and returns True.
        Static StoredCanExecute As Boolean?
        Try
            If mPredicate Is Nothing Then Return True
            If IsNothing(StoredCanExecute) Then
                StoredCanExecute = mPredicate(parameter)
            Else
                Dim NewCanExecute As Boolean = mPredicate(parameter)
                If NewCanExecute <> StoredCanExecute Then
                    StoredCanExecute = NewCanExecute
                    OnCanExecuteChanged(EventArgs.Empty)
                End If
            End If
            Return StoredCanExecute
        Catch ex As Exception
            clsLogError.LogError(ex)
            ' A failing predicate counts as executable, and storing True makes the next successful
            ' False raise CanExecuteChanged.
            StoredCanExecute = True
            Return True
        End Try
    End Function
    Protected Sub OnCanExecuteChanged(ByVal e As EventArgs)
        Dim handler As EventHandler = CanExecuteChangedEvent

        If handler Is Nothing Then Exit Sub
        For Each del As [Delegate] In handler.GetInvocationList
            Dim handlerEvent As EventHandler = DirectCast(del, EventHandler)
            Dim dispatcherObject As DispatcherObject = TryCast(handlerEvent.Target, DispatcherObject)
            ' DispatcherObject targets owned by another thread are queued on their own dispatcher
            ' at DataBind priority.
            If dispatcherObject IsNot Nothing AndAlso Not dispatcherObject.CheckAccess Then
                dispatcherObject.Dispatcher.BeginInvoke(DispatcherPriority.DataBind, handlerEvent, Me, e)
                Continue For
            End If
            Dim DefaultDispatcher As Dispatcher = MainDispatcher
            ' FromThread returns Nothing when the current thread has no dispatcher, and the
            ' handler then runs synchronously below.
            If DefaultDispatcher Is Nothing Then DefaultDispatcher = System.Windows.Threading.Dispatcher.FromThread(System.Threading.Thread.CurrentThread)
            If DefaultDispatcher IsNot Nothing Then
                ' The queued call runs later, so its exception is caught and logged inside the
                ' lambda.
                DefaultDispatcher.BeginInvoke(Sub()
                                                  Try
                                                      handlerEvent(Me, e)
                                                  Catch ex As Exception
                                                      clsLogError.LogError(ex, "Voláno z Dispatcher.CurrentDispatcher")
                                                  End Try
                                              End Sub)
                Continue For
            End If
            Try
                handlerEvent(Me, e)
            Catch ex As Exception
                clsLogError.LogError(ex, "dispatcherObject " & If(dispatcherObject Is Nothing, "IS", "IS NOT") & " Nothing")
            End Try
        Next del
    End Sub
    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Try
            ' Exceptions from the action are logged and swallowed, so callers never see them.
            mAction.Invoke(parameter)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub
#End Region 'Public metody ICommand

End Class
