Imports cz.solrovan.sys
Imports cz.solrovan.sys.DBBase
Imports cz.solrovan.common

''' <summary>
''' Třída, která popisuje přístup ke stravovací databazi
''' </summary>
Partial Public Class StravovaniDB
    Inherits cz.solrovan.sys.DBBase

#Region "RASTR"

    ''' <summary>
    ''' Metoda vrací zda uživatel smí vydávat stravu či nikoliv
    ''' </summary>
    ''' <param name="IDUzivatele"></param>
    ''' <returns></returns>
    Public Shared Function PravaKVydejiStravyLocalDB(ByVal IDUzivatele As Short) As Boolean
        Try
            'sql příkaz
            Dim sSQL As New Text.StringBuilder
            sSQL.AppendLine("")

            sSQL.AppendLine("SELECT OpravneniKVydeji")
            sSQL.AppendLine("FROM UzivatelePravaKVydeji")
            ' CStr of a Short yields only digits and an optional minus sign, so the WHERE clause
            ' always gets a numeric literal.
            sSQL.AppendLine("WHERE IDUzivatele= " & CStr(IDUzivatele))

            Dim tblPrava As DataTable = LocalDB.SQL(sSQL.ToString)
            ' A missing row, a Nothing table or any exception all mean the right is denied. CBool
            ' on a DBNull value throws, so a NULL right also ends as False.
            If Not tblPrava Is Nothing AndAlso tblPrava.Rows.Count > 0 Then
                ' Only the first row is read if the user has several.
                Return CBool(tblPrava.Rows(0).Item(0))
            Else
                Return False
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metoda vrací zda uživatel smí na daném pracovišti vydávat stravu s nulovým odběrem.
    ''' </summary>
    ''' <param name="IDUzivatele">ID uživatele</param>
    ''' <returns>boolean</returns>
    Public Shared Function PravoKZadavaniNulovehoOdberuLocalDB(ByVal IDUzivatele As Short) As Boolean
        Try
            'sql příkaz
            Dim sSQL As New Text.StringBuilder
            sSQL.AppendLine("")

            sSQL.AppendLine("SELECT ZadavatNulovyOdber")
            sSQL.AppendLine("FROM UzivatelePravaKVydeji")
            sSQL.AppendLine("WHERE IDUzivatele= " & CStr(IDUzivatele))

            Dim tblPrava As DataTable = LocalDB.SQL(sSQL.ToString)
            ' A missing row or a NULL value also denies zero pickup, the same rule as for serving
            ' meals.
            If Not tblPrava Is Nothing AndAlso tblPrava.Rows.Count > 0 Then
                Return CBool(tblPrava.Rows(0).Item(0))
            Else
                Return False
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return False
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Metoda se pokusí zkopirovat obsah tabulek Jidelnicky ze serverove databaze. Je skryta jenom pro knihovnu.
    ''' </summary>
    Friend Shared Sub SynchronizujJidelnicek()
        Dim strLocalStravovaniCatalog As String = clsPripojeni.StravovaniCatalog 'muze byt necim prebito (napriklad v testu), pak tam bude neco jineho
        Dim strLocalSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim LocalServer As String = clsPripojeni.ActualServerName 'zde je beran hlavni stravServer, pokud je definovan nejaky jiny v connection stringu tak tady bude tento

        ' Only Nothing is rejected here, so the name stays unvalidated beyond that.
        If strLocalStravovaniCatalog Is Nothing Then
            Throw New Exception("Není zadán název stravovací DB. Synchronizace lokální DB neproběhla.")
        End If

        Dim intTerminal As Integer = Jadro.Terminal.ID
        Dim intUzivatel As Integer = Logged
        Dim intProvoz As Short = Jadro.Terminal.Provoz.ID

        Dim sbScript As New Text.StringBuilder
        ' XACT_ABORT ON makes any runtime error abort the batch and roll back the open
        ' transaction, including errors raised through the linked server.
        sbScript.AppendLine("SET XACT_ABORT ON")
        sbScript.AppendLine("")

        sbScript.AppendLine("DECLARE @NOW AS DATETIME")
        sbScript.AppendLine("")
        ' Reads the clock of the linked server named LocalServer, so a linked server with exactly
        ' that name must exist on the local instance. The brackets quote the name.
        sbScript.AppendLine("SELECT @NOW=ServerTime FROM OPENQUERY([" & LocalServer & "],'SELECT GETDATE() AS ServerTime')")
        sbScript.AppendLine("SELECT @NOW as Cas")
        ' The server time goes into a temp table because @NOW is gone after GO, while a temp table
        ' lives for the whole session.
        sbScript.AppendLine("INTO #ServerovyCas")
        sbScript.AppendLine("")
        ' Offset in whole minutes, positive when the local clock is ahead. Server 10:00 and local
        ' 10:05 gives 5.
        sbScript.AppendLine("SELECT DATEDIFF(mi,@NOW,GETDATE())")

        sbScript.AppendLine("")
        sbScript.AppendLine("GO")
        sbScript.AppendLine("")
        sbScript.AppendLine("-- pokud se mi nepodari nacist serverovy cas, nema smysl pokracovat dal")
        sbScript.AppendLine("IF @@ERROR<>0")
        sbScript.AppendLine("BEGIN")
        sbScript.AppendLine("   RETURN")
        sbScript.AppendLine("END")
        sbScript.AppendLine("")

        ' The table copy is appended after the time check, so it only runs in the batches that
        ' follow GO.
        sbScript.Append(DejSkriptJidelnicekSync())

        Try
            LocalDB.SQL(sbScript.ToString)


        Catch ex As Exception
            clsLogError.LogError(ex)
            ' The error is logged and rethrown, so the caller sees a failed sync. The permission
            ' checks above instead swallow errors and return False.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Metoda se pokusí zkopirovat obsah tabulek KontoAOmezeni ze serverove databaze. Je skryta jenom pro knihovnu.
    ''' </summary>
    Friend Shared Sub SynchronizujKlientovAOmezeni()
        Dim strLocalStravovaniCatalog As String = clsPripojeni.StravovaniCatalog 'muze byt necim prebito (napriklad v testu), pak tam bude neco jineho
        Dim strLocalSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim LocalServer As String = clsPripojeni.ActualServerName 'zde je beran hlavni stravServer, pokud je definovan nejaky jiny v connection stringu tak tady bude tento

        If strLocalStravovaniCatalog Is Nothing Then
            Throw New Exception("Není zadán název stravovací DB. Synchronizace lokální DB neproběhla.")
        End If

        Dim intTerminal As Integer = Jadro.Terminal.ID
        Dim intUzivatel As Integer = Logged
        Dim intProvoz As Short = Jadro.Terminal.Provoz.ID

        Dim sbScript As New Text.StringBuilder
        sbScript.AppendLine("SET XACT_ABORT ON")
        sbScript.AppendLine("")

        sbScript.AppendLine("DECLARE @NOW AS DATETIME")
        sbScript.AppendLine("")
        sbScript.AppendLine("SELECT @NOW=ServerTime FROM OPENQUERY([" & LocalServer & "],'SELECT GETDATE() AS ServerTime')")
        sbScript.AppendLine("SELECT @NOW as Cas")
        sbScript.AppendLine("INTO #ServerovyCas")
        sbScript.AppendLine("")
        sbScript.AppendLine("SELECT DATEDIFF(mi,@NOW,GETDATE())")

        sbScript.AppendLine("")
        sbScript.AppendLine("GO")
        sbScript.AppendLine("")
        sbScript.AppendLine("-- pokud se mi nepodari nacist serverovy cas, nema smysl pokracovat dal")
        sbScript.AppendLine("IF @@ERROR<>0")
        sbScript.AppendLine("BEGIN")
        sbScript.AppendLine("   RETURN")
        sbScript.AppendLine("END")
        sbScript.AppendLine("")

        sbScript.Append(DejSkriptKontoAOmezeni())

        Try
            LocalDB.SQL(sbScript.ToString)


        Catch ex As Exception
            ' The error is logged and rethrown here too, so callers know the clients and
            ' restrictions were not copied.
            clsLogError.LogError(ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Metoda se pokusí jednoduše zkopirovat obsah tabulek JednorazoveObjednavky ze serverove databaze. Je skryta jenom pro knihovnu.
    ''' </summary>
    Friend Shared Sub SynchronizujObjednavky()
        Dim strLocalStravovaniCatalog As String = clsPripojeni.StravovaniCatalog 'muze byt necim prebito (napriklad v testu), pak tam bude neco jineho
        Dim strLocalSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim LocalServer As String = clsPripojeni.ActualServerName 'zde je beran hlavni stravServer, pokud je definovan nejaky jiny v connection stringu tak tady bude tento

        If strLocalStravovaniCatalog Is Nothing Then
            Throw New Exception("Není zadán název stravovací DB. Synchronizace lokální DB neproběhla.")
        End If

        Dim intTerminal As Integer = Jadro.Terminal.ID
        Dim intUzivatel As Integer = Logged
        Dim intProvoz As Short = Jadro.Terminal.Provoz.ID

        Dim sbScript As New Text.StringBuilder
        sbScript.AppendLine("SET XACT_ABORT ON")
        sbScript.AppendLine("")

        sbScript.AppendLine("DECLARE @NOW AS DATETIME")
        sbScript.AppendLine("")
        sbScript.AppendLine("SELECT @NOW=ServerTime FROM OPENQUERY([" & LocalServer & "],'SELECT GETDATE() AS ServerTime')")
        sbScript.AppendLine("SELECT @NOW as Cas")
        sbScript.AppendLine("INTO #ServerovyCas")
        sbScript.AppendLine("")
        sbScript.AppendLine("SELECT DATEDIFF(mi,@NOW,GETDATE())")

        sbScript.AppendLine("")
        sbScript.AppendLine("GO")
        sbScript.AppendLine("")
        sbScript.AppendLine("-- pokud se mi nepodari nacist serverovy cas, nema smysl pokracovat dal")
        sbScript.AppendLine("IF @@ERROR<>0")
        sbScript.AppendLine("BEGIN")
        sbScript.AppendLine("   RETURN")
        sbScript.AppendLine("END")
        sbScript.AppendLine("")

        sbScript.Append(DejSkriptObjednavkyJednorazove())

        Try
            LocalDB.SQL(sbScript.ToString)


        Catch ex As Exception
            ' The error is logged and rethrown, so callers know the one-off orders were not
            ' copied.
            clsLogError.LogError(ex)
            Throw
        End Try

    End Sub
End Class
