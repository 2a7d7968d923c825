' Base view model with overridable save and reload command slots and their captions,
' IDataErrorInfo validation backed by a cache of current errors, and close-time cleanup. The
' indexer is queried per property, calls Validace, updates the cache, and raises HasErrors when
' the cache switches between empty and non-empty. OnClose raises Closing and then detaches the
' relay handlers registered through the inherited SledujPropertyChanged.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Text
Imports System.Collections.Generic

Public Class clsViewModelBase
    Inherits clsPropertyChangedBase
    Implements IDataErrorInfo

#Region "Kostruktory, destruktory,..."
    Public Sub New()
        mChildWindow = Nothing
        mUlozCommandPopis = mUlozCommandPopisDefault
        mReloadCommandPopis = mReloadCommandPopisDefault
        mChyby = New Dictionary(Of String, String)
    End Sub
#End Region    'Kostruktory, destruktory,...

#Region "Promenne"
    Private mChildWindow As clsChildWindow
    Private mUlozCommandPopis As String
    Private mReloadCommandPopis As String

    ''' <summary>
    ''' Shared fields are filled once for the type from Belviro.GRS and copied into each instance by
    ''' the constructor.
    ''' </summary>
    Private Shared mUlozCommandPopisDefault As String = Belviro.GRS(456)
    Private Shared mReloadCommandPopisDefault As String = Belviro.GRS(5109)
    ''' <summary>
    ''' Maps a property name to its current validation message. Only properties whose last check
    ''' failed have an entry.
    ''' </summary>
    Private ReadOnly mChyby As Dictionary(Of String, String)
#End Region 'Promenne

#Region "Public vlastnosti"
    Public Property ChildWindow As clsChildWindow
        Get
            Return mChildWindow
        End Get
        Set(ByVal value As clsChildWindow)
            mChildWindow = value
            ' The hook runs before PropertyChanged, so overrides see the new window before
            ' listeners are notified.
            ChildWindowSet()
            OnPropertyChanged("ChildWindow")
        End Set
    End Property
    Public Overridable ReadOnly Property UlozCommand As ICommand
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property JeImplementovanUlozCommand As Boolean
        Get
            ' True only when a derived class overrides UlozCommand with a non-null command. The
            ' getter is evaluated on every read.
            Return UlozCommand IsNot Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property UlozCommandPopis As String
        Get
            Return mUlozCommandPopis
        End Get
    End Property
    Public Overridable ReadOnly Property ReloadCommand As ICommand
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property JeImplementovanReloadCommand As Boolean
        Get
            Return ReloadCommand IsNot Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property ReloadCommandPopis As String
        Get
            Return mReloadCommandPopis
        End Get
    End Property
#End Region 'PublicVlastnosti

#Region "Public metody"
    Public Event Closing(ByVal sender As Object)
    Protected Overridable Sub ChildWindowSet()
    End Sub
    'Validation
    '==========
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.[Error]
        Get
            ' Builds one "property: message" line per cached error. An empty cache yields an empty
            ' string.
            Dim Zprava As New StringBuilder()
            For Each Sloupec In mChyby.Keys
                Zprava.AppendLine(Sloupec & ": " & mChyby(Sloupec))
            Next
            Return Zprava.ToString()
        End Get
    End Property
    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Reflects only properties already queried through the indexer, since Validace is not
            ' run here.
            Return mChyby.Count > 0
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal columnName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim Chyba As String

            ' Return the error message if any for the property queried
            Chyba = Validace(columnName)
            ' Example: with an empty cache, Validace("Name") returns a message, so HadError is
            ' False, HasErrors becomes True and HasErrors is raised. A second failing property
            ' leaves it True and raises nothing. An empty or Nothing result removes the entry.
            Dim HadError As Boolean = HasErrors
            mChyby.Remove(columnName)
            If Not String.IsNullOrEmpty(Chyba) Then mChyby.Add(columnName, Chyba)
            If HasErrors Xor HadError Then
                OnPropertyChanged("HasErrors")
            End If
            Return Chyba
        End Get
    End Property
    '==========

    Public Overridable Sub OnClose()
        RaiseEvent Closing(Me)
        'Uklid
        If Not mSledujPropertyChangedDict Is Nothing Then
            For Each kvp As KeyValuePair(Of INotifyPropertyChanged, Dictionary(Of String, System.Collections.Generic.List(Of String))) In mSledujPropertyChangedDict
                RemoveHandler kvp.Key.PropertyChanged, AddressOf Handler
            Next
        End If
    End Sub

#End Region 'Public metody

#Region "Protected metody"
    Protected Overridable Function Validace(ByVal PropertyName As String) As String
        ' An empty string means valid. Overrides return a message for the given property name.
        Return ""
    End Function
#End Region 'Protected metody

End Class
