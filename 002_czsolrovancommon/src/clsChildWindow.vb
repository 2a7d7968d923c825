' Wraps a FrameworkElement as a tab or standalone window view model. It links the content's view
' model back to itself and holds the window's address, lock state, quick-link search text and an
' optional per-window navigation history. Closing runs through
' OpravduOpustitChildWindowBezUlozeni, which may ask through the shared signaler whether unsaved
' content can be reloaded. It then either removes the window from its parent collection and
' detaches the data context, or walks up the parents to close the hosting Window. ChangeURL feeds
' the log history and the nested history, whose back and forward moves ask the core set by
' SetJadroISKAM to display a stored address.
Imports System.Windows
Imports System.Windows.Input

Public Class clsChildWindow
    Inherits clsViewModelBase

    Private ReadOnly mContent As FrameworkElement
    Private mIsLocked As Boolean = False
    Private mIsAlwaysLocked As Boolean = False
    ''' <summary>
    ''' Created with AutomatickyStartPriZmeneCoHledat off. As a field initializer it already exists
    ''' when the constructor body assigns the quick-link text.
    ''' </summary>
    Private ReadOnly mSearchEngine As New clsSearchEngine With {.AutomatickyStartPriZmeneCoHledat = False}
    ''' <summary>
    ''' Owning tab collection, or Nothing for a standalone window. This choice decides how ZavriMe
    ''' closes, and closeTab clears it.
    ''' </summary>
    Private mNadrazenaKolekce As ObjectModel.ObservableCollection(Of clsChildWindow)
    Private mHistorieOkna As clsHistorieOkna
    Private mCloseCommand As clsGenericCommand
    Private mLockCommand As clsGenericCommand
    ''' <summary>
    ''' Shared signaler whose ReloadChildWindow callback decides whether content with a pending
    ''' reload may be left.
    ''' </summary>
    Private mSignaler As clsCommonSignaler = clsCommonSignaler.GetSignaler


#Region " --- Pripojeni na jadro ISKAMu --- "
    ''' <summary>
    ''' Set through SetJadroISKAM. History navigation displays stored addresses through it, so it
    ''' must be set before PrejdiZpet or PrejdiVpred run.
    ''' </summary>
    Friend Shared Property JadroISKAM As IJadroISKAM
    ''' <summary>
    ''' Provede pripojeni na aplikacniho jadro
    ''' </summary>
    ''' <param name="Jadro"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetJadroISKAM(ByVal Jadro As IJadroISKAM)
        JadroISKAM = Jadro
    End Sub
#End Region

    ''' <summary>
    ''' Obsah okna
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Content As FrameworkElement
        Get
            Return mContent
        End Get
    End Property

    Public Property LogHistory As IntLogHistory

    Public ReadOnly Property SearchEngine As clsSearchEngine
        Get
            Return mSearchEngine
        End Get
    End Property

    Public Property CoHledatProRychleOdkazy As String
        Get
            If mSearchEngine Is Nothing Then
                Return ""
            Else
                Return mSearchEngine.CoHledat
            End If

        End Get
        Set(value As String)
            ' Compares against the engine's current text, so an unchanged value does not reassign
            ' CoHledat.
            If value <> CoHledatProRychleOdkazy Then
                mSearchEngine.CoHledat = value
            End If
        End Set
    End Property

    Public Property URL As clsISKAMURL

    Public Property NadrazenaKolekce As ObjectModel.ObservableCollection(Of clsChildWindow)
        Get
            Return mNadrazenaKolekce
        End Get
        Friend Set(value As ObjectModel.ObservableCollection(Of clsChildWindow))
            mNadrazenaKolekce = value
        End Set
    End Property

    Public Sub New(ByVal NadrazenaKolekce As ObjectModel.ObservableCollection(Of clsChildWindow), ByVal Content As FrameworkElement, ByVal CoHledatProRychleOdkazy As String)
        mNadrazenaKolekce = NadrazenaKolekce
        mContent = Content
        ' Model obsahu zná své okno (např. HledejModel podle něj mění adresu záložky).
        Dim VM = TryCast(If(Content Is Nothing, Nothing, Content.DataContext), clsViewModelBase)
        ' No back-link is made when Content, its DataContext, or a non-clsViewModelBase context is
        ' present.
        If VM IsNot Nothing Then VM.ChildWindow = Me
        ' Goes through the property setter, so the same-value check applies.
        Me.CoHledatProRychleOdkazy = CoHledatProRychleOdkazy
    End Sub

    Public Sub New(ByVal NadrazenaKolekce As ObjectModel.ObservableCollection(Of clsChildWindow), ByVal Content As FrameworkElement)
        ' The shorter overloads all end here, using "" for no search text and Nothing for no
        ' parent collection.
        MyClass.New(NadrazenaKolekce, Content, "")
    End Sub

    Public Sub New(ByVal Content As FrameworkElement, ByVal CoHledatProRychleOdkazy As String)
        MyClass.New(Nothing, Content, CoHledatProRychleOdkazy)
    End Sub

    Public Sub New(ByVal Content As FrameworkElement)
        MyClass.New(Nothing, Content, "")
    End Sub
    ''' <summary>
    ''' Ohlasi zmenu URL a umozni updatovat okno
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OnURLChanged()
        OnPropertyChanged("URL")
    End Sub

    ''' <summary>
    ''' Automaticky zavre okno
    ''' </summary>
    ''' <remarks>
    ''' Pokud je okno soucasti nejake zalozky, zavre tuto zalozku.
    ''' Metoda v tomto pripade vycaza z faktu, ze obsah je sam v tomto pripade VM.
    ''' Pokud je okno externi, zavre externi okno
    ''' Pokud zadna z techto moznosti neplati, zkousi - nejdrive zda Content samotny je Window
    ''' nasledne prochazi nadrazene elementy tak dlouho az narazi na Window a to zavre
    ''' </remarks>
    Public Sub ZavriMe()
        If NadrazenaKolekce IsNot Nothing Then
            closeTab(Nothing)
        Else
            ' Standalone case: walks up the Parent chain from Content. IsSubclassOf matches only
            ' types derived from Window, not Window itself, and if no such ancestor exists nothing
            ' is closed. This path makes no unsaved-content check.
            Dim aAktualniElement As FrameworkElement = Content
            Do While aAktualniElement IsNot Nothing
                If aAktualniElement.GetType.IsSubclassOf(GetType(Window)) Then
                    CType(aAktualniElement, Window).Close()
                    Return
                End If
                aAktualniElement = TryCast(aAktualniElement.Parent, FrameworkElement)
            Loop
        End If
    End Sub

#Region " --- Zavirani okna --- "
    Public ReadOnly Property Closecom As clsGenericCommand
        Get
            If mCloseCommand Is Nothing Then
                ' Built lazily once. canCloseTab never blocks it.
                mCloseCommand = New clsGenericCommand(AddressOf canCloseTab, AddressOf closeTab)
            End If
            Return mCloseCommand
        End Get
    End Property
    Private Sub closeTab(ByVal parm As Object)
        ' The user chose to stay, so nothing is removed or detached.
        If Not OpravduOpustitChildWindowBezUlozeni() Then
            ' Uzivatel chce zustat v okne
            Return
        End If
        ' For a window without a collection, the command runs only the check above.
        If NadrazenaKolekce IsNot Nothing Then

            ' The window is removed, then the log is told, and then the parent is cleared so a
            ' later ZavriMe takes the standalone path.
            NadrazenaKolekce.Remove(Me)

            If LogHistory IsNot Nothing Then
                LogHistory.NastavZavreno()
            End If
            NadrazenaKolekce = Nothing

            If Content IsNot Nothing Then
                ' DataContext is typed Object, so OnClose is called late-bound and only on
                ' clsPropertyChangedBase descendants. The context is then cleared so the content
                ' drops its bindings.
                If TypeOf (Content.DataContext) Is clsPropertyChangedBase Then
                    Content.DataContext.OnClose()
                End If
                Content.DataContext = Nothing
            End If
        End If
    End Sub
    Private Function canCloseTab(ByVal parm As Object) As Boolean
        Return True
    End Function
#End Region

#Region " --- Zamknutí záložky --- "
    Public ReadOnly Property Lockcom As clsGenericCommand
        Get
            If mLockCommand Is Nothing Then
                mLockCommand = New clsGenericCommand(AddressOf canLockTab, AddressOf LockTab)
            End If
            Return mLockCommand
        End Get
    End Property
    Private Sub LockTab(ByVal parm As Object)
        If IsLocked Then
            IsLocked = False
        Else
            IsLocked = True
        End If
    End Sub
    Private Function canLockTab(ByVal parm As Object) As Boolean
        ' An always-locked tab cannot be toggled, which keeps the IsLocked value that
        ' IsAlwaysLocked forced to True.
        If mIsAlwaysLocked = True Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region

    Public ReadOnly Property IconLeftClickCommand As ICommand
        Get
            ' A new command is built on every read. It copies the address text to the clipboard
            ' and throws when run with URL Nothing.
            Return New clsGenericCommand(Sub() My.Computer.Clipboard.SetText(URL.ToString))
        End Get
    End Property

    Public Function OpravduOpustitChildWindowBezUlozeni() As Boolean
        Try
            ' Any exception is caught below and answered with True (leave). This covers Content
            ' being Nothing and GetProperty returning Nothing when no ReloadCommand exists. IIf
            ' evaluates both branches.
            Dim aDC As Object = IIf(Content.DataContext IsNot Nothing, Content.DataContext, Nothing)
            ' Pokud nelze vec zavrit, return false

            If aDC Is Nothing OrElse
                Not (aDC.GetType.BaseType.Equals(GetType(clsViewModelBase)) OrElse
                    (aDC.GetType.BaseType.BaseType IsNot Nothing AndAlso aDC.GetType.BaseType.BaseType.Equals(GetType(clsViewModelBase)))) Then

                ' Only contexts whose direct base or grandparent type is exactly clsViewModelBase
                ' are examined. Deeper or unrelated types leave without asking.
                Return True
            End If

            Dim aProperty = aDC.GetType.GetProperty("ReloadCommand")

            Dim aComm As clsGenericCommand = TryCast(aProperty.GetValue(Content.DataContext, Nothing), clsGenericCommand)

            ' An executable ReloadCommand triggers the signaler's question. On True the reload
            ' runs and the window may be left; on False the caller keeps the window open.
            If aComm IsNot Nothing AndAlso aComm.CanExecute(Nothing) Then
                If mSignaler.ReloadChildWindow.Invoke(Nothing) Then
                    aComm.Execute(Nothing)
                    Return True
                Else
                    Return False
                End If
            End If
            ' With no reload command, or one that cannot run now, leaving is allowed.
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

    Public Sub ChangeURL(ByVal NewURL As clsISKAMURL)

        ' Pokud se nove URL nezmenila, neni treba nic menit

        If URL = NewURL Then
            ' Same address: neither history nor listeners are touched.
            Return
        End If

        ' Pokud mam napojenou logovaci historii, pouziji metodu change
        If LogHistory IsNot Nothing Then
            ' Both histories receive the new address before URL changes, so they see it while URL
            ' still holds the old one.
            LogHistory.ChangeURL(NewURL)
        End If

        ' Pokud sleduji historii okna, pridam nove okno
        If HistorieOkna IsNot Nothing Then
            HistorieOkna.PridejOkno(NewURL)
        End If

        URL = NewURL
        OnPropertyChanged("URL")
    End Sub

    ''' <summary>
    ''' Vyvola udalost pri zmene URL, poouzivat jen tam, kde se pomoci ChangeURL nemuze   
    ''' </summary>
    ''' <remarks>Pouzivat opravdu omezene takove momenty, kdy kdyz zavru na sebe stranku A z B, a zpet, zmena URL na B se neprovede. Nema to byt reseni </remarks>
    Friend Sub RaiseOnPropertyChangedURL()
        OnPropertyChanged("URL")
    End Sub

    Public Property IsLocked As Boolean
        Get
            Return mIsLocked
        End Get
        Set(ByVal value As Boolean)

            mIsLocked = value
            OnPropertyChanged("IsLocked")
        End Set
    End Property

    Public Property IsAlwaysLocked As Boolean
        Get
            Return mIsAlwaysLocked
        End Get
        Set(ByVal value As Boolean)
            mIsAlwaysLocked = value
            OnPropertyChanged("IsAlwaysLocked")
            ' Setting True forces the lock. Setting False leaves IsLocked as it was.
            If mIsAlwaysLocked = True Then
                IsLocked = True
            End If
        End Set
    End Property

    Public Property HistorieOkna As clsHistorieOkna
        Get
            Return mHistorieOkna
        End Get
        Set(ByVal value As clsHistorieOkna)
            mHistorieOkna = value
            OnPropertyChanged("HistorieOkna")
        End Set
    End Property

    ''' <summary>
    ''' Address list with a cursor, which is -1 while empty. Back and forward move the cursor, and
    ''' adding a new address drops every entry after it.
    ''' </summary>
    Public Class clsHistorieOkna
        Inherits clsViewModelBase

        Private ReadOnly mCol As New List(Of clsISKAMURL)
        Private mAktualniPozice As Integer = -1

        Public Property AktualniPozice As Integer
            Get
                Return mAktualniPozice
            End Get
            Set(ByVal value As Integer)
                ' Raises nothing itself. PrejdiZpet, PrejdiVpred and PridejOkno raise
                ' AktualniPozice after they move.
                mAktualniPozice = value
            End Set
        End Property

#Region " --- Zpetna navigace --- "
        Public ReadOnly Property Zpet As ICommand
            Get
                ' A Static local in an instance getter is kept per history instance, so the
                ' command is built once. It receives Me and the AktualniPozice name that the moves
                ' raise.
                Static aComm As clsGenericCommand = New clsGenericCommand(Function() AktualniPozice > 0, AddressOf PrejdiZpet, Me, "AktualniPozice")
                Return aComm
            End Get
        End Property

        Public Sub PrejdiZpet()
            If AktualniPozice > 0 Then
                ' The cursor moves before display. A following PridejOkno with this same address
                ' therefore finds it as the current entry and returns without trimming forward
                ' entries.
                AktualniPozice -= 1
                JadroISKAM.ZobrazOkno(mCol(AktualniPozice))
                OnPropertyChanged("AktualniPozice")
            End If
        End Sub

        Public ReadOnly Property MuzuZpet As Boolean
            Get
                Return AktualniPozice > 0
            End Get
        End Property
#End Region

#Region " --- Dopredna navigace --- "
        Public ReadOnly Property Vpred As ICommand
            Get
                ' Forward is allowed while the cursor is before the last entry. For example, with
                ' three entries it is enabled at cursor 1 and disabled at cursor 2.
                Static aComm As clsGenericCommand = New clsGenericCommand(Function() AktualniPozice < mCol.Count - 1, AddressOf PrejdiVpred, Me, "AktualniPozice")
                Return aComm
            End Get
        End Property

        Public Sub PrejdiVpred()
            If AktualniPozice < mCol.Count - 1 Then
                AktualniPozice += 1
                JadroISKAM.ZobrazOkno(mCol(AktualniPozice))
                OnPropertyChanged("AktualniPozice")
            End If
        End Sub

        Public ReadOnly Property MuzuVpred As Boolean
            Get
                Return AktualniPozice < mCol.Count - 1
            End Get
        End Property
#End Region

        Public ReadOnly Property Count As Integer
            Get
                Return mCol.Count
            End Get
        End Property

        Public Sub PridejOkno(ByVal URL As clsISKAMURL)

            ' Pokud se jedna o zobrazovane okno, pridavat ho nebudeme
            If AktualniPozice >= 0 AndAlso mCol.Item(AktualniPozice).Equals(URL) Then
                ' Re-adding the shown address changes nothing, so a display triggered by back or
                ' forward keeps the list.
                Return
            End If

            ' Pokud je pred okno po naslednici, pak odstranit
            If mCol.Count > AktualniPozice - 1 Then
                ' Drops the entries after the cursor. For example, with [A,B,C] and cursor 1,
                ' adding D removes 1 entry from index 2, giving [A,B], then [A,B,D] with cursor 2.
                ' An empty history (cursor -1) gives RemoveRange(0,0), and the first address lands
                ' at cursor 0.
                Dim aOd As Integer = AktualniPozice + 1
                Dim aPocet As Integer = mCol.Count - AktualniPozice - 1
                mCol.RemoveRange(aOd, aPocet)
            End If

            ' pridam okno

            mCol.Add(URL)
            AktualniPozice += 1
            ' Both Count and the cursor changed, so both are announced for the Zpet and Vpred
            ' commands and any bindings.
            OnPropertyChanged("Count")
            OnPropertyChanged("AktualniPozice")
        End Sub
    End Class
End Class
