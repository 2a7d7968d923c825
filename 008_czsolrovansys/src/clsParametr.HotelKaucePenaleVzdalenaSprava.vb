Imports cz.solrovan.db
Imports cz.solrovan.common

Partial Public Class clsParametr
    Inherits DataRowBasedObject

    Partial Public Class ModulHotel
        Inherits clsViewModelBase

        ''' <summary>
        ''' The first constructor argument differs for every setting in this class, from 110 up to
        ''' 221 with gaps. A new setting needs a value not already taken here.
        ''' </summary>
        Public ReadOnly Property ZobrPercentil As ParamObj(Of Boolean)
            Get
                ' VB runs a Static local's initializer only once per ModulHotel instance, even
                ' when two threads read the property at the same time. Every later read of this
                ' property on that instance returns the same ParamObj, so these constructor
                ' arguments are evaluated only once. All properties in this class follow this
                ' pattern.
                Static instance As New ParamObj(Of Boolean)(110, 4765, 4765, False)
                Return instance
            End Get
        End Property

        Public ReadOnly Property ZobrPrumer As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(111, 4766, 4766, False)
                Return instance
            End Get
        End Property

        Public ReadOnly Property IgnorPrefPokoj As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(112, 2626, 2626, False)
                Return instance
            End Get
        End Property

        Public ReadOnly Property ZobrPocKreditu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(113, 4767, 4767, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' jestli se ma zobrazovat pocatecni kredit u druhe exkurze i pokud je priznak "program nevklada" nastaven prave u toho programu, ktery je v posledni exkurzi
        ''' </summary>
        Public ReadOnly Property ZobrPocKredituPoslRok As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(114, 4768, 4768, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Castka kauce, ktera se rezervuje pri plny rezervaci
        ''' </summary>
        Public ReadOnly Property CastkaKauce2 As ParamObj(Of Decimal)
            Get
                Static instance As New ParamObj(Of Decimal)(115, 4774, 4774, 0D)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Naplnit kauci 2 pri rezervaci vytvorene pres poradnik
        ''' </summary>
        Public ReadOnly Property Kauce2PriRezervaciZPoradniku As ParamObj(Of Boolean)
            Get
                ' The third argument is 0 here instead of repeating the second argument, as with
                ' ids 117 and 133 to 143.
                Static instance As New ParamObj(Of Boolean)(116, 4775, 0, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Pouzit kauci na ubytovani pri nastaveni neuctitelna kauce vyse nez storno poplatek
        ''' </summary>
        Public ReadOnly Property PouzitKauciNaKauci2 As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(117, 4776, 0, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Zobrazit nabijeci dialog po nastaveni neuctitelne kauce vyse nez storno poplatek
        ''' </summary>
        Public ReadOnly Property ZobrazitNabijeciDialogNaKauci2 As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(118, 4777, 4777, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Vychozi rucni pohledavka pro propadnuti rezervYkauce
        ''' </summary>
        Public ReadOnly Property PropadnutiRezervKauceRucPohl As ParamObj(Of clsRucniPohledavka)
            Get
                ' The default is Nothing, so code reading this value has to allow for no
                ' receivable being set.
                Static instance As New ParamObj(Of clsRucniPohledavka)(131, 4974, 4974, Nothing)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Vychozi rucni pohledavka pro propadnuti zustatku konta
        ''' </summary>
        Public ReadOnly Property PropadnutiZustatkuKontaRucPohl As ParamObj(Of clsRucniPohledavka)
            Get
                ' The default is Nothing, as with id 131.
                Static instance As New ParamObj(Of clsRucniPohledavka)(132, 2200, 2200, Nothing)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' The CP_ settings take ids 133 to 143 in a row, and 149 is the next id in use. Check for
        ''' free values before adding another CP_ field.
        ''' </summary>
        Public ReadOnly Property CP_IDUB As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(133, 4993, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_Zkratka As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(134, 4994, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_Nazev As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(135, 4995, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_Kontakt As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(136, 4996, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_Okres As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(137, 4997, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_Obec As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(138, 4998, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_CastObce As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(139, 4999, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_Ulice As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(140, 5000, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_CisloPopisne As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(141, 5001, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_CisloOrientacni As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(142, 5002, 0, "")
                Return instance
            End Get
        End Property
        Public ReadOnly Property CP_PSC As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(143, 5003, 0, "")
                Return instance
            End Get
        End Property
        ''' <summary>
        ''' A Short holds at most 32767, so this setting cannot store a larger value.
        ''' PenalePriZpozdeniO at id 158 is an Integer instead.
        ''' </summary>
        Public ReadOnly Property PenaleZaOpozdenouPlatbu As ParamObj(Of Short)
            Get
                Static instance As New ParamObj(Of Short)(149, 5066, 5066, 0S)
                Return instance
            End Get
        End Property
        Public ReadOnly Property PovolitVlozeniPenale As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(150, 5073, 5073, False)
                Return instance
            End Get
        End Property
        ''' <summary>
        ''' The default of 0D applies until the setting is changed.
        ''' </summary>
        Public ReadOnly Property NevkladatPenaleProDluhMensiNez As ParamObj(Of Decimal)
            Get
                Static instance As New ParamObj(Of Decimal)(152, 5088, 5088, 0D)
                Return instance
            End Get
        End Property
        ''' <summary>
        ''' A Short, with the same 32767 limit as id 149.
        ''' </summary>
        Public ReadOnly Property VypujckyPradla As ParamObj(Of Short)
            Get
                Static instance As New ParamObj(Of Short)(153, 5095, 5095, 0S)
                Return instance
            End Get
        End Property
        Public ReadOnly Property PovolitVlozeniPenaleZKonta As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(155, 5110, 5110, False)
                Return instance
            End Get
        End Property
        Public ReadOnly Property PenalePriZpozdeniO As ParamObj(Of Integer)
            Get
                Static instance As New ParamObj(Of Integer)(158, 5136, 5136, 0)
                Return instance
            End Get
        End Property
        Public ReadOnly Property HromVyuctVracetUbytovaciKauci As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(159, 5148, 5148, False)
                Return instance
            End Get
        End Property
        Public ReadOnly Property VychoziHlavickaExportuCP As ParamObj(Of clsHlavickaExportuProCP)
            Get
                ' The default is Nothing, so no export header is preselected until one is set.
                Static instance As New ParamObj(Of clsHlavickaExportuProCP)(160, 5155, 5155, Nothing)
                Return instance
            End Get
        End Property
        Public ReadOnly Property PovolitAllotmenty As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(164, 5194, 5194, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Nepredepisovat ubytovaci kauci na prodluzovana ubytovani s datem odjezdu dnes
        ''' </summary>
        Public ReadOnly Property NepredepisovatUbytovaciKauciUbytovanimKratsimNez As ParamObj(Of Boolean)
            Get
                ' Ids 165 and 166 share 5202 as their second and third arguments. This Boolean and
                ' the Integer below belong together, so they need to be changed as a pair.
                Static instance As New ParamObj(Of Boolean)(165, 5202, 5202, False)
                Return instance
            End Get
        End Property
        Public ReadOnly Property NepredepisovatUbytovaciKauciUbytovanimKratsimNezHo As ParamObj(Of Integer)
            Get
                ' The default is 1, unlike the False of its Boolean partner at id 165.
                Static instance As New ParamObj(Of Integer)(166, 5202, 5202, 1)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Pozadovat ubytovaci kauci pri prodlouzeni o vice nez 3 dny ( jinak 1 den )
        ''' </summary>
        Public ReadOnly Property PozadovatUbytKauciPriProdlOViceNez As ParamObj(Of Boolean)
            Get
                ' Ids 167 and 168 share 5203 in the same way as ids 165 and 166. They should be
                ' kept in step.
                Static instance As New ParamObj(Of Boolean)(167, 5203, 5203, False)
                Return instance
            End Get
        End Property
        Public ReadOnly Property PozadovatUbytKauciPriProdlOViceNezHodnota As ParamObj(Of Integer)
            Get
                ' The default is 1.
                Static instance As New ParamObj(Of Integer)(168, 5203, 5203, 1)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Pri stehovani prepocitat ubytovaci kauci podle ceny sluzby na nove ubytovani
        ''' </summary>
        Public ReadOnly Property PrepocitatUbytKauciPriStehovani As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(169, 5210, 5210, False)
                Return instance
            End Get
        End Property

        Public ReadOnly Property PriPrekroceniUctPenaleOdSplatnosti As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(183, 5237, 5237, False)
                Return instance
            End Get
        End Property

        Public ReadOnly Property NevkladatSoubeznaPenale As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(184, 5247, 5247, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Pri vyberu vice ubytovani v dialogu nabijeni stehovat na ciziho zakaznika i bloky
        ''' </summary>
        Public ReadOnly Property StehovatNaCiziBloky As ParamObj(Of Boolean)
            Get
                ' Both number arguments are 0 here, as for ids 188, 194 and 221.
                Static instance As New ParamObj(Of Boolean)(187, 0, 0, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' V manazeru ma byt v panelu 'v blksku' cele ubytovani vklazdane/neclenene v dotyccm programe,
        ''' zatimco mimo ma byt "property based", aby v tomto panelu bylo videt ubytovani aktualne valbene v programu.
        ''' Nicmene v tetre ma byt take predvelene "vsecky ubytovani", pri prepinani zpet resp. z tety mimo je ulozeno/nactene
        ''' toto nastaveni
        ''' </summary>
        Public ReadOnly Property ZobrazitVBleskuVsechnaUbytovani As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(188, 0, 0, False)
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' pocet dni, na kolik se program nastavi v mimoproved.dialogu (na zakladě nastaveneho dne/h kdy se mimoprovoz zacina)
        ''' </summary>
        Public ReadOnly Property KratkodobeMimoProvoz As ParamObj(Of Int32)
            Get
                ' The default of 3 means the out-of-service dialog uses 3 days until this value is
                ' changed.
                Static instance As New ParamObj(Of Int32)(189, 5312, 5312, 3)
                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Pri rezervaci na budouci datum neflaguje defaultne rezervaci jako hromadny vyuct vracet ubytovaci kauci. Tato moznost se dava uzivateli na vyber
        ''' </summary>
        Public ReadOnly Property HromVyuctNevracetPriNenavazujiciRezervaciVBudoucnu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(194, 0, 0, False)
                Return instance
            End Get
        End Property

        Public ReadOnly Property PrebookZNovehoUbytovani As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(221, 0, 0, False)
                Return instance
            End Get
        End Property
    End Class

    Public Class ModulVzdalenaSprava
        Inherits clsViewModelBase

        ''' <summary>
        ''' This Shared field holds the one instance for the whole application domain, and every
        ''' caller of DejVzdalenaSprava receives it.
        ''' </summary>
        Private Shared mVzdalenaSprava As ModulVzdalenaSprava

        ' konstruktor je privatni
        Private Sub New()

        End Sub

        ''' <summary>
        ''' tady se v pripade potreby vrati instance ModulVzdalenaSprava
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function DejVzdalenaSprava() As ModulVzdalenaSprava
            ' The instance is created on the first call. Every later call returns that same
            ' object.
            If mVzdalenaSprava Is Nothing Then
                mVzdalenaSprava = New ModulVzdalenaSprava
            End If
            Return mVzdalenaSprava
        End Function
    End Class

End Class
