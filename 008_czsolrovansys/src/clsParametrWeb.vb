' Exposes ModulWeb as a single lazily created instance with six ParamObj settings: five Boolean
' and one Date. DejWeb creates the object on its first call and returns it afterwards. Each
' property builds its ParamObj once in a Static local and returns that same object on every read.
Imports System.Windows
Imports System.Data.SqlClient
Imports cz.solrovan.common

Partial Public Class clsParametr
    Inherits DataRowBasedObject

    Partial Public Class ModulWeb
        Inherits clsViewModelBase

        Private Shared mWeb As ModulWeb
        ''' <summary>
        ''' Even with no body, this constructor still calls the parameterless base constructor
        ''' implicitly, like the other modules' explicit MyBase.New.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function DejWeb() As ModulWeb
            If mWeb Is Nothing Then
                mWeb = New ModulWeb
            End If

            Return mWeb
        End Function

        Public ReadOnly Property PovolitRezervace As ParamObj(Of Boolean)
            Get
                Static aParam As New ParamObj(Of Boolean)(15, 1252, 1252, False)
                Return aParam
            End Get
        End Property
        Public ReadOnly Property PouzeAktualUbyt As ParamObj(Of Boolean)
            Get
                Static aParam As New ParamObj(Of Boolean)(16, 1409, 1409, False)
                Return aParam
            End Get
        End Property
        Public ReadOnly Property PouzeAktualUbytKeDni As ParamObj(Of Boolean)
            Get
                ' This property and the Date one below pass the same second and third numbers to
                ' ParamObj. They differ in the first argument and the value type.
                Static aParam As New ParamObj(Of Boolean)(17, 3973, 3973, False)
                Return aParam
            End Get
        End Property
        Public ReadOnly Property PouzeAktualUbytKeDniDatum As ParamObj(Of Date)
            Get
                ' Date.Parse reads this default using the current culture's format rules, so the
                ' resulting value depends on the machine's regional settings.
                Static aParam As New ParamObj(Of Date)(18, 3973, 3973, Date.Parse("1.1.2012 0:00:00"))
                Return aParam
            End Get
        End Property
        Public ReadOnly Property PouzeNaSvujPokoj As ParamObj(Of Boolean)
            Get
                Static aParam As New ParamObj(Of Boolean)(19, 1410, 1410, False)
                Return aParam
            End Get
        End Property
        Public ReadOnly Property PodminitRezervaciKauci As ParamObj(Of Boolean)
            Get
                Static aParam As New ParamObj(Of Boolean)(21, 3998, 3998, False)
                Return aParam
            End Get
        End Property
    End Class

End Class
