' Offers shared lookups of clients over the shared clsKlient table cache and loads missing rows
' from the database on demand. Each DejKlienta method filters the cached table first. On a miss it
' asks UpdateSharedTable for matching rows, filters again, and returns the first hit through
' GetItem, or Nothing. The shared constructor subscribes NactenaDataProSQLKolekci to the signaler,
' so any table loaded for another SQL collection pulls in, in batches, the clients its IDKlienti
' columns refer to. vcolKlienti is the view of clients with no Zruseno value, sorted by Prijmeni.
Imports cz.solrovan.common

''' <summary>
''' Kolekce zákazníků
''' </summary>
''' <remarks></remarks>
Public Class colKlienti
    Inherits TableBasedCollection(Of clsKlient, Integer)

    ''' <summary>
    ''' Runs once per type, before the first use of any shared member, so the handler is attached
    ''' only once.
    ''' </summary>
    Shared Sub New()

        AddHandler clsSystemSignaler.GetSignaler.NactenaDataProSQLKolekci, AddressOf NactenaDataProSQLKolekci

    End Sub

    ''' <summary>
    ''' Has no body; calling it only forces the shared constructor above to run if it has not yet
    ''' run.
    ''' </summary>
    Public Shared Sub DoNothing()
    End Sub

    ''' <summary>
    ''' The cache filter uses NotNullFiltr and the database condition uses NotNull. When several
    ''' rows match, the first one found is returned.
    ''' </summary>
    Public Shared Function DejKlienta(IDIS As String) As clsKlient
        With TableBasedCollection(Of clsKlient, Integer).SharedDataTable

            Dim radek() As System.Data.DataRow = .Select("IDIS=" & clsSQLDatabase.NotNullFiltr(IDIS))

            If radek Is Nothing OrElse radek.Count = 0 Then
                TableBasedCollection(Of clsKlient, Integer).UpdateSharedTable("IDIS=" & clsSQLDatabase.NotNull(IDIS))
                radek = .Select("IDIS=" & clsSQLDatabase.NotNullFiltr(IDIS))
            End If

            If radek.Length > 0 Then
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(radek(0)("ID")))
            Else
                Return Nothing
            End If

        End With
    End Function

    Public Shared Function DejKlientaFirma(Firma As clsFirma) As clsKlient
        With TableBasedCollection(Of clsKlient, Integer).SharedDataTable

            ' The first search needs the IC in RC and the firm name, with quotes doubled and
            ' surrounded by spaces, inside Prijmeni. On a miss, the reload and the second search
            ' use the IC alone, so a row with that IC but a different name is returned then.
            Dim radek() As System.Data.DataRow = .Select("RC = " & clsSQLDatabase.NotNullFiltr(Firma.IC) & " AND Prijmeni LIKE '% " & Replace(Firma.Nazev, "'", "''") & " %'")

            If radek Is Nothing OrElse radek.Count = 0 Then
                TableBasedCollection(Of clsKlient, Integer).UpdateSharedTable("RC = " & clsSQLDatabase.NotNullFiltr(Firma.IC))
                radek = .Select("RC = " & clsSQLDatabase.NotNullFiltr(Firma.IC))
            End If

            If radek.Length > 0 Then
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(radek(0)("ID")))
            Else
                Return Nothing
            End If

        End With
    End Function


    Public Shared Function DejKlientaProVydej(ID As Integer) As clsKlient
        With TableBasedCollection(Of clsKlient, Integer).SharedDataTable

            Dim radek() As System.Data.DataRow = .Select("ID=" & clsSQLDatabase.NotNullFiltr(ID))

            If radek Is Nothing OrElse radek.Count = 0 Then
                TableBasedCollection(Of clsKlient, Integer).UpdateSharedTable("ID=" & clsSQLDatabase.NotNull(ID))
                radek = .Select("ID=" & clsSQLDatabase.NotNullFiltr(ID))
            End If

            If radek.Length > 0 Then
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(radek(0)("ID")))
            Else
                Return Nothing
            End If

        End With
    End Function

    Public Shared Function DejKlientaProBooking(Jmeno As String, Prijmeni As String) As clsKlient
        With TableBasedCollection(Of clsKlient, Integer).SharedDataTable

            ' Matches only rows whose IDIS is BOOKING with exactly this first and last name; the
            ' cache search and the reload use the same condition.
            Dim radek() As System.Data.DataRow = .Select("IDIS = 'BOOKING' AND Jmeno=" & clsSQLDatabase.NotNullFiltr(Jmeno) & " AND Prijmeni =" & clsSQLDatabase.NotNullFiltr(Prijmeni))

            If radek Is Nothing OrElse radek.Count = 0 Then
                TableBasedCollection(Of clsKlient, Integer).UpdateSharedTable("IDIS = 'BOOKING' AND Jmeno=" & clsSQLDatabase.NotNullFiltr(Jmeno) & " AND Prijmeni =" & clsSQLDatabase.NotNullFiltr(Prijmeni))
                radek = .Select("IDIS = 'BOOKING' AND Jmeno=" & clsSQLDatabase.NotNullFiltr(Jmeno) & " AND Prijmeni =" & clsSQLDatabase.NotNullFiltr(Prijmeni))
            End If

            If radek.Length > 0 Then
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(radek(0)("ID")))
            Else
                Return Nothing
            End If

        End With
    End Function

    ''' <summary>
    ''' Naimportuje do systému data o klientech
    ''' </summary>
    ''' <param name="Log">Log, kam se zaznamená výsledek této funkce</param>
    ''' <remarks></remarks>
    Public Shared Sub ImportujKlienty(Log As clsUlohaProvedena)
        ' Errors are logged rather than rethrown: Status rises by one, and the stack trace of the
        ' inner exception, or of the exception itself when there is none, goes to the log.
        Try
            'Volání uložené procedury, která zajišťuje import
            SystemDB.importujKlienty(Log.UlohaLogy.ID)
        Catch ex As Exception
            Log.Status += 1
            Log.VlozZaznam("Nastala výjimka v úloze: " & vbNewLine)
            Log.VlozZaznam(If(ex.InnerException, ex).StackTrace)
        End Try
    End Sub

    Public Shared Function DejVsechnyKlienty() As vcolKlienti
        Return New vcolKlienti
    End Function

    Public Shared Function VytvorKlientaDleNactenehoDokladu(Doklad As clsCteckaDokladu.OPStructure) As clsKlient
        Return SystemDB.VytvorKlientaDleNactenehoDokladu(Doklad)
    End Function

    Public Shared Sub NahradKlientaKlientem(Koho As clsKlient, Kym As clsKlient)
        SystemDB.NahradKlientaKlientem(Koho.ID, Kym.ID)
    End Sub

    Private Shared Sub NactenaDataProSQLKolekci(sender As Object, e As clsSystemSignaler.NactenaDataProSQLKolekciEventArgs)

        Dim KeyColumns As New List(Of String)

        For Each Column As System.Data.DataColumn In e.Table.Columns
            ' Every column whose name starts with IDKlienti counts as a client key, so a table
            ' with several such columns contributes IDs from each of them.
            If Column.ColumnName.StartsWith("IDKlienti") Then KeyColumns.Add(Column.ColumnName)
        Next

        If KeyColumns.Count = 0 Then Exit Sub

        ' The HashSet keeps each client ID once, even when many rows or columns repeat it.
        Dim Ks As New HashSet(Of Integer)

        'Naplním si kolekci klíčů
        For Each R As System.Data.DataRow In e.Table.Rows
            For Each Key As String In KeyColumns
                Dim ID = R(Key)
                'V poli musí být hodnota (na záložce se nemusí uvést žádný klíč)
                If Not IsDBNull(ID) Then
                    Ks.Add(CInt(ID))
                End If
            Next
        Next


        'Naplním si kolekci klíčů, která jsou reprezentovaná jako řádek v tabulce aby se tabulka doplnila
        Dim RowsToLoad As New List(Of String)
        For Each ID In Ks
            'Už je nahraný?
            If Not TableBasedCollection(Of clsKlient, Integer).SharedDataTable.Rows.Find(ID) Is Nothing Then Continue For

            RowsToLoad.Add(ID)

            'Po 1000 kusech otestuju
            If RowsToLoad.Count > 1000 Then
                TableBasedCollection(Of clsKlient, Integer).UpdateSharedTable("ID IN (" & Strings.Join(RowsToLoad.ToArray, ",") & ")")
                RowsToLoad.Clear()
            End If
        Next

        ' Loads the IDs left over after the last full batch.
        If RowsToLoad.Count > 0 Then
            TableBasedCollection(Of clsKlient, Integer).UpdateSharedTable("ID IN (" & Strings.Join(RowsToLoad.ToArray, ",") & ")")
            RowsToLoad.Clear()
        End If

    End Sub

    ''' <summary>
    ''' InitCollections runs before InitMeToStatic is called.
    ''' </summary>
    Sub New()
        Call InitCollection.InitCollections
        Call InitMeToStatic()

    End Sub

    Public Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolKlienti
    Inherits ViewBasedCollection(Of clsKlient, Integer)

    ''' <summary>
    ''' Friend keeps construction inside this assembly; DejVsechnyKlienty is the public way to
    ''' obtain this view.
    ''' </summary>
    Friend Sub New()
        MyBase.New("Zruseno IS NULL", "Prijmeni")
    End Sub
End Class
