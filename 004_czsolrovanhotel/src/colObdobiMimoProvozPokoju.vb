' Collection of out-of-service periods keyed by Integer. Its shared helpers either build filtered
' views over the shared table or call HotelDB. After each bulk change, they push the returned rows
' into the shared table.
Imports cz.solrovan.common
Imports cz.solrovan.common.clsSQLDatabase
Imports cz.solrovan.sys
Imports System.Data.SqlClient
Imports cz.solrovan.hotel.sitMPP

Public Class colObdobiMimoProvozPokoju
    Inherits TableBasedCollection(Of clsObdobiMimoProvozPokoje, Integer)

    Public Shared Function DejMimoProvozPokoje(Pokoj As clsPokoj) As vcolObdobiMimoProvozPokoju
        Return New vcolObdobiMimoProvozPokoju(Pokoj)
    End Function

    ''' <summary>
    ''' Asks the database for the periods, whereas DejMiMoProvozVObdobi2 filters rows that are
    ''' already in memory.
    ''' </summary>
    Public Shared Function DejMiMoProvozVObdobi(Pokoj As clsPokoj, DatumOd As Date, DatumDo As Date) As colObdobiMimoProvozPokoju
        Return HotelDB.DejMimoProvozVObdobi(Pokoj.ID, DatumOd, DatumDo)
    End Function

    ''' <summary>
    ''' Uses a strict overlap test, Zacatek&lt;DatumDo and Konec&gt;DatumOd, so periods that only
    ''' touch the range are excluded. For example, a period 1–5 checked against 5–10 fails because
    ''' Konec 5 &gt; 5 is false. The result is sorted by Zacatek.
    ''' </summary>
    Public Shared Function DejMiMoProvozVObdobi2(Pokoj As clsPokoj, DatumOd As Date, DatumDo As Date) As vcolObdobiMimoProvozPokoju
        Return New vcolObdobiMimoProvozPokoju("Zruseno IS NULL AND IDPokoje=" & NotNullFiltr(Pokoj.ID) & " AND Zacatek<" & _
                        NotNullFiltr(DatumDo) & " AND Konec>" & NotNullFiltr(DatumOd), "Zacatek")
    End Function

    ''' <summary>
    ''' Merges the rows returned by HotelDB into the shared table, so open collections and views see
    ''' the new periods.
    ''' </summary>
    Public Shared Sub NastavMimoProvozHromadne(IDcka As List(Of String), Zacatek As Date, Konec As Date)
        Dim dt As DataTable = HotelDB.NastavMimoProvozHromadne(IDcka, Zacatek, Konec)
        colObdobiMimoProvozPokoju.UpdateSharedTable(dt)
    End Sub

    Public Shared Sub ZrusMimoProvozHromadne(IDcka As List(Of String), Zacatek As Date, Konec As Date)
        Dim dt As DataTable = HotelDB.ZrusMimoProvozHromadne(IDcka, Zacatek, Konec)
        colObdobiMimoProvozPokoju.UpdateSharedTable(dt)
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty collection when HotelDB reports no colliding rooms.
    ''' </summary>
    Public Shared Function DejKolizeMimoProvozHromadne(IDcka As List(Of String), Zacatek As Date, Konec As Date) As colPokoje
        Dim dt = HotelDB.ZkontrolujKolizeMimoProvozHromadne(IDcka, Zacatek, Konec)
        If dt.Rows.Count > 0 Then
            Return New colPokoje(dt)
        End If
        Return Nothing
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
