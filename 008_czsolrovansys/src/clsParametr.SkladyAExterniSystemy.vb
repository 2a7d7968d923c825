Option Strict On

Partial Public Class clsParametr
    Inherits cz.solrovan.common.DataRowBasedObject

    Partial Public Class ModulSklady
        Inherits cz.solrovan.common.clsViewModelBase

        Public ReadOnly Property TypDokladuProPreuctovaniSurovin As ParamObj(Of Integer)
            Get
                ' Static local: the ParamObj is created on the first read of this property and
                ' returned on every later read. It is kept per ModulSklady instance, so callers
                ' sharing one instance share one parameter object. The other properties in this
                ' file follow the same pattern.
                Static sngleton As New ParamObj(Of Integer)(99, 2420, 2420, 0)
                Return sngleton
            End Get
        End Property


        Public ReadOnly Property TypDokladuProProdejZbozi As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(121, 2421, 2421, 0)
                Return sngleton
            End Get
        End Property
        Public ReadOnly Property TypDokladuProMankoZInventury As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(122, 1816, 1816, 0)
                Return sngleton
            End Get
        End Property
        Public ReadOnly Property TypDokladuProPrebytekZInventury As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(123, 1817, 1817, 0)
                Return sngleton
            End Get
        End Property
        Public ReadOnly Property TypDokladuProVydejDoVyroby As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(124, 1962, 1962, 0)
                Return sngleton
            End Get
        End Property
        Public ReadOnly Property TypDokladuProPrijemZVyroby As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(125, 1963, 1963, 0)
                Return sngleton
            End Get
        End Property
        Public ReadOnly Property TypDokladuProPrevodDoMeziskladu As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(126, 1964, 1964, 0)
                Return sngleton
            End Get
        End Property
        Public ReadOnly Property VychoziJednotkaProProdukt As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(144, 5010, 5010, 0)
                Return sngleton
            End Get
        End Property

        Public ReadOnly Property VychoziKategorieImport As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(145, 5012, 5012, 0)
                Return sngleton
            End Get
        End Property
    End Class


    Public Class ModulExtQuamelix
        Inherits cz.solrovan.common.clsViewModelBase

        Private Shared mExtQuamelix As ModulExtQuamelix
        ''' <summary>
        ''' The private constructor stops outside code from creating instances, so DejExtQuamelix is
        ''' the way to get one.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function DejExtQuamelix() As ModulExtQuamelix
            ' The instance is created on the first call, and later calls return the same object.
            If mExtQuamelix Is Nothing Then mExtQuamelix = New ModulExtQuamelix
            Return mExtQuamelix
        End Function


    End Class

    ''' <summary>
    ''' Nastaveni napojeni na systemovy ISIC 
    ''' </summary>
    Public Class ModulExportDoES
        Inherits cz.solrovan.common.clsViewModelBase

        Private Shared mExportDoES As ModulExportDoES
        Private Sub New()
        End Sub

        Public Shared Function DejExportDoES() As ModulExportDoES
            ' Because property statics are kept per instance, returning one shared object means
            ' every caller reads the same Exporter parameter object.
            If mExportDoES Is Nothing Then mExportDoES = New ModulExportDoES
            Return mExportDoES
        End Function

        ''' <summary>
        ''' Typ exportu, ktery je v ISICU nasazeny pro export do ES 
        ''' </summary>
        Public ReadOnly Property Exporter As ParamObj(Of String)
            Get
                Static sngleton As New ParamObj(Of String)(151, 5087, Nothing, "clsIFIS_PELVEZA")
                Return sngleton
            End Get
        End Property
    End Class

    Public Class ModulMinoNo
        Inherits cz.solrovan.common.clsViewModelBase

        Private Shared mMinoNo As ModulMinoNo
        ''' <summary>
        ''' The private constructor keeps construction inside the class, so callers go through
        ''' DejMinoNo.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function DejMinoNo() As ModulMinoNo
            If mMinoNo Is Nothing Then mMinoNo = New ModulMinoNo
            Return mMinoNo
        End Function

        ''' <summary>
        ''' Parametr pouzivany v ISICKO64 na nastaveni oznaceni dokladu v modulu Pohledavky jako "Faktura za pobyt"
        ''' Pokud existuje doklad, jehoz datum splatnosti je mensi nez nastavene datum, oznaci se dokument jako "Faktura za pobyt"
        ''' Pokud je tento parametr roveny 1.1.2000 0:00:00, nebudou zadne faktury, splatne do toho data oznacovany jako "Faktura za pobyt" a nebudou se ani kazdy den prepocitavat.
        ''' </summary>
        Public ReadOnly Property PevnaSplatnostPohledavek As ParamObj(Of Date)
            Get
                ' Day and month are both 1, so the parsed date is 1 January 2000 whichever
                ' day/month order the current culture uses. The summary names this value as the
                ' one that turns off "Faktura za pobyt" marking and the daily recalculation. It is
                ' parsed once, when the static is first initialised.
                Static sngleton As New ParamObj(Of Date)(156, 5119, Nothing, Date.Parse("1.1.2000 0:00:00"))
                Return sngleton
            End Get
        End Property

        Public ReadOnly Property PevnaSplatnostRezKauci As ParamObj(Of Date)
            Get
                ' This uses the same date as PevnaSplatnostPohledavek but is a separate static
                ' object, so changing one parameter leaves the other untouched.
                Static sngleton As New ParamObj(Of Date)(157, 5120, Nothing, Date.Parse("1.1.2000 0:00:00"))
                Return sngleton
            End Get
        End Property
    End Class


    Public Class ModulExtNORRONEX
        Inherits cz.solrovan.common.clsViewModelBase

        Private Shared mExtNORRONEX As ModulExtNORRONEX
        Private Sub New()
        End Sub

        Public Shared Function DejExtNORRONEX() As ModulExtNORRONEX
            If mExtNORRONEX Is Nothing Then mExtNORRONEX = New ModulExtNORRONEX
            Return mExtNORRONEX
        End Function


    End Class

    Public Class ModulExtGoPay
        Inherits cz.solrovan.common.clsViewModelBase

        Private Shared mExtGoPay As ModulExtGoPay
        Private Sub New()
        End Sub

        Public Shared Function DejExtGoPay() As ModulExtGoPay
            ' Only one ModulExtGoPay exists through this call, so all GoPay settings below are
            ' read through the same set of parameter objects.
            If mExtGoPay Is Nothing Then mExtGoPay = New ModulExtGoPay
            Return mExtGoPay
        End Function

        ''' <summary>
        ''' Hodnota POS_SECURE_KEY, do ktere HelpDesk zada konstantu dohodnutou s projektem GoPay. 
        ''' </summary>
        Public ReadOnly Property SecureKey As ParamObj(Of String)
            Get
                Static sngleton As New ParamObj(Of String)(196, 5378, 5378, "")
                Return sngleton
            End Get
        End Property

        ''' <summary>
        ''' Popisy platebnich metod (oddelene carkami). Zde se zada stejny popis, ktery do systemu GoPay zada HelpDesk.
        ''' </summary>
        Public ReadOnly Property PlatebniMetody As ParamObj(Of String)
            Get
                Static sngleton As New ParamObj(Of String)(197, 5379, 5379, "")
                Return sngleton
            End Get
        End Property

        ''' <summary>
        ''' Vychozi platebni metoda. Zde se zada stejny popis, ktery do systemu GoPay zada HelpDesk. V jedne jediné věci je nutno se v Icsicu shodnout. Kvuli rucnímu zadávání transakcí (pokladna) na jakou platební metodu se hned naúčtuje transakce. Ostatní transakce, kde je zvolený způsob platby GoPay využívají parametr PlatebníMetoda (dle konfiguraci generika)
        ''' </summary>
        Public ReadOnly Property VychoziPlatebniMetoda As ParamObj(Of String)
            Get
                Static sngleton As New ParamObj(Of String)(198, 5380, 5380, "")
                Return sngleton
            End Get
        End Property

        ''' <summary>
        ''' Prideleny klicem projektu GoPay, GoID, ve kterem se zalozi Iscic jako eshop. Tohle ID dostaneme od nich a zada si ho HelpDesk.
        ''' </summary>
        Public ReadOnly Property Goid As ParamObj(Of Long)
            Get
                ' Typed as Long rather than Integer, so a GoID above 2,147,483,647 still fits.
                Static sngleton As New ParamObj(Of Long)(199, 5377, 5377, 0)
                Return sngleton
            End Get
        End Property

        ''' <summary>
        ''' Prepinac, kterym se povoluje platba pres GoPay.
        ''' </summary>
        Public ReadOnly Property PovolitGoPay As ParamObj(Of Boolean)
            Get
                Static sngleton As New ParamObj(Of Boolean)(200, 5381, 5381, False)
                Return sngleton
            End Get
        End Property

        ''' <summary>
        ''' Prepinac, ve kterem se urci, jestli se ma nabiti navysit o poplatek. 0 = vypnuto 1 = zapnuto.
        ''' </summary>
        Public ReadOnly Property NavysitNabitiOPoplatek As ParamObj(Of Boolean)
            Get
                Static sngleton As New ParamObj(Of Boolean)(201, 5383, 5383, False)
                Return sngleton
            End Get
        End Property


        Public ReadOnly Property NavysitNabijeniO As ParamObj(Of Decimal)
            Get
                Static sngleton As New ParamObj(Of Decimal)(202, 2453, 2453, 0D)
                Return sngleton
            End Get
        End Property

        Public ReadOnly Property PohledavkaNavyseni As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(214, 5424, 5424, 0)
                Return sngleton
            End Get
        End Property

    End Class

    Partial Public Class ModulBooking
        Inherits cz.solrovan.common.clsViewModelBase

        Private Shared mBooking As ModulBooking
        Private Sub New()
        End Sub

        Public Shared Function DejBooking() As ModulBooking
            ' ModulBooking is partial, but its constructor is private, so only code in this class
            ' can create an instance. Callers use DejBooking and share the one it returns.
            If mBooking Is Nothing Then mBooking = New ModulBooking
            Return mBooking
        End Function

        ''' <summary>
        ''' Vychozi hotel. Pokud je to nutne, dale se bude delat rozsireni.
        ''' </summary>
        Public ReadOnly Property IDHotel As ParamObj(Of Integer)
            Get
                Static sngleton As New ParamObj(Of Integer)(207, 27, 27, 0)
                Return sngleton
            End Get
        End Property


    End Class

End Class
