' Observable collection whose change notifications reach each subscriber on that subscriber's own
' dispatcher thread, so changes made on worker threads can update WPF objects.
Imports System.Collections.ObjectModel
Imports System.Windows.Threading

''' <summary>
''' Obserable collection that can be updated from work thread
''' </summary>
Public Class DispatcherObservableCollection(Of T)
    Inherits ObservableCollection(Of T)
    Public Shadows Event CollectionChanged As System.Collections.Specialized.NotifyCollectionChangedEventHandler
    Protected Overrides Sub OnCollectionChanged(e As Specialized.NotifyCollectionChangedEventArgs)
        Using BlockReentrancy()
            If CollectionChangedEvent Is Nothing Then Return

            For Each Handler As Specialized.NotifyCollectionChangedEventHandler In CollectionChangedEvent.GetInvocationList()
                Dim dispObject As DispatcherObject = TryCast(Handler.Target, DispatcherObject)

                ' A handler owned by a DispatcherObject on another thread is run synchronously on
                ' that object's dispatcher at DataBind priority. Any other handler runs on the
                ' calling thread.
                If dispObject IsNot Nothing AndAlso dispObject.CheckAccess() = False Then
                    dispObject.Dispatcher.Invoke(DispatcherPriority.DataBind, Handler, Me, e)
                Else
                    Handler(Me, e)
                End If
            Next
        End Using
    End Sub
End Class
