' Exposes the web module's reservation, contract and client-account settings as read-only
' properties of the nested ModulWeb class, each returning a typed ParamObj. Every getter builds
' its ParamObj once in a Static local, so repeated reads on the same ModulWeb object return the
' same instance, while a different ModulWeb object gets its own. Each instance is constructed with
' three integers, then a value of the parameter's own type. The first integer is different for
' every property in this file. No getter reads another, so the properties can be accessed in any
' order.
Imports System.ComponentModel
Imports cz.solrovan.common
Imports cz.solrovan.database


Partial Public Class clsParametr
    Inherits DataRowBasedObject

    Partial Public Class ModulWeb
        Inherits clsViewModelBase

        ''' <summary>
        ''' Detail nabídky termínů, na které může klient nastoupit 
        ''' </summary>
        Public ReadOnly Property PovoleneNastupy As ParamObj(Of RozsahyDat)
            Get
                ' A Static local in an instance getter is initialized only on the first read for
                ' each ModulWeb object, and Visual Basic guards that initialization so that two
                ' concurrent first reads do not build two instances. The arguments are 22, then
                ' 3999 twice, then an empty RozsahyDat. The trailing 1;5;7 note sits beside the
                ' empty string and does not reach the constructor.
                Static instance As New ParamObj(Of RozsahyDat)(
                    22,
                    3999, 3999, New RozsahyDat("") '1;5;7        
                )

                ' The cached object is returned rather than a copy, so any state later changed on
                ' it is seen by every later reader of this property on the same owner.
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Detail nabídky termínů, na které může klient odjet 
        ''' </summary>
        Public ReadOnly Property PovoleneOdjezdy As ParamObj(Of RozsahyDat)
            Get
                ' Same shape as PovoleneNastupy, with the next first number, 23, and 4007 in both
                ' middle positions. Both range properties start from an empty RozsahyDat.
                Static instance As New ParamObj(Of RozsahyDat)(
                    23,
                    4007, 4007, New RozsahyDat("") '1;5;7        
                )

                ' Returns the per-owner instance created above.
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Výchozí typ osoby
        ''' </summary>
        Public ReadOnly Property VychoziTypOsoby As ParamObj(Of Short)
            Get
                ' The literal 0 converts to Short without a cast because it is a constant within
                ' Short's range. The trailing Žák note is only a remark beside that value.
                Static instance As New ParamObj(Of Short)(
                    24,
                    682, 682, 0 'Žák
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Like the other Boolean flags in this file, this one is constructed with False.
        ''' ZobrazitOmezeniOdberu is the only flag given True.
        ''' </summary>
        Public ReadOnly Property PovolitSmlouvuBezUctu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    25,
                     4008, 4008, False
                )

                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Povolení blokování karet klientů na webu.
        ''' </summary>
        Public ReadOnly Property PovolitBlokovaniKaret As ParamObj(Of Boolean)
            Get
                ' Constructed with 26 and 2345 twice. As with most properties here, the two middle
                ' numbers are equal.
                Static instance As New ParamObj(Of Boolean)(
                    26,
                     2345, 2345, False
                )

                Return instance
            End Get
        End Property


        Public ReadOnly Property ZobrazitNahledNaVolnouKapacitu As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 27 and 1447, 1447, False.
                Static instance As New ParamObj(Of Boolean)(
                    27,
                     1447, 1447, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' ZobrazitPrehledUbytovani.
        ''' </summary>
        Public ReadOnly Property ZobrazitPrehledUbytovani As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 28 and 1634 twice.
                Static instance As New ParamObj(Of Boolean)(
                    28,
                     1634, 1634, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Flag constructed with 29 and 4009 twice. Like every property above it, the first number
        ''' is one higher than the previous property's, running from 22 up to 38.
        ''' </summary>
        Public ReadOnly Property ZobrazitKarty As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    29,
                     4009, 4009, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' PovolitZadatCUctu and PovolitMenitCUctu are separate flags with their own instances, so
        ''' enabling one has no effect on the other.
        ''' </summary>
        Public ReadOnly Property PovolitZadatCUctu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    30,
                   4010, 4010, False
                )

                Return instance
            End Get
        End Property


        Public ReadOnly Property PovolitMenitCUctu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    31,
                   4011, 4011, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' A separate flag with its own instance, constructed with 32 and 4012 twice.
        ''' </summary>
        Public ReadOnly Property PovolitMenitCMobilu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    32,
                      4012, 4012, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' PovolitEditaciKorespMail.
        ''' </summary>
        Public ReadOnly Property PovolitEditaciKorespMail As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 33 and 2467 twice.
                Static instance As New ParamObj(Of Boolean)(
                    33,
                   2467, 2467, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Zachovat typ osoby při opakování rezervace.
        ''' </summary>
        Public ReadOnly Property ZachovatTypOsoby As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 34 and 2574 twice.
                Static instance As New ParamObj(Of Boolean)(
                    34,
                   2574, 2574, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Typed as String rather than Boolean and constructed with an empty string, so whatever
        ''' reads it receives text, not a yes/no value.
        ''' </summary>
        Public ReadOnly Property UmoznitRezerPouzeTO As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    35,
                     2992, 2992, ""
                )
                Return instance
            End Get
        End Property


        ''' <summary>
        ''' ZobrazovatProhlaseni.
        ''' </summary>
        Public ReadOnly Property ZobrazovatProhlaseni As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 36 and 2627 twice.
                Static instance As New ParamObj(Of Boolean)(
                    36,
                   2627, 2627, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Umoznit ubytovat jen na cely pokoj.
        ''' </summary>
        Public ReadOnly Property UmoznitUbytNaCelyPokoj As ParamObj(Of String)
            Get
                ' Also typed as String with an empty value, even though its summary reads like a
                ' yes/no option. Treat it as text, in the same way as UmoznitRezerPouzeTO.
                Static instance As New ParamObj(Of String)(
                    37,
                     2561, 2561, ""
                )
                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Povolit editaci rezervace (hromadné akce).
        ''' </summary>
        Public ReadOnly Property PovolitEditaciRezer As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 38 and 1446 twice. After this property, the first numbers
                ' jump to 88.
                Static instance As New ParamObj(Of Boolean)(
                    38,
                   1446, 1446, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' AdresaWebu and AdresaWebuTest are constructed with adjacent first numbers, 88 and 89,
        ''' and each has its own instance, so they are set and read independently.
        ''' </summary>
        Public ReadOnly Property AdresaWebu As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    88,
                     1470, 1470, ""
                )
                Return instance
            End Get
        End Property


        Public ReadOnly Property AdresaWebuTest As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    89,
                     2559, 2559, ""
                )
                Return instance
            End Get
        End Property


        ''' <summary>
        ''' ZobrazitVarovaniNepodepSmlouva.
        ''' </summary>
        Public ReadOnly Property ZobrazitVarovaniNepodepSmlouva As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 91 and 2720 twice.
                Static instance As New ParamObj(Of Boolean)(
                    91,
                   2720, 2720, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Povolit el. podpis.
        ''' </summary>
        Public ReadOnly Property PovolitElPodpis As ParamObj(Of Boolean)
            Get
                ' PovolitElPodpis and PovolitZrusSmlouvy use adjacent numbers on both sides,
                ' 92/4681 and 93/4682.
                Static instance As New ParamObj(Of Boolean)(
                    92,
                   4681, 4681, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Povolit Zrušit smlouvy.
        ''' </summary>
        Public ReadOnly Property PovolitZrusSmlouvy As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    93,
                   4682, 4682, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Povolit Uzavrit smlouvu dluznikum.
        ''' </summary>
        Public ReadOnly Property PovolitUzavritSmlouvuDluznikum As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 101 and 1987 twice.
                Static instance As New ParamObj(Of Boolean)(
                    101,
                   1987, 1987, False
                )

                Return instance
            End Get
        End Property

        ''' <summary>
        ''' The only Decimal parameter in this file. Decimal.Zero keeps the value typed as Decimal
        ''' rather than relying on an Integer literal being converted.
        ''' </summary>
        Public ReadOnly Property VyseRezervacniKauce As ParamObj(Of Decimal)
            Get
                Static instance As New ParamObj(Of Decimal)(
                    102,
                   4699, 4699, Decimal.Zero
                )

                Return instance
            End Get
        End Property

        Public ReadOnly Property OverovaciSkript As ParamObj(Of String)
            Get
                ' Script text, constructed with an empty string and 4744 twice.
                Static instance As New ParamObj(Of String)(
                    105,
                     4744, 4744, ""
                )
                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Šablona pro dopisy
        ''' </summary>
        Public ReadOnly Property Sablona As ParamObj(Of clsDopisSablona)
            Get
                ' The value passed is Nothing. Only the two clsDopisSablona properties pass
                ' Nothing, so code reading either template must cope with a missing value.
                Static instance As New ParamObj(Of clsDopisSablona)(
                   106,
                  556, 556, Nothing
                )

                Return instance
            End Get
        End Property
        ''' <summary>
        ''' Šablona pro anglické dopisy
        ''' </summary>
        Public ReadOnly Property SablonaAnglicky As ParamObj(Of clsDopisSablona)
            Get
                ' The English-template counterpart of Sablona, with its own instance, constructed
                ' with 107 and 2948 twice.
                Static instance As New ParamObj(Of clsDopisSablona)(
                   107,
                  2948, 2948, Nothing
                )

                Return instance
            End Get
        End Property

        ''' <summary>
        ''' Script text, constructed with an empty string and 4746, which is two above
        ''' OverovaciSkript's 4744.
        ''' </summary>
        Public ReadOnly Property SkriptOdhlaseni As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    108,
                     4746, 4746, ""
                )
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' ZobrazovatSmlouvy.
        ''' </summary>
        Public ReadOnly Property ZobrazovatSmlouvy As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 120 and 4842 twice.
                Static instance As New ParamObj(Of Boolean)(
                    120,
                   4842, 4842, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Povolit zobrazení objednávky jídel
        ''' </summary>
        Public ReadOnly Property ZobrazitObjednavkyJidel As ParamObj(Of Boolean)
            Get
                ' Flag constructed with 127 and 4870 twice.
                Static instance As New ParamObj(Of Boolean)(
                    127,
                   4870, 4870, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' PovolitAltPrihlaseni and AltPrihlaseniFiltr use adjacent numbers, 146/5026 and 147/5027.
        ''' The flag and its String filter are held in separate instances.
        ''' </summary>
        Public ReadOnly Property PovolitAltPrihlaseni As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    146,
                   5026, 5026, False
                )

                Return instance
            End Get
        End Property

        Public ReadOnly Property AltPrihlaseniFiltr As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    147,
                      5027, 5027, ""
                )
                Return instance
            End Get
        End Property


        ''' <summary>
        ''' The only Boolean parameter constructed with True rather than False.
        ''' </summary>
        Public ReadOnly Property ZobrazitOmezeniOdberu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    148,
                   5054, 5054, True
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' Flag constructed with 181 and 5230 twice.
        ''' </summary>
        Public ReadOnly Property PovolitRegistraciKlientu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    181,
                   5230, 5230, False
                )

                Return instance
            End Get
        End Property


        ''' <summary>
        ''' A separate Boolean flag from the Decimal VyseRezervacniKauce, constructed with 185 and
        ''' 5262 twice.
        ''' </summary>
        Public ReadOnly Property PredepisovatRezerKauciNaWebu As ParamObj(Of Boolean)
            Get
                Static instance As New ParamObj(Of Boolean)(
                    185,
                   5262, 5262, False
                )

                Return instance
            End Get
        End Property

        ''' <summary>
        ''' String constructed with an empty value, 190 and 5328 twice.
        ''' </summary>
        Public ReadOnly Property EmailOdesilateleHesla As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    190,
                     5328, 5328, ""
                )
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' LinkPodminkyRegistrace and LinkPodminkyRegistraceEN use adjacent numbers, 191/5332 and
        ''' 192/5333, and both start as empty strings.
        ''' </summary>
        Public ReadOnly Property LinkPodminkyRegistrace As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    191,
                     5332, 5332, ""
                )
                Return instance
            End Get
        End Property

        Public ReadOnly Property LinkPodminkyRegistraceEN As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    192,
                     5333, 5333, ""
                )
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' The first of several properties whose two middle numbers are both 0. Here the Integer
        ''' value is also 0, so all three trailing arguments are zero.
        ''' </summary>
        Public ReadOnly Property MinimalniDelkaUbytovani As ParamObj(Of Integer)
            Get
                Static instance As New ParamObj(Of Integer)(
                    206,
                     0, 0, 0
                )
                Return instance
            End Get
        End Property

        Public ReadOnly Property VychoziDatumNastupu As ParamObj(Of Date)
            Get
                ' One of only two properties whose middle numbers differ, 3846 and 0. Date.Parse
                ' runs only once, when the Static instance is first built for a ModulWeb object,
                ' not on every read.
                Static instance As New ParamObj(Of Date)(
                    209,
                     3846, 0, Date.Parse("1.1.2000 0:00:00")
                )
                Return instance
            End Get
        End Property

        Public ReadOnly Property VychoziDatumOdjezdu As ParamObj(Of Date)
            Get
                ' Mirrors VychoziDatumNastupu, with 3914 and 0 and the same parsed date value.
                Static instance As New ParamObj(Of Date)(
                    210,
                     3914, 0, Date.Parse("1.1.2000 0:00:00")
                )
                Return instance
            End Get
        End Property

        ''' <summary>
        ''' TechnickyKontakt and ProvozniKontakt, at 219 and 220, both pass 0, 0 and an empty
        ''' string. Each still gets its own instance.
        ''' </summary>
        Public ReadOnly Property TechnickyKontakt As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    219,
                     0, 0, ""
                )
                Return instance
            End Get
        End Property

        Public ReadOnly Property ProvozniKontakt As ParamObj(Of String)
            Get
                Static instance As New ParamObj(Of String)(
                    220,
                     0, 0, ""
                )
                Return instance
            End Get
        End Property


        Public ReadOnly Property SmlouvyProRezervaceOd As ParamObj(Of Date)
            Get
                ' Constructed with 223, then 0, 0, and the same parsed date as the two
                ' default-date properties. It is the last and highest-numbered parameter in the
                ' class.
                Static instance As New ParamObj(Of Date)(
                     223,
                     0, 0, Date.Parse("1.1.2000 0:00:00")
                )

                Return instance
            End Get
        End Property

    End Class
End Class
