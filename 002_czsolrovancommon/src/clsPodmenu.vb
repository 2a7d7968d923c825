''' <summary>
''' Describes a submenu: a header chosen by the style given to the constructor, the style itself,
''' and a collection of clsMenicko items created lazily. The first read of Menicka creates that
''' collection and sets up its default WPF collection view. The view groups items by Skupina and
''' sorts them by MaximalniDulezitostSkupiny descending, then by Skupina ascending, and bindings
''' that use the default view share this order. Hlavicka comes from Roos.GRS with a fixed number for
''' each of Sklady, Prehledy, Sprava, Stravovani and Ubytovani. For Zadne or any other value it
''' stays Nothing. The parameterless constructor is private, so callers must pass a style.
''' </summary>
Public Class clsPodmenu
    Private ReadOnly mHlavicka As String
    Public ReadOnly Property Hlavicka As String
        Get
            Return mHlavicka
        End Get
    End Property

    Private mMenicka As ObjectModel.ObservableCollection(Of clsMenicko)
    Public ReadOnly Property Menicka As ObjectModel.ObservableCollection(Of clsMenicko)
        Get
            InitMenicka()
            Return mMenicka
        End Get
    End Property

    Private ReadOnly mStylPodmenu As StylyPodmenu
    Public ReadOnly Property StylPodmenu As StylyPodmenu
        Get
            Return mStylPodmenu
        End Get
    End Property

    Private Sub InitMenicka()
        If mMenicka IsNot Nothing Then Return

        mMenicka = New ObjectModel.ObservableCollection(Of clsMenicko)
        Dim Kolekce As System.Windows.Data.CollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(mMenicka)

        Kolekce.GroupDescriptions.Add(New System.Windows.Data.PropertyGroupDescription("Skupina"))
        Kolekce.SortDescriptions.Add(New ComponentModel.SortDescription("MaximalniDulezitostSkupiny", ComponentModel.ListSortDirection.Descending))
        Kolekce.SortDescriptions.Add(New ComponentModel.SortDescription("Skupina", ComponentModel.ListSortDirection.Ascending))
    End Sub

    Private Sub New()

    End Sub

    Sub New(StylPodmenu As StylyPodmenu)

        Select Case StylPodmenu
            Case StylyPodmenu.Sklady
                mHlavicka = Roos.GRS(294)
            Case StylyPodmenu.Prehledy
                mHlavicka = Roos.GRS(163)
            Case StylyPodmenu.Sprava
                mHlavicka = Roos.GRS(22)
            Case StylyPodmenu.Stravovani
                mHlavicka = Roos.GRS(3042)
            Case StylyPodmenu.Ubytovani
                mHlavicka = Roos.GRS(623)
        End Select

        mStylPodmenu = StylPodmenu
    End Sub

    Enum StylyPodmenu
        Sprava
        Ubytovani
        Stravovani
        Sklady
        Prehledy
        Zadne
    End Enum
End Class
