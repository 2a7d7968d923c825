Imports cz.solrovan.common


''' <summary>
''' One row of the capacity overview. Every setter raises PropertyChanged even when the value is
''' unchanged. No total is derived here: VolneCelkem and CelkemBezAlokace are set independently of
''' their parts.
''' </summary>
Public Class clsPoradnikStatistika
    Inherits clsViewModelBase

#Region "local variables"
    ''' <summary>
    ''' Int16 limits IDKoleje and Poradi to 32767, and larger values overflow on conversion.
    ''' </summary>
    Private mIDKoleje As Int16
    ''' <summary>
    ''' The literal "IDKoleje" passed to OnPropertyChanged is not tied to the property by the
    ''' compiler, so renaming the property means editing this string too; the same holds for every
    ''' setter below.
    ''' </summary>
    Public Property IDKoleje() As Int16
        Get
            Return mIDKoleje
        End Get
        Set(ByVal value As Int16)
            ' The field is stored before the notification is raised, so anything reading IDKoleje
            ' while handling the change already gets the new value.
            mIDKoleje = value
            OnPropertyChanged("IDKoleje")
        End Set
    End Property


    Private mNazevKoleje As String
    ''' <summary>
    ''' No trimming or check is done, so Nothing or an empty name is stored and notified like any
    ''' other value.
    ''' </summary>
    Public Property NazevKoleje() As String
        Get
            Return mNazevKoleje
        End Get
        Set(ByVal value As String)
            mNazevKoleje = value
            OnPropertyChanged("NazevKoleje")
        End Set
    End Property

    Private mPoradi As Int16
    ''' <summary>
    ''' Nothing here checks ordering, so duplicate or negative Poradi values between rows are
    ''' accepted as given.
    ''' </summary>
    Public Property Poradi() As Int16
        Get
            Return mPoradi
        End Get
        Set(ByVal value As Int16)
            mPoradi = value
            OnPropertyChanged("Poradi")
        End Set
    End Property


    ''' <summary>
    ''' The Volne values and Rezerva are nullable, so Nothing stays distinct from zero. The
    ''' BezAlokace counts and Zbyva default to 0 instead.
    ''' </summary>
    Private mVolneProMuze As Integer?
    ''' <summary>
    ''' The getter returns Nothing unchanged, so consumers must handle the no-value case themselves.
    ''' </summary>
    Public Property VolneProMuze() As Integer?
        Get
            Return mVolneProMuze
        End Get
        Set(ByVal value As Integer?)
            mVolneProMuze = value
            OnPropertyChanged("VolneProMuze")
        End Set
    End Property
    Private mVolneProZeny As Integer?
    Public Property VolneProZeny() As Integer?
        Get
            Return mVolneProZeny
        End Get
        Set(ByVal value As Integer?)
            mVolneProZeny = value
            OnPropertyChanged("VolneProZeny")
        End Set
    End Property
    Private mVolneOstatni As Integer?
    Public Property VolneOstatni() As Integer?
        Get
            Return mVolneOstatni
        End Get
        Set(ByVal value As Integer?)
            mVolneOstatni = value
            OnPropertyChanged("VolneOstatni")
        End Set
    End Property
    Private mVolneCelkem As Integer?
    ''' <summary>
    ''' Setting the three parts above leaves this value untouched: after VolneProMuze 3,
    ''' VolneProZeny 2 and VolneOstatni 1 on a new row, VolneCelkem still reads Nothing until set.
    ''' </summary>
    Public Property VolneCelkem() As Integer?
        Get
            Return mVolneCelkem
        End Get
        Set(ByVal value As Integer?)
            mVolneCelkem = value
            OnPropertyChanged("VolneCelkem")
        End Set
    End Property


    Private mMuziBezAlokace As Integer
    ''' <summary>
    ''' A new row reads 0 here until assigned, so an unfilled row looks the same as a genuine zero.
    ''' </summary>
    Public Property MuziBezAlokace() As Integer
        Get
            Return mMuziBezAlokace
        End Get
        Set(ByVal value As Integer)
            mMuziBezAlokace = value
            OnPropertyChanged("MuziBezAlokace")
        End Set
    End Property

    Private mZenyBezAlokace As Integer
    Public Property ZenyBezAlokace() As Integer
        Get
            Return mZenyBezAlokace
        End Get
        Set(ByVal value As Integer)
            mZenyBezAlokace = value
            OnPropertyChanged("ZenyBezAlokace")
        End Set
    End Property

    Private mCelkemBezAlokace As Integer
    ''' <summary>
    ''' Setting MuziBezAlokace 4 and ZenyBezAlokace 5 does not make this 9; it stays at its last
    ''' assigned value, 0 on a new row.
    ''' </summary>
    Public Property CelkemBezAlokace() As Integer
        Get
            Return mCelkemBezAlokace
        End Get
        Set(ByVal value As Integer)
            mCelkemBezAlokace = value
            OnPropertyChanged("CelkemBezAlokace")
        End Set
    End Property

    Private mRezerva As Integer?
    ''' <summary>
    ''' Rezerva is stored as given, with no check against the Volne counts.
    ''' </summary>
    Public Property Rezerva() As Integer?
        Get
            Return mRezerva
        End Get
        Set(ByVal value As Integer?)
            mRezerva = value
            OnPropertyChanged("Rezerva")
        End Set
    End Property

    Private mZbyva As Integer
    ''' <summary>
    ''' Zbyva takes any Integer, negative ones included, and is not computed from Rezerva or the
    ''' other counts.
    ''' </summary>
    Public Property Zbyva() As Integer
        Get
            Return mZbyva
        End Get
        Set(ByVal value As Integer)
            mZbyva = value
            OnPropertyChanged("Zbyva")
        End Set
    End Property
#End Region


End Class
