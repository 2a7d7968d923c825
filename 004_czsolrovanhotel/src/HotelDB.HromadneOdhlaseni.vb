' Builds and runs T-SQL batches, as text, for bulk work on Ubytovani rows: forfeiting positive
' account balances, bulk check-out and settlement, bulk check-in of 'R' rows, and listing IDs by
' state. Each function joins its statements in a StringBuilder and fills table variables whose
' names it passes through NazvyTabulek to DBBase.ZavolejVlozPlatbyAPohledavky, which appends the
' call that processes them. The whole batch then goes to the database in a single SQL call. A
' non-Nothing result counts as success and triggers refreshes of the shared TableBasedCollection
' caches for client debts, accounts and accommodations. ID lists arrive as comma-separated text
' and are spliced into IN(...), and empty input is replaced by '' so the clause stays valid.
Imports System.Text
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports cz.solrovan.common.clsGlobalTools
Imports cz.solrovan.common.Roos

Partial Public Class HotelDB
    Inherits cz.solrovan.sys.DBBase

#Region "HROMADNÉ PROPADNUTÍ ZŮSTATKŮ A KAUCÍ"
    ''' <summary>
    ''' Creates one receivable per distinct payer of the listed 'R' rows whose account type 0 holds
    ''' a positive balance, for exactly that balance. It returns False without touching the database
    ''' when the PropadnutiZustatkuKontaRucPohl parameter is missing, and returns True once the
    ''' batch returns a table.
    ''' </summary>
    Friend Shared Function HromadnePropadnutiZustatkuNaKonte(ByVal RezervaceIDs As String) As Boolean

        Dim sqlCmd As New Text.StringBuilder
        Dim SystemCatalog As String = RemoteDB.InitCatalog
        Dim FiltrUbytovani As String
        Dim ZdrojKaucePohl As clsRucniPohledavka
        Dim DoPohledavky As DataTable

        If clsParametr.Hotel.PropadnutiZustatkuKontaRucPohl Is Nothing Then
            Return False
        Else
            ZdrojKaucePohl = clsParametr.Hotel.PropadnutiZustatkuKontaRucPohl.Hodnota
        End If

        Dim NazvyTabulek As New cz.solrovan.sys.DBBase.NazvyTabulek
        ' The name must match the table variable declared as @DoPohledavky below, because the
        ' generated call reads its rows from there.
        NazvyTabulek.Pohledavky = "@DoPohledavky"

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"

        FiltrUbytovani = "U.ID IN(" & RezervaceIDs & ")"

        sqlCmd.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        sqlCmd.AppendLine("DECLARE @IDProvoz AS SMALLINT = " & CInt(clsJadroISKAM.GetJadro.Terminal.Provoz.ID))
        sqlCmd.AppendLine("DECLARE @DoPohledavky AS DoPohledavky")
        sqlCmd.AppendLine("DECLARE @Zkratka AS VARCHAR(5) = " & clsSQLDatabase.NotNull(ZdrojKaucePohl.Zkratka))
        sqlCmd.AppendLine("DECLARE @Popis AS VARCHAR(50) = " & clsSQLDatabase.NotNull(ZdrojKaucePohl.Popis))
        sqlCmd.AppendLine("DECLARE @IDZdroj AS SMALLINT = " & CInt(ZdrojKaucePohl.Zdroj.ID))
        ' Chr turns the numeric IDkSazbyDPH code into the single character that the CHAR(1)
        ' variable and the HodnotySazbyDPH lookup compare against.
        sqlCmd.AppendLine("DECLARE @IDSazbyDPH AS CHAR(1) = " & clsSQLDatabase.NotNull(Chr(ZdrojKaucePohl.IDkSazbyDPH)))
        sqlCmd.AppendLine("DECLARE @SazbaDPH AS SMALLINT")

        sqlCmd.AppendLine("")

        ' Takes the VAT rate whose Zacatek is the latest one before now. If no row matches,
        ' @SazbaDPH stays NULL and the receivables are inserted with a NULL rate.
        sqlCmd.AppendLine("SELECT TOP(1) @SazbaDPH=Sazba")
        sqlCmd.AppendLine("FROM HodnotySazbyDPH")
        sqlCmd.AppendLine("WHERE IDkSazbyDPH=@IDSazbyDPH AND Zacatek<GETDATE()")
        sqlCmd.AppendLine("ORDER BY Zacatek DESC")

        sqlCmd.AppendLine("")

        sqlCmd.AppendLine("INSERT INTO @DoPohledavky (ID, IDKlienti, TypSluzby, Zkratka, Popis, IDZdroje, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, IDProvozy, Splatnost, Vlozeno, Uhrazeno, IDTypyKontUhrazeno)")
        ' Each receivable carries the whole balance as CastkaHotove and 0 as CastkaFaktura, with
        ' due, inserted and paid dates all set to now and IDTypyKontUhrazeno 0, the same account
        ' type the balance is read from.
        sqlCmd.AppendLine("SELECT NEWID(), Platce, 3, @Zkratka, @Popis, @IDZdroj, Konto, 0, GETDATE(), @SazbaDPH, @IDProvoz, GETDATE(), GETDATE(), GETDATE(), 0")
        sqlCmd.AppendLine("FROM (")
        ' The payer is IDKlientiPlatce, falling back to IDKlienti. DISTINCT collapses reservations
        ' that share a payer, so reservations 5 and 7 both paid by client 42 with balance 300
        ' yield one receivable of 300, not two.
        sqlCmd.AppendLine("   SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce, KON.Konto")
        sqlCmd.AppendLine("   FROM " & SystemCatalog & ".dbo.Ubytovani U")
        sqlCmd.AppendLine("   INNER JOIN Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
        sqlCmd.AppendLine("   LEFT JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=0")
        ' The IS NOT NULL and >0 tests drop payers without a type-0 account row or with a zero or
        ' negative balance, so the LEFT JOIN acts as an inner join here.
        sqlCmd.AppendLine("   WHERE U.IDkTypyUbytovani='R' AND KON.Konto IS NOT NULL AND KON.Konto>0 AND " & FiltrUbytovani)
        sqlCmd.AppendLine(") UBY")

        sqlCmd.AppendLine("")

        sqlCmd.AppendLine(cz.solrovan.sys.DBBase.ZavolejVlozPlatbyAPohledavky(NazvyTabulek))
        'pokud proběhl dotaz vrátím true, jinak false
        DoPohledavky = SystemDB.SQL(sqlCmd.ToString)
        ' Both the total-debt and account caches are reloaded, because the new receivables change
        ' the balances they hold.
        If Not DoPohledavky Is Nothing Then
            TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same batch as HromadnePropadnutiZustatkuNaKonte, but it reads the balance of account type 2
    ''' and writes 2 as IDTypyKontUhrazeno. It uses the same PropadnutiZustatkuKontaRucPohl
    ''' parameter for code, description, source and VAT.
    ''' </summary>
    Friend Shared Function HromadnePropadnutiRezervacniKauce(ByVal RezervaceIDs As String) As Boolean

        Dim sqlCmd As New Text.StringBuilder
        Dim SystemCatalog As String = RemoteDB.InitCatalog
        Dim FiltrUbytovani As String
        Dim ZdrojKaucePohl As clsRucniPohledavka
        Dim DoPohledavky As DataTable

        If clsParametr.Hotel.PropadnutiZustatkuKontaRucPohl Is Nothing Then
            Return False
        Else
            ZdrojKaucePohl = clsParametr.Hotel.PropadnutiZustatkuKontaRucPohl.Hodnota
        End If

        Dim NazvyTabulek As New cz.solrovan.sys.DBBase.NazvyTabulek
        NazvyTabulek.Pohledavky = "@DoPohledavky"

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"

        FiltrUbytovani = "U.ID IN(" & RezervaceIDs & ")"

        sqlCmd.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        sqlCmd.AppendLine("DECLARE @IDProvoz AS SMALLINT = " & CInt(clsJadroISKAM.GetJadro.Terminal.Provoz.ID))
        sqlCmd.AppendLine("DECLARE @DoPohledavky AS DoPohledavky")
        sqlCmd.AppendLine("DECLARE @Zkratka AS VARCHAR(5) = " & clsSQLDatabase.NotNull(ZdrojKaucePohl.Zkratka))
        sqlCmd.AppendLine("DECLARE @Popis AS VARCHAR(50) = " & clsSQLDatabase.NotNull(ZdrojKaucePohl.Popis))
        sqlCmd.AppendLine("DECLARE @IDZdroj AS SMALLINT = " & CInt(ZdrojKaucePohl.Zdroj.ID))
        sqlCmd.AppendLine("DECLARE @IDSazbyDPH AS CHAR(1) = " & clsSQLDatabase.NotNull(Chr(ZdrojKaucePohl.IDkSazbyDPH)))
        sqlCmd.AppendLine("DECLARE @SazbaDPH AS SMALLINT")

        sqlCmd.AppendLine("")

        sqlCmd.AppendLine("SELECT TOP(1) @SazbaDPH=Sazba")
        sqlCmd.AppendLine("FROM HodnotySazbyDPH")
        sqlCmd.AppendLine("WHERE IDkSazbyDPH=@IDSazbyDPH AND Zacatek<GETDATE()")
        sqlCmd.AppendLine("ORDER BY Zacatek DESC")

        sqlCmd.AppendLine("")

        sqlCmd.AppendLine("INSERT INTO @DoPohledavky (ID, IDKlienti, TypSluzby, Zkratka, Popis, IDZdroje, CastkaHotove, CastkaFaktura, DUZP, SazbaDPH, IDProvozy, Splatnost, Vlozeno, Uhrazeno, IDTypyKontUhrazeno)")
        sqlCmd.AppendLine("SELECT NEWID(), Platce, 3, @Zkratka, @Popis, @IDZdroj, Konto, 0, GETDATE(), @SazbaDPH, @IDProvoz, GETDATE(), GETDATE(), GETDATE(), 2")
        sqlCmd.AppendLine("FROM (")
        sqlCmd.AppendLine("   SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce, KON.Konto")
        sqlCmd.AppendLine("   FROM " & SystemCatalog & ".dbo.Ubytovani U")
        sqlCmd.AppendLine("   INNER JOIN Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
        ' Only account type 2 is read here, and it matches the IDTypyKontUhrazeno value 2 written
        ' in the insert above.
        sqlCmd.AppendLine("   LEFT JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=2")
        sqlCmd.AppendLine("   WHERE U.IDkTypyUbytovani='R' AND KON.Konto IS NOT NULL AND KON.Konto>0 AND " & FiltrUbytovani)
        sqlCmd.AppendLine(") UBY")

        sqlCmd.AppendLine("")

        sqlCmd.AppendLine(cz.solrovan.sys.DBBase.ZavolejVlozPlatbyAPohledavky(NazvyTabulek))
        'pokud proběhl dotaz vrátím true, jinak false
        DoPohledavky = SystemDB.SQL(sqlCmd.ToString)
        If Not DoPohledavky Is Nothing Then
            TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
            TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()
            Return True
        Else
            Return False
        End If

    End Function
#End Region

#Region "HROMADNÉ ODHLÁŠENÍ/VYÚČTOVÁNÍ"
    ''' <summary>
    ''' Runs the check-out and settlement steps that Parametry enables as one batch in a
    ''' transaction. The steps are: select rows, optionally move type-1 balances to type 0,
    ''' optionally settle and queue collection, and optionally set state 'O'. It returns True and
    ''' refreshes caches on success. Any exception is logged and yields False.
    ''' </summary>
    Friend Shared Function HromadneOdhlaseniVyuctovani(ByVal UbytovaniIDs As String, Parametry As ParametryHromadnehoOdhlaseniVyuctovani) As Boolean
        Try
            Dim sqlCmd As New Text.StringBuilder
            Dim SystemCatalog As String = RemoteDB.InitCatalog
            Dim ProvestVyuctovaniFilter As String
            Dim ParametryVyuctovani As ParametryVyuctovani

            If String.IsNullOrEmpty(UbytovaniIDs) Then UbytovaniIDs = "''"

            ProvestVyuctovaniFilter = "U.ID IN(" & UbytovaniIDs & ")"

            sqlCmd.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)

            'do proměnné vložím všechna ubytování, která chci odhlásit/vyúčtovat
            sqlCmd.AppendLine("DECLARE @Ubytovani AS TABLE (ID INT)")
            sqlCmd.AppendLine("")
            sqlCmd.AppendLine("INSERT INTO @Ubytovani")
            sqlCmd.AppendLine("SELECT U.ID")
            sqlCmd.AppendLine("FROM " & SystemCatalog & ".dbo.Ubytovani U")
            ' Cancelled rows (Zruseno set) are left out. Every later step works from @Ubytovani,
            ' so a row excluded here is never settled or checked out.
            sqlCmd.AppendLine("WHERE U.Zruseno IS NULL AND " & ProvestVyuctovaniFilter)

            ' With PouzeSNavazujicim, a row is kept only if the same IDKlienti has another
            ' non-cancelled stay starting on or after its Konec and fewer than
            ' NavazujiciUbytVRozmeziDnu days later. For example, Konec on the 10th and the next
            ' Zacatek on the 12th gives DATEDIFF 2, which is kept with a range of 3 and dropped
            ' with a range of 2.
            If Parametry.AplikovatNaUbytovani = ParametryHromadnehoOdhlaseniVyuctovani.AplikovatNaUbytovaniEnum.PouzeSNavazujicim Then
                sqlCmd.AppendLine("AND EXISTS (   SELECT U2.ID")
                sqlCmd.AppendLine("			    FROM " & SystemCatalog & ".dbo.Ubytovani U2")
                sqlCmd.AppendLine("			    WHERE U2.Zruseno IS NULL AND U2.IDKlienti=U.IDKlienti AND U2.Zacatek>=U.Konec AND DATEDIFF(d,U.Konec,U2.Zacatek) < " & clsSQLDatabase.NotNull(Parametry.NavazujiciUbytVRozmeziDnu) & " )")
            ElseIf Parametry.AplikovatNaUbytovani = ParametryHromadnehoOdhlaseniVyuctovani.AplikovatNaUbytovaniEnum.PouzeBezNavazujiciho Then
                ' PouzeBezNavazujiciho has no day limit, so any later stay of the client excludes
                ' the row. Other enum values add no filter.
                sqlCmd.AppendLine("AND NOT EXISTS (   SELECT U2.ID")
                sqlCmd.AppendLine("				    FROM " & SystemCatalog & ".dbo.Ubytovani U2")
                sqlCmd.AppendLine("				    WHERE U2.Zruseno IS NULL AND U2.IDKlienti=U.IDKlienti AND U2.Zacatek>=U.Konec)")
            End If

            sqlCmd.AppendLine("")

            ' Transfers the full type-1 balance of each distinct payer to account type 0, whatever
            ' its sign. This text is appended before the settlement part, so these transfers run
            ' earlier in the batch than the balance check below.
            If Parametry.VratitKauci Then
                'do proměnné vkládám podkontové převody
                Dim NazvyTabulek As New cz.solrovan.sys.DBBase.NazvyTabulek
                NazvyTabulek.PodKontaPrevody = "@DoPrevody"

                sqlCmd.AppendLine("DECLARE @DoPrevody as DoPodKontaPrevody")
                sqlCmd.AppendLine("")
                sqlCmd.AppendLine("INSERT INTO @DoPrevody (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka)")
                sqlCmd.AppendLine("SELECT K.ID, 1, 0, KON.Konto")
                sqlCmd.AppendLine("FROM Klienti K")
                sqlCmd.AppendLine("INNER JOIN (")
                sqlCmd.AppendLine("       SELECT DISTINCT ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce")
                sqlCmd.AppendLine("       FROM " & SystemCatalog & ".dbo.Ubytovani U")
                sqlCmd.AppendLine("       INNER JOIN @Ubytovani UB ON UB.ID=U.ID) Ubyt ON Ubyt.Platce=K.ID")
                sqlCmd.AppendLine("INNER JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=1")

                sqlCmd.AppendLine(cz.solrovan.sys.DBBase.ZavolejVlozPlatbyAPohledavky(NazvyTabulek))
                sqlCmd.AppendLine("")

            End If

            ' Declared even when ProvestVyuctovani is False. In that case it stays empty and
            ' nothing is settled.
            sqlCmd.AppendLine("DECLARE @UbytovaniKVyuctovani AS TABLE (ID INT)")
            sqlCmd.AppendLine("")

            If Parametry.ProvestVyuctovani Then

                sqlCmd.AppendLine("INSERT INTO @UbytovaniKVyuctovani(ID)")
                sqlCmd.AppendLine("SELECT UB.ID")
                sqlCmd.AppendLine("FROM @Ubytovani UB")

                ' Settles a payer's rows only if the type-0 balance covers the summed
                ' CelkovaCenaUbytovani of all that payer's selected rows, so each payer is settled
                ' all or nothing. For example, with prices 1200 and 800 a balance of 1500 settles
                ' neither row, and 2000 settles both. Payers without a type-0 account row are
                ' excluded by the inner join.
                If Parametry.VyuctovaniPouzeSDostatecnymStavemKonta Then

                    sqlCmd.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Ubytovani U ON U.ID=UB.ID")
                    sqlCmd.AppendLine("INNER JOIN Klienti KL ON KL.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
                    sqlCmd.AppendLine("INNER JOIN Konta KON ON KON.IDKlienti=KL.ID AND KON.IDTypyKont=0")
                    sqlCmd.AppendLine("OUTER APPLY (	SELECT SUM(" & SystemCatalog & ".dbo.CelkovaCenaUbytovani(U2.ID)) AS Suma")
                    sqlCmd.AppendLine("               FROM @Ubytovani UB2")
                    sqlCmd.AppendLine("               INNER JOIN " & SystemCatalog & ".dbo.Ubytovani U2 ON U2.ID=UB2.ID")
                    sqlCmd.AppendLine("               WHERE ISNULL(U2.IDKlientiPlatce, U2.IDKlienti)=KL.ID) CASTKA")
                    sqlCmd.AppendLine("WHERE KON.Konto >= ISNULL(CASTKA.Suma,0)")
                End If

                sqlCmd.AppendLine("")

                'vkládám přenesenou cenu ubytování
                Dim UbytovaniKVyuctovani As String = "U.ID IN (SELECT ID FROM @UbytovaniKVyuctovani)"

                ' Accommodation and service settlement are generated from the same
                ' @UbytovaniKVyuctovani filter with MaxDate as the end date. Each call gets a
                ' fresh ParametryVyuctovani with ZesplatnitVse set and its own prefix, VU_ or VS_.
                ParametryVyuctovani = New HotelDB.ParametryVyuctovani
                ParametryVyuctovani.ZesplatnitVse = True
                sqlCmd.Append(HotelDB.VyuctujUbytovaniDotaz(UbytovaniKVyuctovani, MaxDate, ParametryVyuctovani, "VU_"))

                'vkládám přenesené služby
                ParametryVyuctovani = New HotelDB.ParametryVyuctovani
                ParametryVyuctovani.ZesplatnitVse = True
                sqlCmd.Append(HotelDB.VyuctujSluzbyDotaz(UbytovaniKVyuctovani, MaxDate, ParametryVyuctovani, "VS_"))
                sqlCmd.AppendLine("")

                'vkládám dluh/přeplatek do inkasa
                If Parametry.PreplatekDluhDoInkasa Then
                    Dim NazvyTabulek As New cz.solrovan.sys.DBBase.NazvyTabulek
                    NazvyTabulek.PodKontaPrevody = "@VraceniPreplatku"

                    ' Only payers with IDUcty set are handled. Their positive type-0 balance is
                    ' moved in full to account type 3, and DISTINCT gives one transfer per payer
                    ' even when several settled rows share that payer.
                    sqlCmd.AppendLine("--vrácení přeplatku")
                    sqlCmd.AppendLine("DECLARE @VraceniPreplatku as dbo.DoPodKontaPrevody")
                    sqlCmd.AppendLine("")
                    sqlCmd.AppendLine("INSERT INTO @VraceniPreplatku (IDKlienti, IDTypyKontZdroj, IDTypyKontCil, Castka, Datum)")
                    sqlCmd.AppendLine("SELECT DISTINCT K.ID, 0, 3, KON.Konto, GETDATE()")
                    sqlCmd.AppendLine("FROM @UbytovaniKVyuctovani UKV")
                    sqlCmd.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Ubytovani U ON U.ID=UKV.ID")
                    sqlCmd.AppendLine("INNER JOIN Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
                    sqlCmd.AppendLine("INNER JOIN Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=0")
                    sqlCmd.AppendLine("WHERE KON.Konto > 0 AND K.IDUcty IS NOT NULL")

                    sqlCmd.AppendLine("")

                    sqlCmd.AppendLine(cz.solrovan.sys.DBBase.ZavolejVlozPlatbyAPohledavky(NazvyTabulek))

                    sqlCmd.AppendLine("")
                    sqlCmd.AppendLine("--inkasování dluhu")
                    ' Queues a collection request (Inkasovat 1) for each unpaid receivable with
                    ' Dluh>0 produced by a non-cancelled accommodation or service settlement of
                    ' the settled rows. Receivables that already have any PozadavkyNaUhrady row
                    ' are skipped, so a rerun adds no duplicates. UNION also merges identical rows
                    ' coming from both halves.
                    sqlCmd.AppendLine("INSERT INTO PozadavkyNaUhrady (IDKlienti, IDTypyKont, IDPohledavky, Inkasovat, TerminSplatnosti, Castka, Zmenil, Zmeneno)")
                    sqlCmd.AppendLine("SELECT PN.IDKlienti, 0, PN.ID, 1, PN.Splatnost, PN.Dluh, @Logged, GETDATE()")
                    sqlCmd.AppendLine("FROM @UbytovaniKVyuctovani UKV")
                    sqlCmd.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Ubytovani U ON U.ID=UKV.ID")
                    sqlCmd.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.VyuctovaniUbytovani VU ON VU.IDUbytovani=U.ID")
                    sqlCmd.AppendLine("INNER JOIN Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
                    sqlCmd.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.ID=VU.IDPohledavky")
                    sqlCmd.AppendLine("WHERE K.IDUcty IS NOT NULL AND VU.Zruseno IS NULL AND PN.Dluh>0")
                    sqlCmd.AppendLine("	AND NOT EXISTS (	SELECT PNU.ID")
                    sqlCmd.AppendLine("						FROM PozadavkyNaUhrady PNU")
                    sqlCmd.AppendLine("						WHERE PNU.IDPohledavky=PN.ID)")
                    sqlCmd.AppendLine("UNION")
                    sqlCmd.AppendLine("SELECT PN.IDKlienti, 0, PN.ID, 1, PN.Splatnost, PN.Dluh, @Logged, GETDATE()")
                    sqlCmd.AppendLine("FROM @UbytovaniKVyuctovani UKV")
                    sqlCmd.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Ubytovani U ON U.ID=UKV.ID")
                    sqlCmd.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Sluzby S ON S.IDUbytovani=U.ID")
                    sqlCmd.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.VyuctovaniSluzeb VS ON VS.IDSluzby=S.ID")
                    sqlCmd.AppendLine("INNER JOIN Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
                    sqlCmd.AppendLine("INNER JOIN PohledavkyNeuhrazene PN ON PN.ID=VS.IDPohledavky")
                    sqlCmd.AppendLine("WHERE K.IDUcty IS NOT NULL AND VS.Zruseno IS NULL AND PN.Dluh>0")
                    sqlCmd.AppendLine("	AND NOT EXISTS (	SELECT PNU.ID")
                    sqlCmd.AppendLine("						FROM PozadavkyNaUhrady PNU")
                    sqlCmd.AppendLine("						WHERE PNU.IDPohledavky=PN.ID)")
                    sqlCmd.AppendLine("")
                End If

            End If

            ' Works on all of @Ubytovani, not only the rows settled above. A row gets 'O' only if
            ' some non-cancelled settlement ends on or after its Konec, and settlements created
            ' earlier in this batch count. For example, Konec on the 10th with a settlement ending
            ' on the 10th gives 0 and checks out, while one ending on the 9th gives -1 and leaves
            ' the row as is.
            If Parametry.OdhlaseniVyuctovanych Then

                sqlCmd.AppendLine("UPDATE U")
                sqlCmd.AppendLine("SET IDkTypyUbytovani='O', Zmeneno=GETDATE(), Zmenil=@Logged")
                sqlCmd.AppendLine("FROM " & SystemCatalog & ".dbo.Ubytovani U")
                sqlCmd.AppendLine("INNER JOIN @Ubytovani UBYT ON UBYT.ID=U.ID")
                sqlCmd.AppendLine("OUTER APPLY (	SELECT TOP(1) VU.ID")
                sqlCmd.AppendLine("               FROM " & SystemCatalog & ".dbo.VyuctovaniUbytovani VU")
                sqlCmd.AppendLine("               WHERE U.ID=VU.IDUbytovani AND VU.Zruseno IS NULL AND DATEDIFF(d,U.Konec,VU.Konec)>= 0) VYUCT")
                sqlCmd.AppendLine("WHERE VYUCT.ID IS NOT NULL")

                ' Any unpaid receivable with Dluh>0 of the payer blocks check-out, including ones
                ' unrelated to these stays.
                If Parametry.NeodhlasovatDluzniky Then
                    sqlCmd.AppendLine("AND NOT EXISTS (   SELECT PN.ID")
                    sqlCmd.AppendLine("                   FROM PohledavkyNeuhrazene PN")
                    sqlCmd.AppendLine("                   WHERE PN.Dluh>0 AND PN.IDKlienti=ISNULL(U.IDKlientiPlatce,U.IDKlienti))")
                End If
                sqlCmd.AppendLine("")
            End If

            sqlCmd.AppendLine("")

            ' Returns every selected ID, changed or not. The result is used below to reload
            ' exactly those rows into the accommodation cache.
            sqlCmd.AppendLine("SELECT ID FROM @Ubytovani")

            ' The query is run with Transaction and XActAbort requested, so every step runs as one
            ' unit. A failure ends in Nothing or an exception, and both paths return False.
            Dim ZmenenaUbytovani As DataTable = SystemDB.SQL(sqlCmd.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .XActAbort = True})
            If Not ZmenenaUbytovani Is Nothing Then
                TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
                TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()
                TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(ZmenenaUbytovani)

                Return True
            End If

        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try

        Return False
    End Function
#End Region

#Region "HROMADNÉ UBYTOVÁNÍ"
    ''' <summary>
    ''' Checks in the listed 'R' rows, adds automatic services dated now, and requests payment for
    ''' each payer whose type-1 balance plus open requests falls short of the required deposit. It
    ''' returns True once the reloaded rows come back. Unlike ZmenStavUbytovaniNaUbytovan, it adds
    ''' no IDPokoje condition.
    ''' </summary>
    Friend Shared Function HromadneUbytujRezervace(ByVal RezervaceIDs As String) As Boolean

        Dim sqlComm As New StringBuilder
        Dim ZmeneneUbytovani As DataTable
        Dim SystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim Filter As String

        If String.IsNullOrEmpty(RezervaceIDs) Then RezervaceIDs = "''"
        Filter = "U.ID IN(" & RezervaceIDs & ")"

        sqlComm.AppendLine("DECLARE @PocetDni AS INT = " & clsParametr.Hotel.KauceMaxPocetDni.Hodnota)
        sqlComm.AppendLine("DECLARE @Procenta AS MONEY = " & clsParametr.Hotel.KauceProcenta.Hodnota)
        sqlComm.AppendLine("DECLARE @Logged AS SMALLINT = " & Logged)
        sqlComm.AppendLine("")
        ' The per-night price is CenaZaNocRucne, or Cena divided by nights, which is NULL for zero
        ' nights. The deposit is TOS.Kauce when set. Otherwise it is the per-night price times
        ' min(nights, @PocetDni) times @Procenta/100. For example, 3000 over 10 nights is 300 per
        ' night, which with PocetDni 30 and Procenta 50 gives 1500. 12000 over 40 nights gives
        ' 300×30×0.5 = 4500.
        sqlComm.AppendLine("SELECT U.ID, ISNULL(U.IDKlientiPlatce, U.IDKlienti) AS Platce, U.Zacatek, U.Konec, ISNULL(KON.Konto, 0) AS Konto, " & _
                           "ISNULL(U.CenaZaNocRucne, (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0))) AS CenaZaNoc, " & _
                           "CASE WHEN TOS.Kauce IS NOT NULL THEN TOS.Kauce WHEN DATEDIFF(D, U.Zacatek, U.Konec)<@PocetDni THEN ISNULL(U.CenaZaNocRucne, (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0)))*DATEDIFF(D, U.Zacatek, U.Konec)*(@Procenta/100) ELSE ISNULL(U.CenaZaNocRucne, (U.Cena/NULLIF(DATEDIFF(d, U.Zacatek, U.Konec), 0)))*@PocetDni*(@Procenta/100) END AS PozadovanaKauce, " & _
                           "ISNULL(PNU.Castka, 0) AS Pozadavky")
        ' The snapshot is taken before the state-change text appended below, because it selects
        ' only rows still in state 'R'.
        sqlComm.AppendLine("INTO #TmpUbytovani")
        sqlComm.AppendLine("FROM Ubytovani U")
        sqlComm.AppendLine("INNER JOIN TypyOsob TOS ON TOS.ID=U.IDTypyOsob")
        sqlComm.AppendLine("INNER JOIN " & SystemCatalog & ".dbo.Klienti K ON K.ID=ISNULL(U.IDKlientiPlatce, U.IDKlienti)")
        sqlComm.AppendLine("LEFT JOIN " & SystemCatalog & ".dbo.Konta KON ON KON.IDKlienti=K.ID AND KON.IDTypyKont=1")
        ' Pozadavky sums the payer's open type-1 payment requests: those not cancelled, not
        ' processed and with Inkasovat=0. These requests count toward the deposit.
        sqlComm.AppendLine("OUTER APPLY (	SELECT SUM(PNUhr.Castka) AS Castka")
        sqlComm.AppendLine("				FROM " & SystemCatalog & ".dbo.PozadavkyNaUhrady PNUhr")
        sqlComm.AppendLine("				WHERE PNUhr.IDKlienti=ISNULL(U.IDKlientiPlatce, U.IDKlienti) AND PNUhr.IDTypyKont=1 AND PNUhr.Zruseno IS NULL AND PNUhr.Zpracovano IS NULL AND PNUhr.Inkasovat=0) PNU")
        sqlComm.AppendLine("WHERE U.IDkTypyUbytovani='R' AND " & Filter)
        sqlComm.AppendLine("")

        sqlComm.Append(ZmenStavUbytovaniNaUbytovanDotaz(Filter))
        sqlComm.AppendLine(AutomatickeSluzbyVlozeniDotaz("GetDate()", Filter))
        sqlComm.AppendLine("")
        ' Each column's MAX is taken on its own per payer, so a payer with stays requiring 1500
        ' and 4500 gets 4500, not 6000.
        sqlComm.AppendLine("SELECT Platce, MAX(Konto) AS Konto, MAX(PozadovanaKauce) AS PozadovanaKauce, MAX(Pozadavky) AS Pozadavky")
        sqlComm.AppendLine("INTO #TmpVkladanePozadavky")
        sqlComm.AppendLine("FROM #TmpUbytovani")
        sqlComm.AppendLine("GROUP BY Platce")
        sqlComm.AppendLine("")
        sqlComm.AppendLine("--vložím požadavek na úhradu ubytováním, které nemají dostatečnou ubytovací kauci")
        sqlComm.AppendLine("INSERT INTO " & SystemCatalog & ".dbo.PozadavkyNaUhrady (IDKlienti, IDTypyKont, Inkasovat, TerminSplatnosti, Popis, Castka, Zmenil, Zmeneno)")
        ' Requests only the shortfall. For example, a required 4500 with Konto 1000 and Pozadavky
        ' 500 gives a request for 3000. When PozadovanaKauce is NULL, the WHERE comparison is not
        ' true and no row is inserted.
        sqlComm.AppendLine("SELECT Platce, 1, 0, GETDATE(), '" & GRS(4965) & "', PozadovanaKauce-Konto-Pozadavky, @Logged, GETDATE()")
        sqlComm.AppendLine("FROM #TmpVkladanePozadavky")
        sqlComm.AppendLine("WHERE (Konto + Pozadavky) < PozadovanaKauce")
        sqlComm.AppendLine("")
        sqlComm.AppendLine("DROP TABLE #TmpUbytovani")
        sqlComm.AppendLine("DROP TABLE #TmpVkladanePozadavky")
        ' @ZmenenaUbytovani is not declared in this method's own text. The batch depends on the
        ' appended fragments to declare and fill it.
        sqlComm.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @ZmenenaUbytovani)")

        ZmeneneUbytovani = RemoteDB.SQL(sqlComm.ToString, New clsSQLDatabase.QueryParams With {.Transaction = True, .XActAbort = True})
        'pokud proběhl dotaz vrátím true, jinak false
        If Not ZmeneneUbytovani Is Nothing Then
            ' Only the rows returned by the reload command are refreshed in the shared
            ' accommodation cache.
            TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(ZmeneneUbytovani)
            Return True
        Else
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Returns the IDs from the list whose row is currently in state 'U', without duplicates. The
    ''' list is empty when nothing matches or the query returns Nothing. There is no As clause, so
    ''' callers receive it typed as Object.
    ''' </summary>
    Friend Shared Function VratIDsUbytovani(ByVal IDs As String)

        If String.IsNullOrEmpty(IDs) Then IDs = "''"

        Dim SqlCmd As New StringBuilder
        Dim SeznamIDs As New List(Of Integer)

        SqlCmd.AppendLine("SELECT DISTINCT ID")
        SqlCmd.AppendLine("FROM Ubytovani")
        SqlCmd.AppendLine("WHERE IDkTypyUbytovani='U' AND ID IN (" & IDs & ")")

        Dim Ubytovani As DataTable = HotelDB.RemoteDB.SQL(SqlCmd.ToString)

        If Not Ubytovani Is Nothing AndAlso Ubytovani.Rows.Count > 0 Then
            For Each UbytovaniRadka As DataRow In Ubytovani.Rows
                SeznamIDs.Add(CInt(UbytovaniRadka("ID")))
            Next
        End If

        Return SeznamIDs

    End Function

    ''' <summary>
    ''' Same as VratIDsUbytovani but keeps only rows in state 'R'.
    ''' </summary>
    Friend Shared Function VratIDsRezervaci(ByVal IDs As String)

        If String.IsNullOrEmpty(IDs) Then IDs = "''"

        Dim SqlCmd As New StringBuilder
        Dim SeznamIDs As New List(Of Integer)

        SqlCmd.AppendLine("SELECT DISTINCT ID")
        SqlCmd.AppendLine("FROM Ubytovani")
        SqlCmd.AppendLine("WHERE IDkTypyUbytovani='R' AND ID IN (" & IDs & ")")

        Dim Ubytovani As DataTable = HotelDB.RemoteDB.SQL(SqlCmd.ToString)

        If Not Ubytovani Is Nothing AndAlso Ubytovani.Rows.Count > 0 Then
            For Each UbytovaniRadka As DataRow In Ubytovani.Rows
                SeznamIDs.Add(CInt(UbytovaniRadka("ID")))
            Next
        End If

        Return SeznamIDs

    End Function

    ''' <summary>
    ''' Nastaví všem rezervacím splňujícím Where stav na ubytován a u všech přidá zadané automatické služby
    ''' </summary>
    Friend Shared Sub ZmenStavUbytovaniNaUbytovan(ByVal Where As String, ByVal VkladatAutomatickeSluzby As Boolean)

        Dim SqlCmd As New StringBuilder
        Dim DalsiUbytovani As DataTable

        ' Without the VyuctovatBezPokoje permission, rows with no room are excluded. The
        ' parentheses keep an OR inside Where bound: "A OR B" becomes "(A OR B) AND U.IDPokoje IS
        ' NOT NULL".
        If Not clsOpravneni.Hotel.VyuctovatBezPokoje Then Where = "(" & Where & ") AND U.IDPokoje IS NOT NULL"

        SqlCmd.Append(ZmenStavUbytovaniNaUbytovanDotaz(Where))

        If VkladatAutomatickeSluzby Then SqlCmd.AppendLine(AutomatickeSluzbyVlozeniDotaz("GetDate()", Where))

        ' Reloads only the rows listed in @ZmenenaUbytovani, and those rows then replace their
        ' entries in the shared cache.
        SqlCmd.AppendLine(TableBasedCollection(Of clsUbytovani, Integer).LoadCommandForAllMembers() & " AND ID IN (SELECT ID FROM @ZmenenaUbytovani)")

        DalsiUbytovani = HotelDB.RemoteDB.SQL(SqlCmd.ToString)
        TableBasedCollection(Of clsUbytovani, Integer).UpdateSharedTable(DalsiUbytovani)

    End Sub

    ''' <summary>
    ''' Shorthand that always inserts the automatic services.
    ''' </summary>
    Friend Shared Sub ZmenStavUbytovaniNaUbytovan(ByVal Where As String)
        ZmenStavUbytovaniNaUbytovan(Where, True)
    End Sub

End Class
