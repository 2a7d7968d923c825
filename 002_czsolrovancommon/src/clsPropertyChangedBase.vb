' Base for objects that report property changes. Each PropertyChanged subscriber that is a
' DispatcherObject owned by another thread gets the event on its own dispatcher. It also relays
' changes from other INotifyPropertyChanged objects: SledujPropertyChanged records, per source
' object, which of this object's properties to raise when a given source property changes. Handler
' then replays those names through OnPropertyChanged. Derived classes also walk the mapping in
' mSledujPropertyChangedDict to detach handlers.
Imports System.ComponentModel
Imports System.Windows.Threading

Public Class clsPropertyChangedBase
    Implements INotifyPropertyChanged

#Region "Kostruktory, destruktory,..."
    Public Sub New()
        mSledujPropertyChangedDict = New System.Collections.Generic.Dictionary(Of System.ComponentModel.INotifyPropertyChanged, System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String)))
    End Sub
#End Region    'Kostruktory, destruktory,...

#Region "Promenne a eventy"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Maps each source object to its source property names, and each name to the properties of
    ''' this object to raise. Each source gets one Handler subscription, made when its entry is
    ''' created.
    ''' </summary>
    Protected mSledujPropertyChangedDict As System.Collections.Generic.Dictionary(Of INotifyPropertyChanged, System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String)))
#End Region 'Promenne a eventy

#Region "Public metody"
    Protected Overridable Sub OnPropertyChanged(ByVal PropertyName As String)
        ' Names are checked by reflection against public properties of the runtime type. A
        ' misspelled name is logged as an ArgumentException and no event is raised.
        If Me.GetType().GetProperty(PropertyName) Is Nothing Then
            clsLogError.LogError(New ArgumentException("Chyba v textu OnPropertyChanged: Objekt '" & Me.GetType().FullName & "' nemá veřejnou propertku '" & PropertyName & "'"))
            Exit Sub
        End If

        Dim handler As PropertyChangedEventHandler = PropertyChangedEvent
        If handler Is Nothing Then Exit Sub

        Dim e As New PropertyChangedEventArgs(PropertyName)
        Dim delegates As [Delegate]() = handler.GetInvocationList

        For Each del As [Delegate] In delegates
            Dim handlerEvent As PropertyChangedEventHandler = DirectCast(del, PropertyChangedEventHandler)
            Dim dispatcherObject As DispatcherObject = TryCast(handlerEvent.Target, DispatcherObject)
            ' All subscribers share one event-args instance. Cross-thread dispatcher objects get
            ' it queued at DataBind priority, and every other subscriber is called synchronously
            ' on the caller's thread.
            If dispatcherObject IsNot Nothing AndAlso Not dispatcherObject.CheckAccess Then
                dispatcherObject.Dispatcher.BeginInvoke(DispatcherPriority.DataBind, handlerEvent, Me, e)
            Else
                handlerEvent(Me, e)
            End If
        Next del
    End Sub
    Protected Sub SledujPropertyChanged(ByVal sender As INotifyPropertyChanged, ByVal PropertyName As String)
        SledujPropertyChanged(sender, New String() {PropertyName})
    End Sub
    Protected Sub SledujPropertyChanged(ByVal sender As INotifyPropertyChanged, ByVal ParamArray PropertyNames As String())
        SyncLock mSledujPropertyChangedDict
            If Not mSledujPropertyChangedDict.ContainsKey(sender) Then
                mSledujPropertyChangedDict.Add(sender, New Dictionary(Of String, System.Collections.Generic.List(Of String)))
                ' Subscribing only when the key is new keeps one Handler per source, so repeated
                ' registrations never double the relayed events.
                AddHandler sender.PropertyChanged, AddressOf Handler
            End If
            With mSledujPropertyChangedDict.Item(sender)
                For i As Integer = 0 To PropertyNames.Length - 1
                    Dim PropertyName As String = PropertyNames(i)
                    Dim VyvolanaPropertka As String
                    Dim SledovanaPropertka As String
                    ' "Source=>Target" watches Source on sender and raises Target here, while a
                    ' plain name is watched and raised under itself. For example, (order,
                    ' "Total=>Price", "Total") maps Total to [Price, Total].
                    If PropertyName.Contains("=>") Then
                        Dim casti As String() = PropertyName.Split(New String() {"=>"}, StringSplitOptions.RemoveEmptyEntries)
                        VyvolanaPropertka = casti(1)
                        SledovanaPropertka = casti(0)
                    Else
                        SledovanaPropertka = PropertyName
                        VyvolanaPropertka = PropertyName
                    End If
                    If Not .ContainsKey(SledovanaPropertka) Then .Add(SledovanaPropertka, New System.Collections.Generic.List(Of String))
                    ' A pair registered twice is stored once, so it still raises only once.
                    If Not .Item(SledovanaPropertka).Contains(VyvolanaPropertka) Then .Item(SledovanaPropertka).Add(VyvolanaPropertka)
                Next i
            End With
        End SyncLock
    End Sub
    Protected Sub Handler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        'V mSledujPropertyChangedDict (stromu) se najde vetev, pod kterou by se daly sdruzit vsechny eventy zachycující se stejného objektu sender se stejným e.PropertyName
        If Not mSledujPropertyChangedDict.ContainsKey(CType(sender, INotifyPropertyChanged)) Then Exit Sub
        ' Every relayed name goes through OnPropertyChanged, so it must be a public property of
        ' this object. This lookup runs outside the SyncLock used for registration.
        With mSledujPropertyChangedDict.Item(CType(sender, INotifyPropertyChanged))
            If .ContainsKey(e.PropertyName) Then
                For Each PropertyName As String In .Item(e.PropertyName)
                    OnPropertyChanged(PropertyName)
                Next PropertyName
            End If
        End With
    End Sub
#End Region 'Public metody

End Class
