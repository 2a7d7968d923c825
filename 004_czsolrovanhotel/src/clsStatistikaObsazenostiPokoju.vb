Imports System.Data
Imports System.Data.SqlClient
Imports cz.solrovan.common

''' <summary>
''' Room occupancy for one date range, loaded once and then updated room by room.
''' </summary>
Public Class clsStatistikaObsazenostiPokoju
    Private ReadOnly mStatistika As DataTable = Nothing
    Private mZacatek As Date
    Private mKonec As Date


    Public Sub New(ByVal Zacatek As Date, ByVal Konec As Date)
        ' DataRowCollection.Find throws without a primary key, so this table needs one on the room
        ' ID.
        mStatistika = HotelDB.StatistikaObsazenostiPokoju(Zacatek, Konec, Nothing)
        mZacatek = Zacatek
        mKonec = Konec
    End Sub

    Public Structure InformaceOObsazenosti
        Public ObsazenoMuzi As Int16
        Public ObsazenoZeny As Int16
        Public ObsazenoUFON As Int16
        Public NeobsazeneLuzko As Int16 'pocet Muzu+Zen je mensi nez pocet obsazenych luzek + neni obsazeno nic. Samo pokud
        Public PrazdnychLuzek As Int16  'celkovy pocet prazdnych luzek (obsazene=0)
        Public NeobsazeneLuzkoNavic As Int16 'pocet Muzu+Zen je vice nez pocet luzek
        Public PristylkaMuzi As Int16
        Public PristylkaZeny As Int16
        Public PristylkaUFON As Int16
    End Structure

    Public Function DejInformaceOObsazenosti(ByVal Pokoj As clsPokoj) As InformaceOObsazenosti
        Dim Informace As New InformaceOObsazenosti

        'najdem radek ve statistice
        Dim Radek As DataRow = mStatistika.Rows.Find(Pokoj.ID)

        ' A room with no row counts all its beds as empty and every other field as zero.
        If Radek Is Nothing Then
            Informace.PrazdnychLuzek = Pokoj.PocetLuzek
        Else
            'prazdne luzko
            Informace.PrazdnychLuzek = Pokoj.PocetLuzek - Radek("Obsazeno")
            If Informace.PrazdnychLuzek < 0 Then Informace.PrazdnychLuzek = 0

            'neobsazene luzko , tj. akt pokoj, pocet luzek, ale obsazeno neco jineho, 
            Informace.NeobsazeneLuzko = Radek("Obsazeno") - (Radek("PocetM") + Radek("PocetZ"))
            If Informace.NeobsazeneLuzko < 0 Then

                Informace.ObsazenoUFON = -Informace.NeobsazeneLuzko
                Informace.NeobsazeneLuzko = 0
            End If

            'v využití pokoje
            Informace.ObsazenoMuzi = Radek("PocetM") - Informace.ObsazenoUFON
            Informace.ObsazenoZeny = Radek("PocetZ") - Informace.ObsazenoUFON


            'v využití přistýlek v ubytování
            Informace.PristylkaUFON = (Radek("PocetMPrist") + Radek("PocetZPrist")) - Radek("ObsazenoPrist")
            ' Floored at zero when fewer extra-bed guests are counted than ObsazenoPrist.
            If Informace.PristylkaUFON < 0 Then Informace.PristylkaUFON = 0
            Informace.PristylkaMuzi = Radek("PocetMPrist") - Informace.PristylkaUFON
            Informace.PristylkaZeny = Radek("PocetZPrist") - Informace.PristylkaUFON


        End If

        Return Informace
    End Function

    ''' <summary>Nyní aktualizuje pouze interní DataTabulku bez aktualizace vyuziti pokoje v kolekci</summary>
    ''' <param name="Pokoj"></param>
    ''' <remarks></remarks>
    Public Sub AktualizujStatistikuPokoje(ByVal Pokoj As clsPokoj)
        Dim TabStatistikaOPokoji As DataTable = HotelDB.StatistikaObsazenostiPokoju(mZacatek, mKonec, Pokoj.ID)

        ' When the room has no row, a missing row or a failed removal is ignored.
        If TabStatistikaOPokoji.Rows.Count = 0 Then
            'smazeme z puvodni statistiky - pokoj pravděpodobně přestal bejt aktivní
            Try
                mStatistika.Rows.Remove(mStatistika.Rows.Find(Pokoj.ID))
            Catch ex As Exception

            End Try
        Else
            'merge temp table with mStatistika
            mStatistika.Merge(TabStatistikaOPokoji)

        End If

        ' Called in both branches, so the room is notified after removal as well as after an
        ' update.
        Pokoj.OnObsazenostChanged(Me)
    End Sub
End Class
