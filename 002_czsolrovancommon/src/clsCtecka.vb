' Reads card or chip codes from either a serial-port reader or one chosen keyboard-wedge device,
' and raises NactenaKarta with each complete code. The serial constructor opens the port and
' starts a 30 ms polling timer that appends incoming text to a shared buffer. The keyboard
' constructor hooks the main WPF window's message loop and feeds its messages to InputDevice. It
' then turns key presses from the one matching keyboard into characters in the same buffer.
' ZpracujBuffer cuts complete codes out of that buffer at the terminator. Close undoes both
' setups: it stops polling, closes the port and removes the key handler and window hook.
Imports System.Windows.Interop
Imports System.Timers
Imports System.Windows.Input
Imports System.Windows
Imports Keys = System.Windows.Forms.Keys

Public Class clsCtecka

#Region "Definice datových struktur"

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Settings for the serial constructor: the port name passed to SerialPort, plus optional start
    ''' and terminator characters. A character left at its default is ignored there, and a
    ''' terminator of E is turned into a carriage return.
    ''' </summary>
    Public Structure ParametrySerioveCtecky
        Public Port As String
        Public UvodniZnak As Char
        Public UkoncovaciZnak As Char
    End Structure
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#End Region

#Region "Podpora čtečky v automatickém režimu"
    ''' <summary>
    ''' Settings for the keyboard-wedge constructor. Handle is compared with each keyboard's
    ''' UniqueID in _KeyPressed, so only keys from that device are taken. Formular must be non-null
    ''' or the constructor does nothing. UvodniZnak and UkoncovaciZnak are not read there: the start
    ''' is always empty and the terminator a carriage return.
    ''' </summary>
    Public Structure ParametryMeziklavesnicoveCtecky
        Public UvodniZnak As Char
        Public UkoncovaciZnak As Char
        Public Handle As Integer
        Public Formular As System.Windows.Window
    End Structure
#End Region

#Region "Atributy třídy"

#Region "Atributy konzumenta"

    ''' <summary>
    ''' Set only in serial mode; it stays Nothing for the keyboard-wedge reader.
    ''' </summary>
    Private ReadOnly mPort As System.IO.Ports.SerialPort
    ''' <summary>
    ''' ZpracujBuffer skips mUvodniZnak.Length characters at the front of each code and searches for
    ''' mUkoncovaciZnak to find its end.
    ''' </summary>
    Private ReadOnly mUvodniZnak As String = ""
    Private ReadOnly mUkoncovaciZnak As String = ""
    Private mHandle As Integer = 0
    ''' <summary>
    ''' Both timers are disabled at creation; mKontrolaCtecky is enabled only by the serial
    ''' constructor and then polls the port every 30 ms.
    ''' </summary>
    Private WithEvents mClearBufferTimer As New System.Timers.Timer(150) With {.Enabled = False}
    Private WithEvents mKontrolaCtecky As New System.Timers.Timer(30) With {.Enabled = False}

#End Region

#Region "Atributy používané čtečkou"

    ''' <summary>
    ''' Shared by all instances, as mBuffer is, so every reader object changes the buffer under the
    ''' same lock.
    ''' </summary>
    Private Shared ReadOnly mSynchro As New Object()

    ''' <summary>
    ''' Polling is stopped before the port is closed, so the timer callback does not restart itself.
    ''' The hook is removed from the current main window's HwndSource, the same window
    ''' StartWndProcHandler attached it to. A failure to get that window's handle is only logged.
    ''' </summary>
    Public Sub Close()
        mKontrolaCtecky.Stop()
        If mPort IsNot Nothing AndAlso mPort.IsOpen Then
            mPort.Close()
        End If
        If mInputDevice IsNot Nothing Then
            RemoveHandler mInputDevice.KeyPressed, AddressOf _KeyPressed
        End If
        If mMyHook IsNot Nothing Then  'Pokud máme svá okna a tím pádem musíme přes okno
            Dim formular As Window = Application.Current.MainWindow
            Dim hWnd As IntPtr = IntPtr.Zero
            Try
                hWnd = New WindowInteropHelper(formular).Handle() 'Získání windows handle daného okna
            Catch ex As System.Exception
                clsLogError.LogError(ex)
            End Try

            Dim hWndSource As HwndSource = HwndSource.FromHwnd(hWnd) 'Okno k tomuto handle
            If hWndSource IsNot Nothing Then
                hWndSource.RemoveHook(mMyHook)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Attaches WndProc to the main window's message loop and creates InputDevice on that window's
    ''' handle, so raw keyboard input reaches _KeyPressed. If the window handle cannot be obtained,
    ''' the error is logged and no hook is installed.
    ''' </summary>
    Private Sub StartWndProcHandler()
        Dim Signaler As clsCommonSignaler = clsCommonSignaler.GetSignaler()
        Dim Parametry As New clsCommonSignaler.PopisEventArgs()
        Parametry.Popis = "Zahajuji připojení windows hooku"
        Signaler.OnDebug(Parametry)
        Dim hWnd As IntPtr = IntPtr.Zero
        Dim formular As Window = Application.Current.MainWindow
        Try
            hWnd = New WindowInteropHelper(formular).Handle() 'Získání windows handle daného okna
        Catch ex As Exception
            clsLogError.LogError(ex)
            Exit Sub
        End Try
        Signaler = clsCommonSignaler.GetSignaler()
        Parametry = New clsCommonSignaler.PopisEventArgs()
        Parametry.Popis = "hwnd=" & hWnd.ToString
        Signaler.OnDebug(Parametry)
        Dim hWndSource As HwndSource = HwndSource.FromHwnd(hWnd) 'Okno k tomuto handle
        mMyHook = New HwndSourceHook(AddressOf WndProc)
        hWndSource.AddHook(mMyHook)
        mInputDevice = New InputDevice(hWndSource.Handle)
        mNumberOfKeyboards = InputDevice.EnumerateDevices()
        AddHandler mInputDevice.KeyPressed, AddressOf _KeyPressed
        Signaler = clsCommonSignaler.GetSignaler()
        Parametry = New clsCommonSignaler.PopisEventArgs()
        Parametry.Popis = "Konec připojení windows hooku"
        Signaler.OnDebug(Parametry)

    End Sub


    Private mNacitamKlavesy As Boolean = False
    Private mPravePriselEnter As Boolean = False
    Private mOkno As System.Windows.Window = Nothing
    Private mJeMeziKlavesnicova As Boolean = False
    ''' <summary>
    ''' True after an Alt key press; while it is set, digit keys collect in mZnakyVALTRezimu instead
    ''' of the buffer.
    ''' </summary>
    Private mALTRezim As Boolean

#End Region

#End Region

#Region "Konstrukce a destrukce objektu"


    ''' <summary>
    ''' Keyboard-wedge mode: codes have no start character and end at Enter, which _KeyPressed turns
    ''' into a carriage return.
    ''' </summary>
    Public Sub New(ByVal Parametry As ParametryMeziklavesnicoveCtecky)
        If Parametry.Formular Is Nothing Then
            Exit Sub
        Else
            mUvodniZnak = ""
            mUkoncovaciZnak = "" & vbCr
            mOkno = Parametry.Formular
            mHandle = Parametry.Handle
            StartWndProcHandler()
            mJeMeziKlavesnicova = True
            Dim Signaler As clsCommonSignaler = clsCommonSignaler.GetSignaler()
            Dim EventArgs As New clsCommonSignaler.PopisEventArgs()
            EventArgs.Popis = "Ukončeno volání konstruktoru meziklávesnicové čtečky"
            Signaler.OnDebug(EventArgs)
        End If
    End Sub

    Public Sub New(ByVal Parametry As ParametrySerioveCtecky)
        ' A Char left at its default compares equal to Nothing, so only supplied characters
        ' replace the empty defaults.
        If Parametry.UvodniZnak <> Nothing Then
            mUvodniZnak = Parametry.UvodniZnak
        End If
        If Parametry.UkoncovaciZnak <> Nothing Then
            mUkoncovaciZnak = Parametry.UkoncovaciZnak
            ' With terminator E the buffer is cut at carriage returns, which ZpracujBuffer also
            ' produces from CRLF and LF.
            mUkoncovaciZnak = mUkoncovaciZnak.Replace("E", vbCr)
        End If
        mPort = New System.IO.Ports.SerialPort(Parametry.Port)
        mPort.ReceivedBytesThreshold = 1
        ' The port is opened at once, so a port that cannot be opened throws from the constructor
        ' before polling starts.
        mPort.Open()
        mKontrolaCtecky.Enabled = True
    End Sub

    Public Sub NastavWindowMeziklavesove(ByVal pWindow As System.Windows.Window)
    End Sub

    Public ReadOnly Property JeMeziKlavesnicova As Boolean
        Get
            Return mJeMeziKlavesnicova
        End Get
    End Property

#End Region

#Region "Zjištění aktuálního okna"

    Private mZnakyVALTRezimu As String = ""

    ''' <summary>
    ''' Turns the digits typed with Alt held into one character by its code, then leaves Alt mode.
    ''' For example, digits 6 and 5 give Chr(65) = A. Returns an empty string when nothing was
    ''' collected, so callers can append the result unconditionally.
    ''' </summary>
    Private Function ZpracujZnakyVALTRezimu() As String
        Dim Vysledek As String = ""
        If mZnakyVALTRezimu <> "" Then
            Vysledek = CStr(Chr(CInt(mZnakyVALTRezimu)))
            mZnakyVALTRezimu = ""
            mALTRezim = False
        End If
        Return Vysledek
    End Function

    ''' <summary>
    ''' The last character of the key name is the digit itself, so D7 and NumPad7 both give 7. In
    ''' Alt mode the digit is held back for ZpracujZnakyVALTRezimu. Otherwise any pending Alt
    ''' character is flushed first, which keeps the order.
    ''' </summary>
    Private Sub ZpracujCislo(ByVal Key As Keys)
        Dim Znak As String = CStr(Key.ToString().Last())
        If mALTRezim Then
            mZnakyVALTRezimu &= Znak
        Else
            mBuffer &= ZpracujZnakyVALTRezimu()
            mBuffer &= Znak
        End If
    End Sub

    ''' <summary>
    ''' Only keys A to F reach here, so the last character of the key name is the letter itself; any
    ''' pending Alt character is written first.
    ''' </summary>
    Private Sub ZpracujZnak(ByVal Key As Keys)
        Dim Znak As String = CStr(Key.ToString().Last())
        mBuffer &= ZpracujZnakyVALTRezimu()
        mBuffer &= Znak
    End Sub

#End Region

#Region "Input Device"

    Private mInputDevice As InputDevice
    Private mNumberOfKeyboards As Integer
    ''' <summary>
    ''' One Message structure reused for every window message that is passed to InputDevice.
    ''' </summary>
    Private mMessage As New Windows.Forms.Message

    ''' <summary>
    ''' Acts only on the device whose UniqueID equals mHandle, and marks those keys handled. Alt
    ''' flushes any earlier Alt sequence and starts a new one. Digits and A to F go to the buffer.
    ''' Enter closes the code with a carriage return and processes it; Enter on an empty buffer and
    ''' all other keys are ignored. Example: keys 1 2 3 4 5 6 A Enter leave 123456A plus CR, which
    ''' ZpracujBuffer reports as 123456A.
    ''' </summary>
    Private Sub _KeyPressed(ByVal sender As Object, ByVal e As InputDevice.KeyControlEventArgs)
        Dim CastiNazvu As String() = e.Keyboard.Name.Split(";"c)
        clsCommonSignaler.GetSignaler().OnKeyDownHookDebugInfo(e)
        If e.Keyboard.UniqueID = mHandle Then
            SyncLock mSynchro
                If e.Keyboard.myKey = Keys.Menu Then
                    mBuffer &= ZpracujZnakyVALTRezimu()
                    mALTRezim = True
                End If
                Select Case e.Keyboard.myKey
                    Case Keys.D0 To Keys.D9, Keys.NumPad0 To Keys.NumPad9
                        ZpracujCislo(e.Keyboard.myKey)
                    Case Keys.A To Keys.F
                        ZpracujZnak(e.Keyboard.myKey)
                    Case Keys.Enter
                        If mBuffer <> "" Then
                            mBuffer = mBuffer & ZpracujZnakyVALTRezimu() & vbCr
                            ZpracujBuffer()
                        End If
                End Select
            End SyncLock
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Every message of the main window passes through here, and messages that InputDevice
    ''' processes are marked handled. The active window then gets a one-shot PreviewKeyDown handler,
    ''' so the matching WPF key event is swallowed instead of reaching a control. Removing the
    ''' handler before adding it keeps at most one subscription per window.
    ''' </summary>
    Public Function WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If mInputDevice IsNot Nothing Then
            mMessage.HWnd = hwnd
            mMessage.Msg = msg
            mMessage.LParam = lParam
            mMessage.WParam = wParam
            Dim Zpracovano As Boolean = mInputDevice.ProcessMessage(mMessage)
            If Zpracovano Then
                handled = True
                Dim Okno As Window = Application.Current.Windows.OfType(Of Window)().FirstOrDefault(Function(w) w.IsActive)
                If Okno IsNot Nothing Then
                    RemoveHandler Okno.PreviewKeyDown, AddressOf Formular_PreviewKeyDown
                    AddHandler Okno.PreviewKeyDown, AddressOf Formular_PreviewKeyDown
                End If
                Debug.Print("Nastavuji PreviewTextInput")
            End If
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Swallows a single key event and then unsubscribes itself, so only the key that follows a
    ''' processed message is suppressed.
    ''' </summary>
    Private Sub Formular_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        e.Handled = True
        RemoveHandler DirectCast(sender, Window).PreviewKeyDown, AddressOf Formular_PreviewKeyDown
    End Sub

#End Region

#Region "Obsluha událostí"

    Public Event NactenaKarta(ByVal sender As Object, ByVal e As NactenaKartaEventArgs)
    ''' <summary>
    ''' CisloCipu holds the code with its start and terminator removed.
    ''' </summary>
    Public Class NactenaKartaEventArgs
        Inherits EventArgs
        Public Property CisloCipu As String
    End Class

    Protected Sub OnNactenaKarta(e As NactenaKartaEventArgs)
        RaiseEvent NactenaKarta(Me, e)
    End Sub

    ''' <summary>
    ''' Stopping the timer while reading keeps overlapping Elapsed calls on the thread pool from
    ''' reading the port at the same time. The Finally block restarts the timer only while the port
    ''' is open, which is how Close ends polling. Text is appended under the shared lock, and then
    ''' ZpracujBuffer extracts any complete codes.
    ''' </summary>
    Private Sub mKontrolaCtecky_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles mKontrolaCtecky.Elapsed
        Try
            If mPort.IsOpen AndAlso mPort.BytesToRead > 0 Then
                mKontrolaCtecky.Stop()
                SyncLock mSynchro
                    mBuffer &= mPort.ReadExisting()
                End SyncLock
                mClearBufferTimer.Stop()
                mClearBufferTimer.Start()
                ZpracujBuffer()
            End If
        Finally
            If mPort.IsOpen Then
                mKontrolaCtecky.Start()
            End If
        End Try
    End Sub

    Private Sub mClearBufferTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles mClearBufferTimer.Elapsed
    End Sub

#End Region

#Region "Přidání keyboard hooku"

    ''' <summary>
    ''' Shared across instances; it holds received text until a terminator arrives and keeps a
    ''' partial code between calls.
    ''' </summary>
    Private Shared mBuffer As String = ""

    ''' <summary>
    ''' Repeatedly cuts complete codes from the front of mBuffer under the lock. Line endings are
    ''' first turned into CR, and nothing happens until the buffer holds more than 6 characters. The
    ''' terminator is searched for from index 1. Example: start *, terminator CR and buffer *1234567
    ''' CR 89 give Pozice 8 and code 1234567, and 89 is left for later. Each code is handed to
    ''' clsLogError.RunAsLoggedBackgroundThread instead of being raised while the lock is held.
    ''' </summary>
    Private Sub ZpracujBuffer()
        While mBuffer.Length > 0
            Debug.Print("1")
            SyncLock mSynchro
                Debug.Print("2")
                mBuffer = mBuffer.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr)
                Debug.Print("3")
                If mBuffer.Length > 6 Then
                    Debug.Print(mUkoncovaciZnak)
                    If mUkoncovaciZnak <> "" Then
                        Debug.Print("4")
                        Dim Pozice As Integer = mBuffer.IndexOf(mUkoncovaciZnak, 1)
                        If Pozice > 0 Then
                            Dim Kod As String = mBuffer.Substring(mUvodniZnak.Length, Pozice - mUvodniZnak.Length)
                            Debug.Print("Startuji OnNactenKarta " & Kod)
                            clsLogError.RunAsLoggedBackgroundThread(Sub() OnNactenaKarta(New NactenaKartaEventArgs With {.CisloCipu = Kod}))
                            Dim Zbytek As Integer = Pozice + mUkoncovaciZnak.Length
                            If Zbytek < mBuffer.Length Then
                                mBuffer = mBuffer.Substring(Zbytek)
                            Else
                                mBuffer = ""
                            End If
                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End SyncLock
        End While
    End Sub

    Private Sub OdesliBufferDoAplikace()
    End Sub

    ''' <summary>
    ''' Compares case-sensitively but treats *, ' and | as the same character, so a start character
    ''' * also matches ' or |.
    ''' </summary>
    Private Function JeUvodniZnak(ByVal Znak As String) As Boolean
        Dim Uvodni As String = mUvodniZnak
        If Uvodni = Znak Then
            Return True
        Else
            Uvodni = Uvodni.Replace("*", "|").Replace("'", "|")
            Znak = Znak.Replace("*", "|").Replace("'", "|")
            Return Uvodni = Znak
        End If
    End Function

    ''' <summary>
    ''' With terminator E, any of CR, CRLF or LF counts as the end; otherwise the text must match
    ''' exactly.
    ''' </summary>
    Private Function JeUkoncovaciZnak(ByVal Znak As String) As Boolean
        If mUkoncovaciZnak = "E" Then
            Return Znak = vbCr Or Znak = vbCrLf Or Znak = vbLf
        Else
            Return Znak = mUkoncovaciZnak
        End If
    End Function

#End Region

#Region "Přidání windows hooku"

    ''' <summary>
    ''' Kept so that Close can remove the same delegate that StartWndProcHandler added.
    ''' </summary>
    Private mMyHook As HwndSourceHook = Nothing
#End Region

End Class
