' Gives access to the notes of one client, either as views filtered by client and note type or as
' a collection built from a database query. Both vcolKlientiPoznamky constructors exclude notes
' with a Zruseno value and sort by Vlozeno, newest first. The type filter compares against Chr of
' the enum value, matching the single-character storage in clsKlientPoznamka.
Imports cz.solrovan.common

Public Class colKlientiPoznamky
    Inherits TableBasedCollection(Of clsKlientPoznamka, Integer)

    Public Shared Function DejInterniPoznamkyKlienta(Klient As clsKlient) As vcolKlientiPoznamky
        Return New vcolKlientiPoznamky(Klient, TypyPoznamek.Interni)
    End Function

    Public Shared Function DejVerejnePoznamkyKlienta(Klient As clsKlient) As vcolKlientiPoznamky
        Return New vcolKlientiPoznamky(Klient, TypyPoznamek.Verejna)
    End Function

    Public Shared Function DejUpozornovaciPoznamkyKlienta(Klient As clsKlient) As vcolKlientiPoznamky
        Return New vcolKlientiPoznamky(Klient, TypyPoznamek.Upozornovaci)
    End Function

    Public Shared Function DejVsechnyPoznamkyKlienta(Klient As clsKlient) As vcolKlientiPoznamky
        Return New vcolKlientiPoznamky(Klient)
    End Function

    Public Shared Function NactiPoznamkyKlienta(Klient As clsKlient) As colKlientiPoznamky
        Dim oResult As colKlientiPoznamky

        ' Queries the System database for the client's note IDs only and hands that table to the
        ' base collection.
        oResult = New colKlientiPoznamky(clsSQLDatabase.GetDatabase("System").SQL("SELECT ID FROM KlientiPoznamky WHERE IDKlienti=" & clsSQLDatabase.NotNull(Klient.ID)))

        Return oResult
    End Function

    Public Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolKlientiPoznamky
    Inherits ViewBasedCollection(Of clsKlientPoznamka, Integer)

    Public Sub New(Klient As clsKlient)
        MyBase.New("IDKlienti=" & clsSQLDatabase.NotNull(Klient.ID) & " AND Zruseno IS NULL", "Vlozeno DESC")
    End Sub

    Public Sub New(Klient As clsKlient, TypPoznamky As TypyPoznamek)
        ' Chr turns the enum value into the one-character code kept in IDkTypyPoznamek.
        MyBase.New("IDKlienti=" & clsSQLDatabase.NotNull(Klient.ID) & " AND IDkTypyPoznamek=" & clsSQLDatabase.NotNullFiltr(Chr(TypPoznamky)) & " AND Zruseno IS NULL", "Vlozeno DESC")

    End Sub

End Class
