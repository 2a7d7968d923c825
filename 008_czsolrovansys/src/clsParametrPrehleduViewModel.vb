Imports cz.solrovan.common

''' <summary>
''' Hodnota jednoho parametru přehledu pro jeden výsledek přehledu. Hodnota se drží jako text
''' (stejně jako v URL přehledu); typové pohledy na ni jdou přes sdílené metody ParametrPrehledu.
''' </summary>
Public Class clsParametrPrehleduViewModel
    Inherits clsViewModelBase

    ''' <summary>
    ''' The parameter definition is fixed for the life of this object. Every typed property passes
    ''' it to the shared ParametrPrehledu helpers together with the text.
    ''' </summary>
    Private ReadOnly mParametrPrehledu As ParametrPrehledu
    ''' <summary>
    ''' The single stored value. All five typed properties read and write only this text, so it is
    ''' their one source of truth.
    ''' </summary>
    Private mHodnota As String

    Public Sub New(ByVal Parametr As ParametrPrehledu)
        mParametrPrehledu = Parametr
        ' A new result starts with the parameter's default text, before any binding sets a value.
        mHodnota = Parametr.VychoziHodnota
    End Sub

    Public ReadOnly Property ParametrPrehledu As ParametrPrehledu
        Get
            Return mParametrPrehledu
        End Get
    End Property

    Public Property Hodnota As String
        Get
            Return mHodnota
        End Get
        Set(value As String)
            ' Equal text leaves early, so assigning the same value again raises no notification
            ' for Hodnota or for the typed views.
            If mHodnota = value Then Exit Property
            mHodnota = value
            OnPropertyChanged("Hodnota")
        End Set
    End Property

    Public Property HodnotaDatumZacatek As Date
        Get
            Return ParametrPrehledu.DejZacatekDatumu(mParametrPrehledu, mHodnota)
        End Get
        Set(value As Date)
            ' The setter hands the current text in h to NastavDatumZacatek and stores whatever h
            ' holds afterwards through Hodnota, so the equality check and notifications apply. The
            ' other typed setters follow the same pattern.
            Dim h As String = mHodnota
            ParametrPrehledu.NastavDatumZacatek(mParametrPrehledu, value, h)
            Hodnota = h
        End Set
    End Property

    Public Property HodnotaDatumKonec As Date
        Get
            Return ParametrPrehledu.DejKonecDatumu(mParametrPrehledu, mHodnota)
        End Get
        Set(value As Date)
            Dim h As String = mHodnota
            ParametrPrehledu.NastavDatumKonec(mParametrPrehledu, value, h)
            Hodnota = h
        End Set
    End Property

    Public Property HodnotaInt As Integer
        Get
            Return ParametrPrehledu.DejInt(mParametrPrehledu, mHodnota)
        End Get
        Set(value As Integer)
            Dim h As String = mHodnota
            ParametrPrehledu.NastavInt(mParametrPrehledu, value, h)
            Hodnota = h
        End Set
    End Property

    Public Property HodnotaMoney As Decimal
        Get
            Return ParametrPrehledu.DejMoney(mParametrPrehledu, mHodnota)
        End Get
        Set(value As Decimal)
            Dim h As String = mHodnota
            ParametrPrehledu.NastavMoney(mParametrPrehledu, value, h)
            Hodnota = h
        End Set
    End Property

    Public Property HodnotaLogicke As Boolean
        Get
            Return ParametrPrehledu.DejLogicke(mParametrPrehledu, mHodnota)
        End Get
        Set(value As Boolean)
            Dim h As String = mHodnota
            ParametrPrehledu.NastavLogicke(mParametrPrehledu, value, h)
            Hodnota = h
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        ' The notification for the changed name goes out first, then the notifications for the
        ' derived names.
        MyBase.OnPropertyChanged(PropertyName)
        ' Typové pohledy stojí na Hodnota, takže se mění s ní.
        If PropertyName = "Hodnota" Then
            ' Any new typed property built on Hodnota must be listed here too, or bound controls
            ' will not refresh when the text changes.
            MyBase.OnPropertyChanged("HodnotaDatumZacatek")
            MyBase.OnPropertyChanged("HodnotaDatumKonec")
            MyBase.OnPropertyChanged("HodnotaInt")
            MyBase.OnPropertyChanged("HodnotaMoney")
            MyBase.OnPropertyChanged("HodnotaLogicke")
        End If
    End Sub

End Class
