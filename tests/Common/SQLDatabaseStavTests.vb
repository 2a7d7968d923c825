Imports cz.solrovan.common
Imports Xunit

Namespace TestyCommon

    ''' <summary>
    ''' Tests that decide when a failed query on a named database changes the connection state that
    ''' clsSQLDatabase.SharedConnectionState holds for the whole process. Each test saves that state
    ''' and forces it to Connected. It then runs a query that must throw and checks whether the
    ''' state moved to Closed. In Finally it puts the saved state back so later tests start from
    ''' what they found. A name with no registered connection, and the name "Local", must leave the
    ''' state at Connected. A registered server that does not answer must switch it to Closed.
    ''' </summary>
    Public Class SQLDatabaseStavTests

        <Fact>
        Public Sub NeregistrovanyNazevSelzeSamASdilenyStavNemeni()
            Dim Sdileny = clsSQLDatabase.SharedConnectionState
            Dim Puvodni = Sdileny.State
            Dim Params As New clsSQLDatabase.QueryParams With {.SkipLogErrors = True}
            Try
                ' Název bez řádku v Pripojeni (jako "Local" na terminálu bez lokální databáze).
                Sdileny.State = clsSQLDatabase.States.Connected
                Dim Neregistrovana = clsSQLDatabase.GetDatabase("Neregistrovana1800")
                Assert.ThrowsAny(Of Exception)(Sub() Neregistrovana.SQL("SELECT 1", Params))
                Assert.Equal(clsSQLDatabase.States.Connected, Sdileny.State)
                ' MamPripojeni is read after the failed query, and the state is checked again
                ' afterwards to show that reading it does not switch the shared state either.
                Assert.False(Neregistrovana.MamPripojeni)
                Assert.Equal(clsSQLDatabase.States.Connected, Sdileny.State)

                ' Registrované připojení, jehož server neodpovídá, přepne sdílený stav jako dřív.
                clsSQLDatabase.InitConnection("Nedostupna1800", "Data Source=localhost,1;Initial Catalog=Testy;Connect Timeout=3")
                Assert.ThrowsAny(Of Exception)(Sub() clsSQLDatabase.GetDatabase("Nedostupna1800").SQL("SELECT 1", Params))
                Assert.Equal(clsSQLDatabase.States.Closed, Sdileny.State)
            Finally
                Sdileny.State = Puvodni
            End Try
        End Sub

        <Fact>
        Public Sub LokalniDatabazeSdilenyStavNemeni()
            Dim Sdileny = clsSQLDatabase.SharedConnectionState
            Dim Puvodni = Sdileny.State
            Try
                ' Server běží; selhání lokální databáze terminálu offline programu nepřepne.
                Sdileny.State = clsSQLDatabase.States.Connected
                clsSQLDatabase.InitConnection("Local", "Data Source=localhost,1;Initial Catalog=Testy;Connect Timeout=3")
                Assert.ThrowsAny(Of Exception)(Sub() clsSQLDatabase.GetDatabase("Local").SQL("SELECT 1", New clsSQLDatabase.QueryParams With {.SkipLogErrors = True}))
                Assert.Equal(clsSQLDatabase.States.Connected, Sdileny.State)
            Finally
                ' Re-registers "Local" before the shared state is restored, so later tests do not
                ' inherit the unreachable connection string under that name.
                clsSQLDatabase.InitConnection("Local", "")
                Sdileny.State = Puvodni
            End Try
        End Sub

    End Class

End Namespace
