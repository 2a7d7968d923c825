' Gives one shared instance of the nested ModulJadro class, reached only through DejJadro, which
' exposes a fixed set of typed ParamObj objects. Each read-only property builds its ParamObj on
' first access from a distinct first number and fixed constructor arguments, then keeps it.
' Callers get the same object per property on every later read.
Imports System.Data.SqlTypes

Partial Public Class clsParametr
    Inherits cz.solrovan.common.DataRowBasedObject

    Partial Public Class ModulJadro
        Inherits cz.solrovan.common.clsViewModelBase
        ''' <summary>
        ''' Holds the single ModulJadro instance. It stays Nothing until the first call to DejJadro.
        ''' </summary>
        Private Shared mJadro As clsParametr.ModulJadro

        ''' <summary>
        ''' The private constructor blocks creation from outside the class, so DejJadro is the only
        ''' way to get an instance.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates the instance on the first call and returns that same instance on every later
        ''' call.
        ''' </summary>
        Public Shared Function DejJadro() As clsParametr.ModulJadro
            If mJadro Is Nothing Then
                mJadro = New clsParametr.ModulJadro
            End If
            Return mJadro
        End Function

        Public ReadOnly Property RadaObjednavek As ParamObj(Of String)
            Get
                ' A Static local is created on the first Get for this instance and then kept.
                ' Because DejJadro hands out one instance, each property effectively has one
                ' ParamObj, and anything stored in it persists between reads.
                Static m As New ParamObj(Of String)(2, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property AdresaWebu As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(4, 1470, 1470, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property AdresaWebuTest As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(5, 1470, 1470, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property VychoziStat As ParamObj(Of clsStat)
            Get
                ' Unlike the String properties, which pass "", this one passes Nothing as its last
                ' argument for the clsStat type.
                Static m As New ParamObj(Of clsStat)(9, 859, 859, Nothing)
                Return m
            End Get
        End Property
        Public ReadOnly Property Mena As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(10, 3956, 3956, "Kč")
                Return m
            End Get
        End Property
        Public ReadOnly Property PocetMistZaokrouhleni As ParamObj(Of Integer)
            Get
                Static m As New ParamObj(Of Integer)(11, 3958, 3958, 0)
                Return m
            End Get
        End Property
        Public ReadOnly Property PosledniPrepocetAgregaci As ParamObj(Of Date)
            Get
                ' DateTime.Parse reads this text using the current culture. Day and month are both
                ' 1, so the day/month order of the culture does not change the parsed value.
                Static m As New ParamObj(Of Date)(41, 4057, 0, DateTime.Parse("1.1.2011 0:00:00"))
                Return m
            End Get
        End Property

        ''' <summary>
        ''' This property and the seven after it use consecutive first numbers and otherwise share
        ''' the same arguments (0, 0, "").
        ''' </summary>
        Public ReadOnly Property NazevProvozovatele As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(43, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property UliceProvozovatele As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(44, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property ObecProvozovatele As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(45, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property PSCProvozovatele As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(46, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property ICProvozovatele As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(47, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property DICProvozovatele As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(48, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property TelProvozovatele As ParamObj(Of String)
            Get
                Static m As New ParamObj(Of String)(49, 0, 0, "")
                Return m
            End Get
        End Property
        Public ReadOnly Property UcetProvozovatele As ParamObj(Of String)
            Get
                ' This is the last property in the consecutive run that starts at
                ' NazevProvozovatele.
                Static m As New ParamObj(Of String)(50, 0, 0, "")
                Return m
            End Get
        End Property

    End Class
End Class
