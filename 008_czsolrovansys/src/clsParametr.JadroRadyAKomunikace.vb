' Nests, inside the partial clsParametr, a view-model class whose read-only properties each hand
' out one ParamObj typed to the value it carries: String, Integer, Boolean, Date, Decimal, clsStat
' or clsMena. Each getter builds its ParamObj in a Static local the first time it is read and
' returns that same object on every later read, so all callers using one ModulJadro share whatever
' state that object holds. A Static local in an instance member is kept per instance, so two
' ModulJadro objects get separate ParamObj objects. Every construction passes three integers and
' then a value of the property's own type. The first integer is different for every property here.
Partial Public Class clsParametr
    Inherits cz.solrovan.common.DataRowBasedObject

#Region "VnitÅní tÅÃda ModulJadro"
    Partial Public Class ModulJadro
        Inherits cz.solrovan.common.clsViewModelBase

        ''' <summary>
        ''' Sets the pattern every getter below follows: read-only, no setter, no arguments, no
        ''' branching.
        ''' </summary>
        Public ReadOnly Property BankaProvozovatele() As ParamObj(Of String)
            Get
                ' VB runs a Static initializer once per ModulJadro instance and guards it against
                ' concurrent first calls. Two threads reading this property together still end up
                ' with one shared object.
                Static p As New ParamObj(Of String)(51, 0, 0, "")
                ' Returns the cached reference rather than a copy, so a caller that changes the
                ' object's state changes it for every later reader of this property.
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaDanovyDoklad() As ParamObj(Of String)
            Get
                ' The trailing string is the same as the one RadaVratka passes. The two properties
                ' still build separate objects with different first arguments (52 versus 54).
                Static p As New ParamObj(Of String)(52, 0, 0, "80%YY%######")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaFaktura() As ParamObj(Of String)
            Get
                ' The only pattern string in this group that has no counterpart elsewhere among
                ' these properties.
                Static p As New ParamObj(Of String)(53, 0, 0, "48%KS%%Y%#####")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaVratka() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(54, 0, 0, "80%YY%######")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaDokladONabiti() As ParamObj(Of String)
            Get
                ' Passes the same trailing string as RadaDokladOVybiti, but with first argument 55
                ' instead of 59, so the objects stay distinct.
                Static p As New ParamObj(Of String)(55, 0, 0, "%SV%%YY%#####")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaDanovyDokladNadLimit() As ParamObj(Of String)
            Get
                ' Shares its trailing string with RadaDobropis (first arguments 56 and 60).
                Static p As New ParamObj(Of String)(56, 0, 0, "4801%Y%#####")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaJednoduchyDanovyDoklad() As ParamObj(Of String)
            Get
                ' Like the other series properties from 52 to 60, passes zero for both middle
                ' integers. The first argument runs in sequence through 52–60 across this run of
                ' getters.
                Static p As New ParamObj(Of String)(57, 0, 0, "%YYYY%/%SV%/#####")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaDokladNaPrijatouPlatbu() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(58, 0, 0, "4301%Y%1####")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaDokladOVybiti() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(59, 0, 0, "%SV%%YY%#####")
                Return p
            End Get
        End Property
        Public ReadOnly Property RadaDobropis() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(60, 0, 0, "4801%Y%#####")
                Return p
            End Get
        End Property
        Public ReadOnly Property Jazyk() As ParamObj(Of String)
            Get
                ' A two-letter string as the trailing value. Here Jazyk ends the consecutive block
                ' of first arguments that begins at 51.
                Static p As New ParamObj(Of String)(61, 0, 0, "CZ")
                Return p
            End Get
        End Property
        Public ReadOnly Property SMTPserver() As ParamObj(Of String)
            Get
                ' Opens the SMTP group. Its middle integers (394) sit next to those of
                ' SMTPServerLogin (395) and SMTPServerHeslo (396), even though the first arguments
                ' (78, 173, 174) are not adjacent.
                Static p As New ParamObj(Of String)(78, 394, 394, "")
                Return p
            End Get
        End Property
        Public ReadOnly Property SMTPport() As ParamObj(Of Integer)
            Get
                ' An Integer-typed ParamObj. The trailing value 25 is an Integer literal matching
                ' the type argument.
                Static p As New ParamObj(Of Integer)(79, 4421, 4421, 25)
                Return p
            End Get
        End Property
        Public ReadOnly Property ZkratkaProvozovatele() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(80, 0, 0, "")
                Return p
            End Get
        End Property
        ''' <summary>
        ''' SystÃ©m pouÅ¾Ã­vÃ¡ ÃºÄtenkovÃ© tiskÃ¡rny?
        ''' </summary>
        Public ReadOnly Property PouzivatUctenkoveTiskarny() As ParamObj(Of Boolean)
            Get
                ' One of only two properties here whose second and third integers differ (4678 and
                ' 0); the other is SmenarnaRadaDokladu. Anyone matching on these integers must
                ' treat the two separately.
                Static p As New ParamObj(Of Boolean)(90, 4678, 0, False)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' ÄeskÃ¡ republika
        ''' </summary>
        Public ReadOnly Property CeskaRepublika() As ParamObj(Of clsStat)
            Get
                ' A reference type with Nothing as the trailing value. Code reading this object
                ' must cope with a null clsStat until something else supplies one.
                Static p As New ParamObj(Of clsStat)(128, 4934, 4934, Nothing)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' slovenskÃ¡ republika
        ''' </summary>
        Public ReadOnly Property SlovenskaRepublika() As ParamObj(Of clsStat)
            Get
                ' Same shape as CeskaRepublika, with the next first argument (129) and middle
                ' integers (4935).
                Static p As New ParamObj(Of clsStat)(129, 4935, 4935, Nothing)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' OznaÄovat splatnÃ© pohledÃ¡vky
        ''' </summary>
        Public ReadOnly Property OznacitSplatnePohledavky() As ParamObj(Of Boolean)
            Get
                ' This and OznacitNesplatnePohledavky use consecutive numbers in both positions
                ' (162/5191 and 163/5192).
                Static p As New ParamObj(Of Boolean)(162, 5191, 5191, False)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' OznaÄovat nesplatnÃ© pohledÃ¡vky
        ''' </summary>
        Public ReadOnly Property OznacitNesplatnePohledavky() As ParamObj(Of Boolean)
            Get
                Static p As New ParamObj(Of Boolean)(163, 5192, 5192, False)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' SMS BÅÃ¡na
        ''' </summary>
        Public ReadOnly Property SMSBrana() As ParamObj(Of String)
            Get
                ' Opens the SMS group. Its middle integers (1821) are unrelated to those of the
                ' following SMS properties (5217, 5218).
                Static p As New ParamObj(Of String)(170, 1821, 1821, "")
                Return p
            End Get
        End Property
        Public ReadOnly Property SMSBranaLogin() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(171, 5217, 5217, "")
                Return p
            End Get
        End Property
        Public ReadOnly Property SMSBranaHeslo() As ParamObj(Of String)
            Get
                ' A String with an empty trailing value. Nothing here checks or transforms it.
                Static p As New ParamObj(Of String)(172, 5218, 5218, "")
                Return p
            End Get
        End Property
        ''' <summary>
        ''' SMTP Server Login
        ''' </summary>
        Public ReadOnly Property SMTPServerLogin() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(173, 395, 395, "")
                Return p
            End Get
        End Property
        ''' <summary>
        ''' SMTP Server Heslo
        ''' </summary>
        Public ReadOnly Property SMTPServerHeslo() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(174, 396, 396, "")
                Return p
            End Get
        End Property
        ''' <summary>
        ''' SMS prefix
        ''' </summary>
        Public ReadOnly Property SMSPrefix() As ParamObj(Of String)
            Get
                ' The trailing string is a non-empty literal, unlike the other SMS strings, which
                ' pass an empty string except for SMSPovolenePrefixy.
                Static p As New ParamObj(Of String)(175, 2806, 2806, "+420")
                Return p
            End Get
        End Property
        ''' <summary>
        ''' SMS povolenÃ© prefixy
        ''' </summary>
        Public ReadOnly Property SMSPovolenePrefixy() As ParamObj(Of String)
            Get
                ' A single-character literal is passed as the trailing value. No code in this
                ' class interprets it.
                Static p As New ParamObj(Of String)(176, 2808, 2808, "*")
                Return p
            End Get
        End Property
        ''' <summary>
        ''' PovolenÃ­ doruÄenek
        ''' </summary>
        Public ReadOnly Property SMSDorucenkyPovoleni() As ParamObj(Of Boolean)
            Get
                ' Numbered 177/5219, between the login/password pair and SMSDorucenkyAdresa
                ' (178/5220).
                Static p As New ParamObj(Of Boolean)(177, 5219, 5219, False)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' Adresa pro vytvÃ¡Åenou SMS doruÄenku
        ''' </summary>
        Public ReadOnly Property SMSDorucenkyAdresa() As ParamObj(Of String)
            Get
                Static p As New ParamObj(Of String)(178, 5220, 5220, "")
                Return p
            End Get
        End Property
        Public ReadOnly Property ZkontrolovatDokladPredDatem() As ParamObj(Of Date)
            Get
                ' A VB date literal is always read as month/day/year, whatever the current
                ' culture, so this value does not change with regional settings.
                Static p As New ParamObj(Of Date)(182, 5236, 5236, #1/1/2014#)
                Return p
            End Get
        End Property

        ''' <summary>
        ''' PouÅ¾Ã­vat ÄÃ­sla ÄipÅ¯ dekadicky v hlÃ¡Å¡enÃ­ch.
        ''' </summary>
        Public ReadOnly Property CislaCipuDekadicky() As ParamObj(Of Boolean)
            Get
                ' Has zero middle integers even though it falls among properties that carry
                ' non-zero ones.
                Static p As New ParamObj(Of Boolean)(186, 0, 0, False)
                Return p
            End Get
        End Property

        ''' <summary>
        ''' PouÅ¾Ã­vat druh podnikatele - smÄnÃ¡rna
        ''' </summary>
        Public ReadOnly Property PouzivatSmenarnu() As ParamObj(Of Boolean)
            Get
                Static p As New ParamObj(Of Boolean)(193, 5340, 5340, False)
                Return p
            End Get
        End Property

        ''' <summary>
        ''' VÃ½chozÃ­ zdroj synchronizace Konta a Litosti
        ''' </summary>
        Public ReadOnly Property VychoziZdrojSynchronizaceKL() As ParamObj(Of Integer)
            Get
                ' An Integer with 0 as the trailing value.
                Static p As New ParamObj(Of Integer)(195, 5374, 5374, 0)
                Return p
            End Get
        End Property
        Public ReadOnly Property SmenarnaMarzeNakup() As ParamObj(Of Decimal)
            Get
                ' The D suffix makes the literal a Decimal, matching the type argument without an
                ' implicit conversion.
                Static p As New ParamObj(Of Decimal)(203, 5384, 5384, 0D)
                Return p
            End Get
        End Property
        Public ReadOnly Property SmenarnaMarzeProdej() As ParamObj(Of Decimal)
            Get
                ' Paired with SmenarnaMarzeNakup: consecutive first arguments (203, 204) and
                ' middle integers (5384, 5385).
                Static p As New ParamObj(Of Decimal)(204, 5385, 5385, 0D)
                Return p
            End Get
        End Property
        Public ReadOnly Property VychoziMena() As ParamObj(Of clsMena)
            Get
                ' Like the clsStat properties, starts with Nothing. Readers must handle a null
                ' clsMena.
                Static p As New ParamObj(Of clsMena)(205, 5391, 5391, Nothing)
                Return p
            End Get
        End Property
        Public ReadOnly Property SmenarnaVNabijecimDlgu() As ParamObj(Of Boolean)
            Get
                Static p As New ParamObj(Of Boolean)(213, 5419, 5419, False)
                Return p
            End Get
        End Property
        Public ReadOnly Property PredvyplnovatOdvodTrzby() As ParamObj(Of Boolean)
            Get
                Static p As New ParamObj(Of Boolean)(215, 5426, 5426, False)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' Rada cÃ­sel danovych dokladu odvodu denni trzby
        ''' </summary>
        Public ReadOnly Property SmenarnaRadaDokladu() As ParamObj(Of String)
            Get
                ' Second and third integers differ (4142 and 0), as in PouzivatUctenkoveTiskarny.
                ' It is the only series pattern here with a non-zero middle value.
                Static p As New ParamObj(Of String)(222, 4142, 0, "%YYYY%#####")
                Return p
            End Get
        End Property
        Public ReadOnly Property IntervalNacitaniZmen() As ParamObj(Of Integer)
            Get
                ' The trailing Integer 10000 is passed as given. This class applies no unit or
                ' range check to it.
                Static p As New ParamObj(Of Integer)(224, 0, 0, 10000)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' Pro kterÃ½ datum se naÄÃ­tÃ¡ kurzovnÃ­ lÃ­stek ve SmÄnÃ¡rnÄ
        ''' </summary>
        Public ReadOnly Property KurzovniListekZ() As ParamObj(Of Date)
            Get
                ' This and the two Date properties at the end of the class pass the same date
                ' literal with zero middle integers, each with its own first argument (225, 227,
                ' 228).
                Static p As New ParamObj(Of Date)(225, 0, 0, #1/1/2000#)
                Return p
            End Get
        End Property
        ''' <summary>
        ''' Pozastavit update
        ''' </summary>
        Public ReadOnly Property PozastavitUpdate() As ParamObj(Of Boolean)
            Get
                ' A Boolean numbered 226 that falls between two Date properties. It passes zero
                ' middle integers like its neighbours.
                Static p As New ParamObj(Of Boolean)(226, 0, 0, False)
                Return p
            End Get
        End Property

        ''' <summary>
        ''' MinimÃ¡lnÃ­ verze programu, aÅ¾ od kterÃ© verze mÅ¯Å¾e klientskÃ¡ aplikace do systÃ©mu.
        ''' </summary>
        Public ReadOnly Property MinimalniVerze() As ParamObj(Of Date)
            Get
                ' Declared as Date rather than a version string, so comparisons against it would
                ' be date comparisons.
                Static p As New ParamObj(Of Date)(227, 0, 0, #1/1/2000#)
                Return p
            End Get
        End Property
        Public ReadOnly Property OdstaveniISKAMu() As ParamObj(Of Date)
            Get
                ' The last property, with the highest first argument (228). Its construction is
                ' identical to MinimalniVerze apart from that number.
                Static p As New ParamObj(Of Date)(228, 0, 0, #1/1/2000#)
                Return p
            End Get
        End Property
    End Class
#End Region
End Class
