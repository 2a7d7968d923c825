' Holds payment requests loaded from PozadavkyNaUhrady. Shared helpers build filtered collections
' and pass inserts and processing to SystemDB. The two shared flags hold settings, and
' clsPozadavekNaUhradu.ZrusMe reads RusitPozadavkyNaUhrady to choose how to cancel.
Imports cz.solrovan.common

Public Class colPozadavkyNaUhrady
    Inherits TableBasedCollection(Of clsPozadavekNaUhradu, Integer)


    Public Shared Property UmoznitRucniUhradyPozadavkuNaUhrady As Boolean = True
    Public Shared Property RusitPozadavkyNaUhrady As Boolean = True

    ''' <summary>
    ''' Selects direct-debit requests not yet linked to a bank order, due strictly before DoData,
    ''' with a nonzero amount. The date goes into the SQL text through clsSQLDatabase.NotNull.
    ''' </summary>
    Public Shared Function DejPozadavky(ByVal DoData As DateTime) As colPozadavkyNaUhrady
        Return New colPozadavkyNaUhrady("Inkasovat=1 AND IDUcetVypisyPrikaz IS NULL AND TerminSplatnosti<" & clsSQLDatabase.NotNull(DoData) & " AND Castka<>0")
    End Function

    ''' <summary>
    ''' When PouzeNezpracovane is False, this returns all of the client's requests, processed ones
    ''' included.
    ''' </summary>
    Public Shared Function DejNezpracovanePozdavkyKlienta(
        ByVal IDKlienta As Integer, ByVal PouzeNezpracovane As Boolean) As vcolPozadavkyNaUhrady

        Return New vcolPozadavkyNaUhrady(IDKlienta, PouzeNezpracovane)
    End Function

    ''' <summary>
    ''' Vloží požadavek na úhradu
    ''' </summary>
    ''' <param name="Pohledavky">Pohledávky pro které je vkládán požadavek na úhradu</param>
    Public Shared Sub VlozPozadavekNaUhradu(
        ByVal KlientID As Integer, _
        ByVal Pohledavky As ObjectModel.ObservableCollection(Of clsPohledavkaNeuhrazena), _
        ByVal PozadavkyZKont As Generic.Dictionary(Of Short, Decimal))
        ' Same insert with Inkasovat set to False.
        VlozPozadavekNaUhradu(KlientID, Pohledavky, PozadavkyZKont, False)
    End Sub


    Public Shared Sub VlozPozadavekNaUhradu(ByVal KlientID As Integer, ByVal Pohledavky As ObjectModel.ObservableCollection(Of clsPohledavkaNeuhrazena), ByVal PozadavkyZKont As Generic.Dictionary(Of Short, Decimal), ByVal Inkasovat As Boolean)
        SystemDB.VlozPozadavkyNaUhrady(KlientID, Pohledavky, PozadavkyZKont, Inkasovat)
    End Sub

    Public Shared Sub UpracUhrazenePozadavkyNaUhradu(ByVal Klient As clsKlient)
        SystemDB.UpracPozadavkyNaUhradyProKlienta(Klient)
    End Sub

    Public Shared Sub UpracPozadavkyNaUhradyPoParovani()
        SystemDB.UpracPozadavkyNaUhradyPoParovani()
    End Sub


    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

    ''' <summary>
    ''' This constructor is private, so a filtered set can be obtained only through DejPozadavky.
    ''' </summary>
    Private Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

End Class
