Imports cz.solrovan.common
Partial Public Class clsParametr
    Inherits cz.solrovan.common.DataRowBasedObject

#Region "ModulStravovani"
    Public Class ModulStravovani
        Inherits cz.solrovan.common.clsViewModelBase

        ''' <summary>
        ''' This is one shared instance per application domain. This class never clears it, so the
        ''' ParamObj objects held in the Static locals live as long as the process.
        ''' </summary>
        Shared mStravovani As ModulStravovani = Nothing 'jedna instance chování stravování (on-demand)

        ''' <summary>
        ''' The constructor is private, so DejStravovani is the only way to get the module.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The first call creates the instance and later calls return that same object.
        ''' </summary>
        Public Shared Function DejStravovani() As ModulStravovani
            If mStravovani Is Nothing Then mStravovani = New ModulStravovani
            Return mStravovani
        End Function

        ''' <summary>
        ''' Výchozí objednávka na seznamu pro zaměstnance ve stravování
        ''' </summary>
        Public ReadOnly Property VychoziObjednavkaZam() As ParamObj(Of Integer)
            Get
                ' VB runs a Static local's initializer only once per instance, and the only
                ' instance is the one from DejStravovani. So every call returns the same ParamObj,
                ' and changes made through it persist. Edited constructor arguments here only take
                ' effect in a new process.
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(62, 4409, 4409, 0)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Výchozí objednávka na seznamu pro stravu
        ''' </summary>
        Public ReadOnly Property VychoziObjednavka() As ParamObj(Of Integer)
            Get
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(63, 4245, 4245, 0)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Klíč klienta pro fakturaci hotovostních stravníků
        ''' </summary>
        Public ReadOnly Property HotovostniStravnik() As ParamObj(Of clsKlient)
            Get
                ' Settings of a class type pass Nothing as the last argument. Integer, Decimal and
                ' Boolean settings pass 0 or False.
                Static par As ParamObj(Of clsKlient) = New ParamObj(Of clsKlient)(64, 2016, 2016, Nothing)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Klíč klienta pro fakturaci akcí (zakázek)
        ''' </summary>
        Public ReadOnly Property KlientProAkce() As ParamObj(Of clsKlient)
            Get
                Static par As ParamObj(Of clsKlient) = New ParamObj(Of clsKlient)(65, 4247, 4247, Nothing)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Provoz číselníku strav., na kterém se nachází položky jídel, pro načtení jídelníčku.
        ''' </summary>
        Public ReadOnly Property ProvozProNacteniJidelnicku() As ParamObj(Of clsProvoz)
            Get
                Static par As ParamObj(Of clsProvoz) = New ParamObj(Of clsProvoz)(66, 3279, 3279, Nothing)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Provoz číselníku strav., na kterém jsou kontrolovány jídla pro vystavení faktur, nebo načítání do vyúčtování (fakturace).
        ''' </summary>
        Public ReadOnly Property SpolProvozProVynosy() As ParamObj(Of clsProvoz)
            Get
                Static par As ParamObj(Of clsProvoz) = New ParamObj(Of clsProvoz)(67, 3280, 3280, Nothing)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Povoluje provařované vystavování dokladů k SpolProvozProVynosy
        ''' </summary>
        Public ReadOnly Property SpolProvozProVynosyPovolit() As ParamObj(Of Boolean)
            Get
                ' This reuses 3280, the same second and third argument as SpolProvozProVynosy.
                ' Only the first argument (68 against 67) tells the two apart, so renumber them
                ' together.
                Static par As ParamObj(Of Boolean) = New ParamObj(Of Boolean)(68, 3280, 3280, False)
                Return par
            End Get
        End Property


        ''' <summary>
        ''' Objednávka, která se na vratnici nastaví v případě, že žádnou nenačetlo
        ''' </summary>
        Public ReadOnly Property ObjednavkaStravovaniVratnice() As ParamObj(Of Integer)
            Get
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(69, 4411, 4411, 0)
                Return par
            End Get
        End Property

#Region "Ef45 parametry"

        ''' <summary>
        ''' Zdroj markovacích IP
        ''' </summary>
        Public ReadOnly Property ZdrojMarkovani() As ParamObj(Of clsZdroj)
            Get
                ' The Ef45 settings use consecutive numbers, 70 to 73 first and 4268 to 4271
                ' second and third. ZdrojPreplatekCeninDPH is the last of the run.
                Static par As ParamObj(Of clsZdroj) = New ParamObj(Of clsZdroj)(70, 4268, 4268, Nothing)
                Return par
            End Get
        End Property

        Public ReadOnly Property ZdrojPreplatekCenin() As ParamObj(Of clsZdroj)
            Get
                Static par As ParamObj(Of clsZdroj) = New ParamObj(Of clsZdroj)(71, 4269, 4269, Nothing)
                Return par
            End Get
        End Property

        Public ReadOnly Property ZdrojHaleroveVyrovnani() As ParamObj(Of clsZdroj)
            Get
                Static par As ParamObj(Of clsZdroj) = New ParamObj(Of clsZdroj)(72, 4270, 4270, Nothing)
                Return par
            End Get
        End Property

        Public ReadOnly Property ZdrojPreplatekCeninDPH() As ParamObj(Of String)
            Get
                ' Unlike the neighbouring Zdroj settings, this one is a String and its last
                ' argument is the text "0", not Nothing.
                Static par As ParamObj(Of String) = New ParamObj(Of String)(73, 4271, 4271, "0")
                Return par
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Lze odebírat stravu priam
        ''' </summary>
        Public ReadOnly Property OdebiratStravuPrimo() As ParamObj(Of Boolean)
            Get
                Static par As ParamObj(Of Boolean) = New ParamObj(Of Boolean)(74, 3287, 3287, False)
                Return par
            End Get
        End Property

        Public ReadOnly Property ObjednavkaJidlaVikendy() As ParamObj(Of Boolean)
            Get
                Static par As ParamObj(Of Boolean) = New ParamObj(Of Boolean)(75, 4249, 4249, False)
                Return par
            End Get
        End Property
        ''' <summary>
        ''' Vrací limit stravenek do ukládá hodnotu
        ''' </summary>
        Public ReadOnly Property VracetNaStravenkyDo() As ParamObj(Of Decimal)
            Get
                Static par As ParamObj(Of Decimal) = New ParamObj(Of Decimal)(76, 3292, 3292, 0)
                Return par
            End Get
        End Property

        Public ReadOnly Property ZpusobUhradyNaVratnici() As ParamObj(Of Integer)
            Get
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(77, 4283, 4283, 0)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Počet desetnych míst v zaokrouhlování položek výdeje
        ''' </summary>
        Public ReadOnly Property PocetMistZaokrouhleniPolozkyVydeje() As ParamObj(Of Integer)
            Get
                ' This is the only setting in ModulStravovani whose last argument is not 0, False
                ' or Nothing; it is 2.
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(103, 4701, 4701, 2)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Stav rozsahu privileje "Výdej/Akce/Ruční pohledávky"
        ''' </summary>
        Public ReadOnly Property RucniPohledavkyVStravovani() As ParamObj(Of Boolean)
            Get
                ' The first argument here is 130, which is outside the 62 to 77 run used by most
                ' of this module.
                Static par As ParamObj(Of Boolean) = New ParamObj(Of Boolean)(130, 4943, 4943, False)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Povolit deadline na burze
        ''' </summary>
        Public ReadOnly Property PovolitDeadlineBurzy() As ParamObj(Of Boolean)
            Get
                Static par As ParamObj(Of Boolean) = New ParamObj(Of Boolean)(161, 5175, 5175, False)
                Return par
            End Get
        End Property

    End Class
#End Region

#Region "ModulSklady"
    Partial Public Class ModulSklady
        Inherits cz.solrovan.common.clsViewModelBase
        ''' <summary>
        ''' This is a single shared instance, following the same pattern as ModulStravovani.
        ''' ModulSklady is Partial, so other parts may also use this field.
        ''' </summary>
        Shared mSklady As ModulSklady = Nothing 'jedna instance chování skladů (on-demand)

        ''' <summary>
        ''' The constructor is private, so instances come through DejSklady.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Public Shared Function DejSklady() As ModulSklady
            If mSklady Is Nothing Then mSklady = New ModulSklady
            Return mSklady
        End Function

        ''' <summary>
        ''' Typ dokladu Výdejky neregistrovných položek zásob
        ''' </summary>
        Public ReadOnly Property TypDokladuProMankoPriVydeji() As ParamObj(Of Integer)
            Get
                ' The document types use first arguments 94 to 98. Their second and third
                ' arguments are equal, and each ParamObj is built once, like the settings in
                ' ModulStravovani.
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(94, 2080, 2080, 0)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Typ dokladu Výdejky neregistrovných položek zásob
        ''' </summary>
        Public ReadOnly Property TypDokladuProPrebytekPriVydeji() As ParamObj(Of Integer)
            Get
                ' The summary here matches TypDokladuProMankoPriVydeji, but the arguments differ,
                ' 95 and 2081 against 94 and 2080.
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(95, 2081, 2081, 0)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Typ dokladu pro Výdejku prodaných jídel - Příjemku přebytků výroby
        ''' </summary>
        Public ReadOnly Property TypDokladuProVydejkuProdanychJidel() As ParamObj(Of Integer)
            Get
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(96, 2082, 2082, 0)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Typ dokladu pro "Výdej" z menu
        ''' </summary>
        Public ReadOnly Property TypDokladuProVydejDoMenu() As ParamObj(Of Integer)
            Get
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(97, 2090, 2090, 0)
                Return par
            End Get
        End Property

        ''' <summary>
        ''' Typ dokladu pro "Příjemku z Menu"
        ''' </summary>
        Public ReadOnly Property TypDokladuProPrijemkuZMenu() As ParamObj(Of Integer)
            Get
                Static par As ParamObj(Of Integer) = New ParamObj(Of Integer)(98, 2091, 2091, 0)
                Return par
            End Get
        End Property


    End Class
#End Region

End Class
