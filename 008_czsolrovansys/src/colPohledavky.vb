' Holds a collection of clsPohledavka keyed by Guid. Each constructor hands the base class an SQL
' query that returns ID and Zmeneno for the receivables to include, with values inlined through
' clsSQLDatabase.NotNull. The shared helpers either build such a collection or refresh the shared
' table with rows fetched by SystemDB.
Imports cz.solrovan.common
Imports System.Data.SqlTypes
Imports System.Data.DataTable
Public Class colPohledavky
    Inherits TableBasedCollection(Of clsPohledavka, Guid)
#Region "Kolekce"
    Public Shared Sub ObnovNactenePohledavkyKDokladu(Doklad As clsDoklad)
        Dim dt As DataTable = SystemDB.DejPohledavkyKDokladu(Doklad)
        colPohledavky.RefreshSharedTable(dt)
    End Sub

#End Region
    Public Shared Function DejPohledavkyKlienta(IDKlienti As Integer, DatumOd As Date, DatumDo As Date) As colPohledavky
        Return New colPohledavky(IDKlienti, DatumOd, DatumDo)
    End Function
    ''' <summary>
    ''' Both dates are inclusive bounds on DUZP. Results run from the newest DUZP first, and ties
    ''' are ordered by Vlozeno, newest first.
    ''' </summary>
    Public Sub New(IDKlienti As Integer, DatumOd As Date, DatumDo As Date)
        MyBase.New("SELECT ID, Zmeneno FROM Pohledavky WHERE IDKlienti=" & clsSQLDatabase.NotNull(IDKlienti) & " AND " & clsSQLDatabase.NotNull(DatumOd) & "<=DUZP AND DUZP<=" & clsSQLDatabase.NotNull(DatumDo) & " ORDER BY DUZP DESC, Vlozeno DESC")
    End Sub
    Public Sub New(ByVal Doklad As clsDoklad)
        MyBase.New("SELECT ID, Zmeneno FROM Pohledavky WHERE (IDDokladyHotove IS NOT NULL AND IDDokladyHotove=" & clsSQLDatabase.NotNull(Doklad.ID) & ") OR (IDDokladyFaktura IS NOT NULL AND IDDokladyFaktura=" & clsSQLDatabase.NotNull(Doklad.ID) & ")")
    End Sub
    ''' <summary>
    ''' Selects the client's receivables that have a nonzero cash amount, negative amounts included,
    ''' and no cash document yet.
    ''' </summary>
    Public Shared Function PohledavkyKlientaBezDokladu(IDKlienti As Integer) As colPohledavky
        Return New colPohledavky("SELECT ID, Zmeneno FROM Pohledavky WHERE IDKlienti=" & clsSQLDatabase.NotNull(IDKlienti) & " AND CastkaHotove<>0 AND IDDokladyHotove IS NULL ORDER BY DUZP DESC, Vlozeno DESC")
    End Function
    Friend Sub New(Where As String)
        MyBase.New(Where)
    End Sub
    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
