' Holds the settings for bulk billing of stays, loads and saves them as hotel parameters, and runs
' the billing itself. The property setters cascade: choosing a mode recomputes VyuctovatDo, a
' manually changed date switches the mode to DoZadanehoData, a past date clears
' VcetneDriveKoncicich and PredepsatZalohyNaDalsiMesic, and clearing VcetneDriveKoncicich clears
' VracetUbytovaciKauci. The OnPropertyChanged override turns these changes into a background
' reload of the VysledekPrehledu preview and into a comparison with the stored parameters, which
' drives HasChanged. ProvedVyuctovaniCore fetches the stays that match the settings and bills them
' in batches whose size adapts to the measured time.
Imports System.ComponentModel
Imports cz.solrovan.common
Imports cz.solrovan.sys


Partial Public Class clsNastaveniHromadnehoVyuctovani
    Inherits clsPropertyChangedBase

#Region "Enumy"
    ''' <summary>
    ''' DatumDleModu maps each mode to a date: the last day of the previous month, the last day of
    ''' the current month, or the date kept in mVyuctovatDo.
    ''' </summary>
    Public Enum ModyVyuctovatDo
        PoslednihoMinulehoMesice
        PoslednihoTohotoMesice
        DoZadanehoData
    End Enum
#End Region


#Region "Localni promnenne"
    Private mDelkaUbytovani As Integer

    Private mModVyuctovatDo As ModyVyuctovatDo
    Private mVyuctovatDo As Date
    Private mVcetneDriveKoncicich As Boolean

    Private mVracetUbytovaciKauci As Boolean
    Private mNevracetPriNenavazujiciRezervaciVBudoucnu As Boolean

    Private mPredepsatZalohyNaDalsiMesic As Boolean

    ''' <summary>
    ''' The preview collection stays Nothing until ObnovUbytovaniKVyuctovani has run at least once.
    ''' </summary>
    Private mVysledekPrehledu As colUbytovani = Nothing
    ''' <summary>
    ''' Progress text rewritten after each batch; it holds only the latest message, not a growing
    ''' log.
    ''' </summary>
    Private mZapisDoLogu As String = ""

    Private mHasChanged As Boolean = False
    Private mCanBeSaved As Boolean = False
#End Region
#Region "Ctaci funkce"
    ''' <summary>
    ''' Assigns through the property setters, so the cascades and the preview reload fire here. The
    ''' order matters: setting ModVyuctovatDo can clear VcetneDriveKoncicich,
    ''' PredepsatZalohyNaDalsiMesic and VracetUbytovaciKauci through the date setter, and the
    ''' assignments after it restore the stored values.
    ''' </summary>
    Public Sub NactiDleNastaveniUlohy()
        DelkaUbytovani = clsParametr.Hotel.HromVyuctMinDelka.Hodnota
        ModVyuctovatDo = clsParametr.Hotel.HromVyuctMod.Hodnota
        VcetneDriveKoncicich = clsParametr.Hotel.HromVyuctVcetneDriveKoncicich.Hodnota
        VracetUbytovaciKauci = clsParametr.Hotel.HromVyuctVracetUbytovaciKauci.Hodnota
        PredepsatZalohyNaDalsiMesic = clsParametr.Hotel.HromVyuctZalohyNaDalsi.Hodnota
        NevracetPriNenavazujiciRezervaciVBudoucnu = clsParametr.Hotel.HromVyuctNevracetPriNenavazujiciRezervaciVBudoucnu.Hodnota

        ' Once every value equals its parameter, the state is unchanged by definition, so
        ' HasChanged is reset directly instead of waiting for ZkontrolujZmeny.
        mHasChanged = False
        OnPropertyChanged("HasChanged")
        OnPropertyChanged("CanBeSaved")
    End Sub
    ''' <summary>
    ''' Only the mode is stored, never VyuctovatDo, so a task run recomputes the date from the mode.
    ''' Each parameter is saved on its own, so a failure part way leaves the earlier ones saved.
    ''' </summary>
    Public Sub UlozDoNastaveniUlohy()
        clsParametr.Hotel.HromVyuctMinDelka.Hodnota = DelkaUbytovani : clsParametr.Hotel.HromVyuctMinDelka.Parametr.SaveMe()
        clsParametr.Hotel.HromVyuctMod.Hodnota = ModVyuctovatDo : clsParametr.Hotel.HromVyuctMod.Parametr.SaveMe()
        clsParametr.Hotel.HromVyuctVcetneDriveKoncicich.Hodnota = VcetneDriveKoncicich : clsParametr.Hotel.HromVyuctVcetneDriveKoncicich.Parametr.SaveMe()
        clsParametr.Hotel.HromVyuctVracetUbytovaciKauci.Hodnota = VracetUbytovaciKauci : clsParametr.Hotel.HromVyuctVracetUbytovaciKauci.Parametr.SaveMe()
        clsParametr.Hotel.HromVyuctZalohyNaDalsi.Hodnota = PredepsatZalohyNaDalsiMesic : clsParametr.Hotel.HromVyuctZalohyNaDalsi.Parametr.SaveMe()
        clsParametr.Hotel.HromVyuctNevracetPriNenavazujiciRezervaciVBudoucnu.Hodnota = NevracetPriNenavazujiciRezervaciVBudoucnu : clsParametr.Hotel.HromVyuctNevracetPriNenavazujiciRezervaciVBudoucnu.Parametr.SaveMe()

        mHasChanged = False
        OnPropertyChanged("HasChanged")
    End Sub

    ''' <summary>
    ''' Rika zda se lisi od hodnot v ulozena v databazi
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property HasChanged() As Boolean
        Get
            Return mHasChanged
        End Get
    End Property

    Public ReadOnly Property CanBeSaved() As Boolean
        Get
            ' False only in DoZadanehoData mode, because the stored settings keep no date and such
            ' a mode could not be reproduced from them.
            Return ModVyuctovatDo <> ModyVyuctovatDo.DoZadanehoData
        End Get
    End Property

    Public ReadOnly Property ZapisDoLogu() As String
        Get
            Return mZapisDoLogu
        End Get
    End Property

    ''' <summary>Provede vyuctovani pro Run logged Background</summary>
    Public Sub ProvedVyuctovani()
        ' Interactive variant that runs on a background thread through the logging wrapper and
        ' reports progress.
        clsLogError.RunAsLoggedBackgroundThread(Sub() ProvedVyuctovaniCore(True))
    End Sub

    ''' <summary>Provede vyuctovani pro nastaveni jako ulohu</summary>
    Public Sub ProvedVyuctovaniUloha()
        ' Runs synchronously on the caller's thread without touching the progress bar.
        ProvedVyuctovaniCore(False)
    End Sub

    ''' <summary>
    ''' Bills, in order, the stays, their services and, if both flags are set, the deposit returns,
    ''' one batch of IDs at a time.
    ''' </summary>
    Private Sub ProvedVyuctovaniCore(ByVal SProgressBarem As Boolean)
        Try
            ' Neutral SQL condition; the signaler may extend it through the ByRef argument before
            ' it reaches HromVyuctVratUbytovaciKauci.
            Dim DoplnujiciPodminka As String = "1=1"

            'zkontrolují se další podmínky vyúčtování ubytování
            ProvedKontroluPodminkyHromadnehoVraceniKauce(DoplnujiciPodminka)

            If SProgressBarem Then clsJadroISKAM.GetJadro.SetProgress(0, Roos.GRS(3740) & " 0/0")

            ' This object itself is passed as the filter, so the rows reflect the current settings
            ' at the moment of the call.
            Dim TabUbytovani As DataTable = HotelDB.UbytovaniKHromadnemuVyuctovani(Me)
            Dim CelkemUbytovani As Integer = TabUbytovani.Rows.Count

            If SProgressBarem Then clsJadroISKAM.GetJadro.SetProgress(0, Roos.GRS(3740) & " 0/" & CelkemUbytovani)
            mZapisDoLogu = "Celkový počet ubytování k vyúčtování: " & CelkemUbytovani
            OnPropertyChanged("ZapisDoLogu")

            ' Batch size starts at 1, so the first batch measures the time for a single stay.
            Dim Pocet As Integer = 1
            Dim i As Integer = 0
            While i < TabUbytovani.Rows.Count
                ' Builds a list such as "(12,15,40)" for the SQL IN conditions below.
                Dim SeznamSouborIDUbytovani As String = "("
                Dim Oddelovac As String = ""
                Dim NaSkupine As Integer = 0
                While i < TabUbytovani.Rows.Count And NaSkupine < Pocet
                    SeznamSouborIDUbytovani &= Oddelovac & CStr(CInt(TabUbytovani.Rows(i)("ID")))
                    Oddelovac = ","
                    NaSkupine += 1
                    i += 1
                End While
                SeznamSouborIDUbytovani &= ")"

                Dim dtNow As DateTime = Now
                colUbytovani.VyuctujDo("U.ID IN " & SeznamSouborIDUbytovani, VyuctovatDo, False)
                colSluzby.VyuctujDo("SL.IDUbytovani IN " & SeznamSouborIDUbytovani, VyuctovatDo, False)
                If VcetneDriveKoncicich And VracetUbytovaciKauci Then colUbytovani.HromVyuctVratUbytovaciKauci("U.ID IN " & SeznamSouborIDUbytovani, VyuctovatDo, NevracetPriNenavazujiciRezervaciVBudoucnu, DoplnujiciPodminka)

                Dim dtNow2 As DateTime = Now
                Dim Span As TimeSpan = dtNow2.Subtract(dtNow)
                Dim MilisekSpan As Double = Span.TotalMilliseconds
                If MilisekSpan > 0 Then
                    ' Aims at about 5000 ms per batch: time per stay is MilisekSpan / Pocet, and
                    ' the new size is 5000 divided by that. For example, one stay taking 200 ms
                    ' gives 25; 25 stays taking 10000 ms gives 400 ms each and 12.5, which CInt
                    ' rounds to 12.
                    Pocet = CInt(5000 / (MilisekSpan / Pocet))
                Else
                    ' An elapsed time measured as zero jumps straight to the upper limit.
                    Pocet = 100
                End If
                If Pocet < 5 Then Pocet = 5
                If Pocet > 100 Then Pocet = 100

                ' CelkemUbytovani is nonzero here, because the loop body runs only when rows
                ' exist.
                If SProgressBarem Then clsJadroISKAM.GetJadro.SetProgress(100 * i / CelkemUbytovani, Roos.GRS(3740) & " " & i & "/" & CelkemUbytovani)
                mZapisDoLogu = "Vyúčtováno: " & CStr(i) & " ubytování (" & (100 * i / CelkemUbytovani).ToString("0.0") & " %)"
                OnPropertyChanged("ZapisDoLogu")
            End While
        Catch ex As Exception
            ' An exception ends the run at the failing batch; batches billed before it stay
            ' billed.
            clsLogError.LogError(ex)
        Finally
            ' The Finally block resets the progress bar even after an error.
            If SProgressBarem Then clsJadroISKAM.GetJadro.SetProgress(-1)
        End Try

    End Sub

    Public ReadOnly Property VysledekPrehledu() As colUbytovani
        Get
            Return mVysledekPrehledu
        End Get
    End Property

    ''' <summary>
    ''' Changes to VyuctovatDo or VcetneDriveKoncicich reload the preview on a background thread;
    ''' VcetneDriveKoncicich and the saved settings are also checked against the parameters.
    ''' HasChanged is not listed, so raising it from ZkontrolujZmeny does not recurse.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        ' The base class notifies first, so listeners see the change before the preview reload or
        ' the HasChanged check starts.
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "VyuctovatDo", "VcetneDriveKoncicich"
                'nalejeme obnovu provedem s vyuctovanim pro prehled
                clsLogError.RunAsLoggedBackgroundThread(AddressOf ObnovUbytovaniKVyuctovani)
                If PropertyName = "VcetneDriveKoncicich" Then ZkontrolujZmeny()
            Case "ModVyuctovatDo", "DelkaUbytovani", "VracetUbytovaciKauci",
                 "PredepsatZalohyNaDalsiMesic", "NevracetPriNenavazujiciRezervaciVBudoucnu"
                'zkontrolujeme
                ZkontrolujZmeny()
        End Select
    End Sub

    ''' <summary>
    ''' Compares all six settings with their stored parameters and raises HasChanged only when the
    ''' result flips.
    ''' </summary>
    Private Sub ZkontrolujZmeny()
        Dim KontrolaNaZmenu As Boolean = False

        'zkontrolujeme každou property zda jsou shodné se zalohou
        If DelkaUbytovani <> clsParametr.Hotel.HromVyuctMinDelka.Hodnota Then KontrolaNaZmenu = True
        If ModVyuctovatDo <> clsParametr.Hotel.HromVyuctMod.Hodnota Then KontrolaNaZmenu = True
        If VcetneDriveKoncicich <> clsParametr.Hotel.HromVyuctVcetneDriveKoncicich.Hodnota Then KontrolaNaZmenu = True
        If VracetUbytovaciKauci <> clsParametr.Hotel.HromVyuctVracetUbytovaciKauci.Hodnota Then KontrolaNaZmenu = True
        If PredepsatZalohyNaDalsiMesic <> clsParametr.Hotel.HromVyuctZalohyNaDalsi.Hodnota Then KontrolaNaZmenu = True
        If NevracetPriNenavazujiciRezervaciVBudoucnu <> clsParametr.Hotel.HromVyuctNevracetPriNenavazujiciRezervaciVBudoucnu.Hodnota Then KontrolaNaZmenu = True

        If HasChanged <> KontrolaNaZmenu Then 'je zde rozdil vuci databazi , nastavi se nova hodnota property

            mHasChanged = KontrolaNaZmenu
            OnPropertyChanged("HasChanged")
        End If
    End Sub

    ''' <summary>
    ''' Shared so it can be called without an instance; the signaler receives the condition by
    ''' reference and may extend it.
    ''' </summary>
    Public Shared Sub ProvedKontroluPodminkyHromadnehoVraceniKauce(ByRef DoplnujiciPodminka As String)
        clsHotelSignaler.GetSignaler.ProvedKontroluHromadnehoVraceniKauce(DoplnujiciPodminka)
    End Sub
#End Region

    Private Sub ObnovUbytovaniKVyuctovani()
        ' Queries with the current settings and replaces the whole collection rather than updating
        ' it.
        mVysledekPrehledu = New colUbytovani(HotelDB.UbytovaniKHromadnemuVyuctovani(Me))
        OnPropertyChanged("VysledekPrehledu")
    End Sub

#Region "Properties"

#Region "Delka Ubytovani"
    Public Property DelkaUbytovani() As Integer
        Get
            Return mDelkaUbytovani
        End Get
        Set(ByVal Value As Integer)
            mDelkaUbytovani = Value
            OnPropertyChanged("DelkaUbytovani")
        End Set
    End Property
#End Region
#Region "Datum vyuctovani"
    Public Property ModVyuctovatDo() As ModyVyuctovatDo
        Get
            Return mModVyuctovatDo
        End Get
        Set(ByVal Value As ModyVyuctovatDo)
            ' Stored before DatumDleModu runs, because that function reads mModVyuctovatDo.
            mModVyuctovatDo = Value

            OnPropertyChanged("ModVyuctovatDo")

            'nastavime i vyuctova do pokud je novy rezim ruzny od rezimu rucniho
            VyuctovatDo = DatumDleModu()
            OnPropertyChanged("CanBeSaved")
        End Set
    End Property

    Private Function DatumDleModu() As Date
        Select Case mModVyuctovatDo
            Case ModyVyuctovatDo.PoslednihoMinulehoMesice
                ' Going back by the day number lands on the last day of the previous month; on the
                ' 15th, for example, it goes back 15 days.
                Return Today.AddDays(0 - Today.Day)
            Case ModyVyuctovatDo.PoslednihoTohotoMesice
                ' First day of this month, plus one month, minus one day, which gives the right
                ' last day whether the month has 28 or 31 days.
                Return Today.AddDays(1 - Today.Day).AddMonths(1).AddDays(-1)
            Case ModyVyuctovatDo.DoZadanehoData
                Return mVyuctovatDo
            Case Else
                Throw New ArgumentException("Neznámý mód")
        End Select
    End Function

    Public Property VyuctovatDo() As Date
        Get
            Return mVyuctovatDo
        End Get
        Set(ByVal Value As Date)
            ' The early exit ends the loop between this setter and ModVyuctovatDo; changing the
            ' date away from the mode's own date switches the mode to DoZadanehoData.
            If mVyuctovatDo = Value Then Exit Property 'nemenime cast
            mVyuctovatDo = Value
            OnPropertyChanged("VyuctovatDo")
            OnPropertyChanged("JeVyuctovatDoVBudoucnosti")

            ' Clearing VcetneDriveKoncicich also clears VracetUbytovaciKauci through its setter.
            If mVyuctovatDo < Today Then
                'je to v minulosti , takze se to neda nastavit ani aktualnich ubytovani
                VcetneDriveKoncicich = False
                PredepsatZalohyNaDalsiMesic = False
            End If

            'zmena datumu musi menit mod na datum k libovolne urcenemu
            If mVyuctovatDo <> DatumDleModu() AndAlso mModVyuctovatDo <> ModyVyuctovatDo.DoZadanehoData Then ModVyuctovatDo = ModyVyuctovatDo.DoZadanehoData
        End Set
    End Property

    ''' <summary>Vraci zda se vyuctuje do terminu v budoucnosti, nebo do mineynosti nebo do aktualni doby</summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property JeVyuctovatDoVBudoucnosti() As Boolean
        Get
            ' Today itself counts as not in the future.
            Return mVyuctovatDo > Today
        End Get
    End Property

    Public Property VcetneDriveKoncicich() As Boolean
        Get
            Return mVcetneDriveKoncicich
        End Get
        Set(ByVal Value As Boolean)
            If mVcetneDriveKoncicich = Value Then Exit Property 'nemenime cast

            ' VracetUbytovaciKauci is cleared before the new value is stored, so its change
            ' notification comes first.
            If Not Value Then
                'jestli se zrusi vyuctovani vcetne dnu pred, tak se musi vypnout i vraceni.
                'Ale opacne nemusi
                VracetUbytovaciKauci = False
            End If

            mVcetneDriveKoncicich = Value
            OnPropertyChanged("VcetneDriveKoncicich")
        End Set
    End Property

    Public Property VracetUbytovaciKauci() As Boolean
        Get
            Return mVracetUbytovaciKauci
        End Get
        Set(ByVal Value As Boolean)
            If mVracetUbytovaciKauci = Value Then Exit Property 'nemenime cast

            mVracetUbytovaciKauci = Value
            OnPropertyChanged("VracetUbytovaciKauci")
        End Set
    End Property

    Public Property NevracetPriNenavazujiciRezervaciVBudoucnu() As Boolean
        Get
            Return mNevracetPriNenavazujiciRezervaciVBudoucnu
        End Get
        Set
            ' Return inside a setter leaves it just like Exit Property does.
            If mNevracetPriNenavazujiciRezervaciVBudoucnu = Value Then Return
            mNevracetPriNenavazujiciRezervaciVBudoucnu = Value
            OnPropertyChanged("NevracetPriNenavazujiciRezervaciVBudoucnu")
        End Set
    End Property
    Public Property PredepsatZalohyNaDalsiMesic() As Boolean
        Get
            Return mPredepsatZalohyNaDalsiMesic
        End Get
        Set(ByVal Value As Boolean)
            If mPredepsatZalohyNaDalsiMesic = Value Then Exit Property 'nemenime cast
            mPredepsatZalohyNaDalsiMesic = Value
            OnPropertyChanged("PredepsatZalohyNaDalsiMesic")
        End Set
    End Property
#End Region
#End Region
End Class
