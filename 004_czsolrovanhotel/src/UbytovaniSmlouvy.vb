' Wraps the UbytovaniSmlouvy table, which holds accommodation contracts tied to stays and letters.
' colUbytovaniSmlouvy is the shared collection: it builds instances from DataTables that HotelDB
' returns and runs the batch that turns pending web contract requests into letters and PDFs.
' vcolUbytovaniSmlouvy filters the active contracts of one stay. clsUbytovaniSmlouva exposes a
' single row and turns its foreign-key columns into objects looked up in other shared collections.
Imports cz.solrovan.common

Public Class colUbytovaniSmlouvy
    Inherits TableBasedCollection(Of clsUbytovaniSmlouva, Integer)

    Friend Shared Function DejSmlouvyKlienta(ByVal Klient As sys.clsKlient) As colUbytovaniSmlouvy
        Return New colUbytovaniSmlouvy(HotelDB.Smlouvy(Klient))
    End Function


    ''' <summary>
    ''' Returns a view filtered by the stay's ID; the table loaded into col is not passed to it.
    ''' </summary>
    Friend Shared Function DejSmlouvy(ByVal Ubytovani As clsUbytovani) As vcolUbytovaniSmlouvy
        Dim col As New colUbytovaniSmlouvy(HotelDB.Smlouvy(Ubytovani))
        Return New vcolUbytovaniSmlouvy(Ubytovani)
    End Function


    ''' <summary>
    ''' Errors are only logged and the method returns normally. Because HotelDB.ZpracujSmlouvyNaWeb
    ''' runs after the loop, an exception in any row means no contract in this batch is handed on.
    ''' </summary>
    Public Shared Sub GenerujSmlouvyNaWeb()
        Try
            'Zpracování smluv na web
            Dim DT As DataTable = HotelDB.NovePozadavkyNaSmlouvyWeb
            ' The IDs are stored as strings. Each row value is converted when it is added or
            ' compared, so Contains drops duplicates by their text.
            Dim ListUbytovani As New ObjectModel.ObservableCollection(Of String)
            For Each row As DataRow In DT.Rows
                If Not ListUbytovani.Contains(row("IDUbytovani")) Then
                    ListUbytovani.Add(row("IDUbytovani"))
                End If
            Next
            ' Loads every referenced stay in one query before the per-row GetItem lookups. For
            ' example, rows with IDUbytovani 5, 5 and 7 give "ID IN (5,7)". With no IDs the query
            ' is skipped, because "IN ()" is not valid SQL.
            If ListUbytovani.Count > 0 Then
                colUbytovani.NactiUbytovani("ID IN (" & String.Join(",", ListUbytovani) & ")")
            End If

            If Not DT Is Nothing AndAlso DT.Rows.Count > 0 Then
                Dim DSD As New Dictionary(Of Integer, DopisSDaty)
                For Each row As DataRow In DT.Rows
                    Dim Sablona As sys.clsDopisSablona = TableBasedCollection(Of sys.clsDopisSablona, Short).GetItem(row("IDDopisySablony"))
                    Dim Ub As clsUbytovani = TableBasedCollection(Of clsUbytovani, Integer).GetItem(row("IDUbytovani"))
                    Dim IDUbytovaniSmlouvy As Integer = row("ID")
                    With Sablona
                        ' The template gets two data objects: the stay, and the template
                        ' properties for the template's language.
                        Dim Dopis As sys.clsDopis = sys.clsDopis.GenerujDopis(Sablona, New sys.clsDataProSablonu(Sablona, New Object() {Ub, sys.clsVlastnostiProSablony.DejVlastnostiSablony(Sablona.Jazyk)}))
                        ' A PDF is requested only when a letter was generated.
                        Dim PDF() As Byte = If(Dopis Is Nothing, Nothing, clsZpracovaniDokumentu.GenerujPDFNaWeb(Dopis.DejDopis))
                        ' Rows with no letter or no PDF are left out of the dictionary, so they
                        ' are not passed to ZpracujSmlouvyNaWeb.
                        If Not PDF Is Nothing AndAlso Not Dopis Is Nothing Then
                            ' The key is the request row's ID. The same ID appearing twice would
                            ' make Add throw, and the whole batch would end in the Catch.
                            DSD.Add(IDUbytovaniSmlouvy, New DopisSDaty With {.Dopis = Dopis, .Data = PDF})
                        End If
                    End With
                Next
                HotelDB.ZpracujSmlouvyNaWeb(DSD)
            End If

        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub


    Public Shared Function VytvorUbytovaciSmlouvu(ByVal Dopis As sys.clsDopis, ByVal Ubytovani As clsUbytovani) As clsUbytovaniSmlouva
        Return HotelDB.VytvorUbytovaciSmlouvu(Dopis, Ubytovani)
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class

Public Class vcolUbytovaniSmlouvy
    Inherits ViewBasedCollection(Of clsUbytovaniSmlouva, Integer)

    Friend Sub New(ByVal Ubytovani As clsUbytovani)
        ' Keeps only contracts of this stay that have no Zruseno value, with the most recently
        ' changed first.
        MyBase.New("IDUbytovani=" & clsSQLDatabase.NotNullFiltr(Ubytovani.ID) & " AND Zruseno IS NULL", "Zmeneno DESC")
    End Sub
End Class

Public Class clsUbytovaniSmlouva
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Sets an empty first load and loading on demand. GetLoadParams calls this last, so these
    ''' settings override its TOP 0 query and LargeLoadInAdvance.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM UbytovaniSmlouvy WHERE 0=1"
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

    Public Sub PodepsatSmlouvu(ByVal Zpusob As ZpusobyPodpisu)
        HotelDB.PodepsatSmlouvu(Me, Zpusob)
    End Sub

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As LoadParams
        ' Default load settings for the shared collection. UpravLoadParams then replaces the
        ' initial-load query and the load type.
        Dim Params As New LoadParams
        Params.LoadCommandForAllMembers = "SELECT * FROM UbytovaniSmlouvy WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UbytovaniSmlouvy"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        Params.ConnectionName = "Hotel"
        Params.TableName = "UbytovaniSmlouvy"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colUbytovaniSmlouvy"
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property Dopis() As sys.clsDopis
        Get
            If Me("IDDopisy") Is Nothing Then
                Return Nothing
            Else
                ' Resolves the letter through the shared letter collection instead of loading it
                ' again.
                Return TableBasedCollection(Of sys.clsDopis, Integer).GetItem(CInt(Me("IDDopisy")))
            End If
        End Get
    End Property

    Public ReadOnly Property kZpusobyPodpisu() As ObjectModel.ReadOnlyCollection(Of sys.clsPopisEnumu(Of ZpusobyPodpisu))
        Get
            Return colZpusobyPodpisu.DejKolekci
        End Get
    End Property

    Public ReadOnly Property ZpusobyPodpisuPopis() As String
        Get
            ' SingleOrDefault throws if two descriptions share the ID. It returns Nothing when
            ' none matches, and then the property returns an empty string.
            Dim Popis As sys.clsPopisEnumu(Of ZpusobyPodpisu) = kZpusobyPodpisu.SingleOrDefault(Function(f) f.ID = IDkZpusobyPodpisu)
            If Popis IsNot Nothing Then
                Return Popis.Popis
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property IDkZpusobyPodpisu() As ZpusobyPodpisu
        Get
            ' Asc takes the character code of the first character in the stored value and converts
            ' it to the enum. MaximalniDelka reports a length of 1 for this column.
            Return Asc(Me("IDkZpusobyPodpisu"))
        End Get
    End Property

    Public ReadOnly Property Ubytovani() As clsUbytovani
        Get
            If Me("IDUbytovani") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUbytovani, Integer).GetItem(CInt(Me("IDUbytovani")))
            End If
        End Get
    End Property

    Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As sys.clsUzivatel)
            ' Clearing the user writes DBNull so the column becomes NULL; otherwise the user's ID
            ' is stored.
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property Podepsano() As Date?
        Get
            Return CType(Me("Podepsano"), Date?)
        End Get
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            ' The column is written only when MenimHodnotuPropertky returns True for the new
            ' value.
            If Me.MenimHodnotuPropertky("Zruseno", value) Then
                Me("Zruseno") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps a changed column to the properties that read it. IDkZpusobyPodpisu feeds both the enum
    ''' value and its description, so it maps to both names. Unlisted columns map to a property of
    ''' the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDDopisy"
                Return New String() {"Dopis"}
            Case "IDkZpusobyPodpisu"
                Return New String() {"IDkZpusobyPodpisu", "ZpusobyPodpisuPopis"}
            Case "IDUbytovani"
                Return New String() {"Ubytovani"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' Reports the maximum lengths of string columns, for example for input limits; one shared
    ''' instance serves all rows.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkZpusobyPodpisu() As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
End Class
