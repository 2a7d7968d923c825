''' <summary>
''' One shared instance, obtained through GetSignaler, relays events between shared code and
''' application code. OnDejURLInfo raises DejURLInfo so handlers can fill in a URLInfoEventArgs,
''' then puts the requested URL into any child window a handler supplied. OnHledej starts one
''' background thread per Hledej handler; each thread is registered with the search engine before it
''' starts and removed from it when its handler finishes. Setting Offline raises an event chosen by
''' the old and new values. The two delegate properties only store callbacks; the Debug and key-hook
''' events are raised with no sender.
''' </summary>
Public Class clsCommonSignaler

    ''' <summary>
    ''' Created once when the type is first used; the private constructor below stops any other
    ''' instance, so every GetSignaler caller shares these event subscriptions and property values.
    ''' </summary>
    Private Shared ReadOnly mSignaler As New clsCommonSignaler

    Private Sub New()

    End Sub

    Public Shared Function GetSignaler() As clsCommonSignaler
        Try
            Return mSignaler
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Public Sub OnDejURLInfo(sender As Object, e As URLInfoEventArgs)
        RaiseEvent DejURLInfo(sender, e)

        ' RaiseEvent runs handlers synchronously, so any ChildWindow a handler set is already
        ' present here and gets the URL that was asked about.
        If e.ChildWindow IsNot Nothing Then
            e.ChildWindow.URL = e.Co
        End If
    End Sub
    Public Class URLInfoEventArgs


        Public Sub New(Co As clsISKAMURL)
            mCo = Co
        End Sub
        ''' <summary>
        ''' With PouzeOpravneni True, every flag except NastavitOpravneni is cleared. With False,
        ''' the field defaults remain: all True except NastavitPodrobnyPopis.
        ''' </summary>
        Friend Sub New(Co As clsISKAMURL, PouzeOpravneni As Boolean)
            mCo = Co
            If PouzeOpravneni Then
                mNastavitOpravneni = True
                mNastavitChildWindow = False
                mNastavitIcon = False
                mNastavitToolTip = False
                mNastavitPopis = False
                mNastavitModulISKAMu = False
                mNastavitPodrobnyPopis = False
            End If
        End Sub

        ''' <summary>
        ''' Overwrites all seven flags at once, whatever the constructor set.
        ''' </summary>
        Friend Sub Nastavit(ChildWindow As Boolean, Icon As Boolean, ToolTip As Boolean, Popis As Boolean, ModulISKAMu As Boolean, Opravneni As Boolean, PodrobnyPopis As Boolean)
            mNastavitChildWindow = ChildWindow
            mNastavitIcon = Icon
            mNastavitToolTip = ToolTip
            mNastavitPopis = Popis
            mNastavitModulISKAMu = ModulISKAMu
            mNastavitOpravneni = Opravneni
            mNastavitPodrobnyPopis = PodrobnyPopis
        End Sub

        Private ReadOnly mCo As clsISKAMURL
        Public ReadOnly Property Co As clsISKAMURL
            Get
                Return mCo
            End Get
        End Property

        ''' <summary>
        ''' Each NastavitX flag is read-only to handlers and matches by name one of the settable
        ''' properties further down.
        ''' </summary>
        Private mNastavitChildWindow As Boolean = True
        Public ReadOnly Property NastavitChildWindow As Boolean
            Get
                Return mNastavitChildWindow
            End Get
        End Property
        Private mNastavitIcon As Boolean = True
        Public ReadOnly Property NastavitIcon As Boolean
            Get
                Return mNastavitIcon
            End Get
        End Property
        Private mNastavitToolTip As Boolean = True
        Public ReadOnly Property NastavitToolTip As Boolean
            Get
                Return mNastavitToolTip
            End Get
        End Property
        Private mNastavitPopis As Boolean = True
        Public ReadOnly Property NastavitPopis As Boolean
            Get
                Return mNastavitPopis
            End Get
        End Property
        Private mNastavitModulISKAMu As Boolean = True
        Public ReadOnly Property NastavitModulISKAMu As Boolean
            Get
                Return mNastavitModulISKAMu
            End Get
        End Property
        Private mNastavitOpravneni As Boolean = True
        Public ReadOnly Property NastavitOpravneni As Boolean
            Get
                Return mNastavitOpravneni
            End Get
        End Property
        ''' <summary>
        ''' This is the only flag that defaults to False.
        ''' </summary>
        Private mNastavitPodrobnyPopis As Boolean = False
        Public ReadOnly Property NastavitPodrobnyPopis As Boolean
            Get
                Return mNastavitPodrobnyPopis
            End Get
        End Property

        ''' <summary>
        ''' Zde poskytujeme objekt na rozšíření funkcionality z pohledu redakce URL.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ChildWindow As clsChildWindow
        Public Property Icon As Windows.Media.Geometry
        Public Property ToolTip As String
        Public Property Popis As String
        Public Property ModulISKAMu As clsPodmenu.StylyPodmenu
        Public Property Opravneni As Boolean
        Public Property PodrobnyPopis As String
        Public Property ZobrazJakoDialog As Boolean
        Public Property RedirectURL As clsISKAMURL
    End Class
    Public Event DejURLInfo(ByVal sender As Object, ByVal e As URLInfoEventArgs) 'implementovat / na této adrese by měl aplikační kód doplnit atributy URL

    Public Sub OnHledej(SearchEngine As clsSearchEngine)
        ' No source registered for the search: nothing to start.
        If HledejEvent Is Nothing Then Exit Sub
        ' One bundle of engine and signaler shared by every thread started in this call.
        Dim AC = New With {.SE = SearchEngine, .S = Me}
        ' GetInvocationList gives each subscriber separately, so each one runs on its own thread
        ' and a slow handler does not hold up the others.
        For Each Kde In HledejEvent.GetInvocationList()
            Dim H As HledejEventHandler = DirectCast(Kde, HledejEventHandler)
            ' A new ACIH is created on each pass, so each lambda captures its own handler and not
            ' the loop variable.
            Dim ACIH = New With {.Invoke = H, .AC = AC}
            Dim Thread As New System.Threading.Thread(Sub(param)
                                                           Dim tAC = ACIH.AC
                                                           Dim tH = ACIH.Invoke
                                                           Try
                                                               ' The sender passed to the handler is the signaler
                                                               ' itself.
                                                               tH(tAC.S, New HledejEventArgs(tAC.SE))
                                                           Catch ex As Exception
                                                               ' The exception is logged and not rethrown. An
                                                               ' unhandled exception on this thread would end the
                                                               ' process.
                                                               clsLogError.LogError(ex)
                                                           Finally
                                                               ' Runs on success or failure, so each
                                                               ' AddToSearchThreads call is matched by exactly one
                                                               ' removal.
                                                               tAC.SE.RemoveFromSearchThreads()
                                                           End Try
                                                       End Sub)
            ' The thread is registered before Start, so its Finally block cannot remove it before
            ' it has been added.
            SearchEngine.AddToSearchThreads(Thread)
            ' A background thread does not keep the process alive when the application closes.
            Thread.IsBackground = True
            Thread.Start()
        Next
    End Sub
    Public Class HledejEventArgs
        Private ReadOnly mSearchEngine As clsSearchEngine

        Public Sub New(SearchEngine As clsSearchEngine)
            mSearchEngine = SearchEngine
        End Sub

        Public ReadOnly Property SearchEngine As clsSearchEngine
            Get
                Return mSearchEngine
            End Get
        End Property
    End Class
    Public Event Hledej(ByVal sender As Object, ByVal e As HledejEventArgs)

    Private mOffline As Boolean
    Public Property Offline As Boolean
        Get
            Return mOffline
        End Get
        Set(value As Boolean)
            ' The field is updated before any event is raised, so handlers already see the new
            ' value.
            Dim St As Boolean = mOffline
            mOffline = value
            ' True→False raises PrechodDoOnline, False→True raises PrechodDoOffline, False→False
            ' raises UpdateOnline, and True→True raises nothing.
            If St And Not value Then
                RaiseEvent PrechodDoOnline(Me, Nothing)
            ElseIf Not St And value Then
                RaiseEvent PrechodDoOffline(Me, Nothing)
            ElseIf Not (St Or value) Then '=> ptáme se, zdali to aktualizovat
                RaiseEvent UpdateOnline(Me, Nothing)
            End If
        End Set
    End Property

    Public Event PrechodDoOffline(ByVal sender As Object, ByVal e As EventArgs)
    Public Event PrechodDoOnline(ByVal sender As Object, ByVal e As EventArgs)
    Public Event UpdateOnline(ByVal sender As Object, ByVal e As EventArgs)

    Private mFunkceProUbytovani As Func(Of Integer, Object)
    Public Property FunkceProUbytovani As Func(Of Integer, Object)
        Get
            Return mFunkceProUbytovani
        End Get
        Set(value As Func(Of Integer, Object))
            mFunkceProUbytovani = value
        End Set
    End Property
    Private mReloadChildWindow As Func(Of Object, Boolean)
    Public Property ReloadChildWindow As Func(Of Object, Boolean)
        Get
            Return mReloadChildWindow
        End Get
        Set(value As Func(Of Object, Boolean))
            mReloadChildWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Raised with Nothing as sender, the same as Debug below.
    ''' </summary>
    Friend Sub OnKeyDownHookDebugInfo(e As InputDevice.KeyControlEventArgs)
        RaiseEvent KeyDownHookDebugInfo(Nothing, e)
    End Sub
    Public Event KeyDownHookDebugInfo(ByVal sender As Object, ByVal e As InputDevice.KeyControlEventArgs)

    Friend Sub OnDebug(e As PopisEventArgs)
        RaiseEvent Debug(Nothing, e)
    End Sub
    Public Class PopisEventArgs
        Public Property Popis As String
    End Class
    Public Event Debug(ByVal sender As Object, ByVal e As PopisEventArgs)

End Class
