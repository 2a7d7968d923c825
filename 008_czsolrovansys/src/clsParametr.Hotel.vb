' Groups the hotel parameters of clsParametr in one shared ModulHotel instance, which callers get
' through DejHotel. Each read-only property builds its ParamObj once, keyed by a Paramsys member,
' and returns that same object on every later read. All code that reads a parameter through the
' shared instance therefore uses one object per parameter. Callers must go through DejHotel
' because the constructor is private.
Imports System.ComponentModel

Partial Public Class clsParametr
    Inherits cz.solrovan.common.DataRowBasedObject

    Partial Public Class ModulHotel
        Inherits cz.solrovan.common.clsViewModelBase

        ''' <summary>
        ''' Holds the single instance. It stays Nothing until the first DejHotel call.
        ''' </summary>
        Private Shared mHotel As ModulHotel

        ''' <summary>
        ''' Private, so instances can only be created by DejHotel inside this class.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function DejHotel() As ModulHotel

            ' The object is created only while mHotel is still Nothing. Every later call skips the
            ' New and returns the object made on the first call.
            If mHotel Is Nothing Then mHotel = New ModulHotel()

            Return mHotel

        End Function

        Public ReadOnly Property HromVyuctMinDelka As ParamObj(Of Integer)
            Get
                ' A Static local in an instance property lives as long as its instance, and its
                ' initializer runs only on the first read. Because there is one instance from
                ' DejHotel, this ParamObj is built once and shared by every reader. The same
                ' pattern holds for each property below.
                Static m As ParamObj(Of Integer) =
                        New ParamObj(Of Integer)(Paramsys.HromVyuctMinDelka,
                                0,
                                0, 20)
                Return m
            End Get
        End Property

        Public ReadOnly Property HromVyuctMod As ParamObj(Of Integer)
            Get
                ' Takes the same four arguments as the other properties: the Paramsys key, two
                ' integers and a final value of the parameter's own type. Here all three values
                ' after the key are zero.
                Static m As ParamObj(Of Integer) =
                        New ParamObj(Of Integer)(Paramsys.HromVyuctMod,
                                0,
                                0, 0)
                Return m
            End Get
        End Property

        Public ReadOnly Property HromVyuctVcetneDriveKoncicich As ParamObj(Of Boolean)
            Get
                Static m As ParamObj(Of Boolean) =
                        New ParamObj(Of Boolean)(Paramsys.HromVyuctVcetneDriveKoncicich,
                                0,
                                0, True)
                Return m
            End Get
        End Property

        Public ReadOnly Property HromVyuctZalohyNaDalsi As ParamObj(Of Boolean)
            Get
                Static m As ParamObj(Of Boolean) =
                        New ParamObj(Of Boolean)(Paramsys.HromVyuctZalohyNaDalsi,
                                0,
                                0, False)
                Return m
            End Get
        End Property

        Public ReadOnly Property VyuctovaniDenVMesici As ParamObj(Of Integer)
            Get
                Static m As ParamObj(Of Integer) =
                        New ParamObj(Of Integer)(Paramsys.VyuctovaniDenVMesici,
                                0,
                                0, 1)
                Return m
            End Get
        End Property

        Public ReadOnly Property VyuctovaniMesic As ParamObj(Of Integer)
            Get
                Static m As ParamObj(Of Integer) =
                        New ParamObj(Of Integer)(Paramsys.VyuctovaniMesic,
                                0,
                                0, 0)
                Return m
            End Get
        End Property

        Public ReadOnly Property SazbaDPHUbytovani As ParamObj(Of String)
            Get
                Static m As ParamObj(Of String) =
                        New ParamObj(Of String)(Paramsys.SazbaDPHUbytovani,
                                0,
                                0, "N")
                Return m
            End Get
        End Property

        Public ReadOnly Property KauceMaxPocetDni As ParamObj(Of Integer)
            Get
                ' This is the only property where the two integers differ, 790 then 0.
                ' KauceProcenta and every property after it pass the same number twice.
                Static m As ParamObj(Of Integer) =
                        New ParamObj(Of Integer)(Paramsys.KauceMaxPocetDni,
                                790,
                                0, 0)
                Return m
            End Get
        End Property

        Public ReadOnly Property KauceProcenta As ParamObj(Of Decimal)
            Get
                Static m As ParamObj(Of Decimal) =
                        New ParamObj(Of Decimal)(Paramsys.KauceProcenta,
                                791,
                                791, 0D)
                Return m
            End Get
        End Property

        Public ReadOnly Property CenaZaKWH As ParamObj(Of Decimal)
            Get
                Static m As ParamObj(Of Decimal) =
                        New ParamObj(Of Decimal)(Paramsys.CenaZaKWH,
                                4550,
                                4550, 0D)
                Return m
            End Get
        End Property

        Public ReadOnly Property TypyOsobPlaticiZaElektrinu As ParamObj(Of String)
            Get
                Static m As ParamObj(Of String) =
                        New ParamObj(Of String)(Paramsys.TypyOsobPlaticiZaElektrinu,
                                4567,
                                4567, "")
                Return m
            End Get
        End Property

        ''' <summary>
        ''' Both electricity properties use Short, as VychoziPoradnikWeb does. Changing the generic
        ''' type changes the type callers receive from the ParamObj.
        ''' </summary>
        Public ReadOnly Property ElektroZaloha As ParamObj(Of Short)
            Get
                Static m As ParamObj(Of Short) =
                        New ParamObj(Of Short)(Paramsys.ElektroZaloha,
                                4551,
                                4551, 0)
                Return m
            End Get
        End Property

        Public ReadOnly Property ElektroDouctovani As ParamObj(Of Short)
            Get
                Static m As ParamObj(Of Short) =
                        New ParamObj(Of Short)(Paramsys.ElektroDouctovani,
                                4552,
                                4552, 0)
                Return m
            End Get
        End Property

        ''' <summary>
        ''' Because of the Static initializer, each ParamObj is created the first time its property
        ''' is read, not when DejHotel creates the instance. Properties that are never read never
        ''' build their object.
        ''' </summary>
        Public ReadOnly Property PouzivatElektromery As ParamObj(Of Boolean)
            Get
                Static m As ParamObj(Of Boolean) =
                        New ParamObj(Of Boolean)(Paramsys.PouzivatElektromery,
                                4687,
                                4687, False)
                Return m
            End Get
        End Property

        ''' <summary>
        ''' Any new parameter added here should keep the same Static-local form, so that repeated
        ''' reads keep returning one shared ParamObj.
        ''' </summary>
        Public ReadOnly Property VychoziPoradnikWeb As ParamObj(Of Short)
            Get
                Static m As ParamObj(Of Short) =
                        New ParamObj(Of Short)(Paramsys.VychoziPoradnikWeb,
                                4763,
                                4763, 0)
                Return m
            End Get
        End Property

    End Class

End Class
