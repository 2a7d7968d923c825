Imports cz.solrovan.common

''' <summary>
''' Jeden řádek tabulky Pripojeni (Test, Param, Value). Param a Value jsou uložené zakódované
''' (clsSifrovani.EncryptAES), zvláštní řádky "DataSource" a "Credentials" nesou server a přihlášení,
''' ostatní řádky katalog databáze, jejíž jméno je v Param (člen DatabazeEnum).
''' Hodnoty, které program potřebuje dřív, než tabulku přečte (server, systémový katalog, přihlášení),
''' nastavuje jádro z nastavení programu.
''' </summary>
Public Class clsPripojeni
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Member names are matched against the decoded Param with Enum.TryParse, which is
    ''' case-sensitive here, so a row whose Param is "Hotel" maps to Hotel but "hotel" does not.
    ''' Siroty is also what Databaze returns for rows that match no member.
    ''' </summary>
    Public Enum DatabazeEnum
        System
        Hotel
        Stravovani
        Sklady
        ImportExport
        Local
        Siroty
    End Enum

    ''' <summary>
    ''' Holds the decoded result of DejParamAndValue for a raw DataRow. IsSpecial marks the
    ''' DataSource and Credentials rows, which carry server and login rather than a catalog.
    ''' </summary>
    Public Class ParamValuePair
        Public Param As String
        Public Value As String
        Public IsSpecial As Boolean
    End Class

#Region "Nastavení programu"
    ''' <summary>
    ''' Every shared setting starts as "" and can only be changed through the Friend setters. An
    ''' empty value means "not set", and the Actual*, LocalCatalog and LocalCredentials getters use
    ''' that to decide when to fall back.
    ''' </summary>
    Private Shared mServerName As String = ""
    Private Shared mServerNameTest As String = ""
    Private Shared mServerAddress As String = ""
    Private Shared mServerAddressTest As String = ""
    Private Shared mSystemCatalog As String = ""
    Private Shared mLocalCatalog As String = ""
    Private Shared mDBUserName As String = ""
    Private Shared mDBPassword As String = ""
    Private Shared mDBUserNameTest As String = ""
    Private Shared mDBPasswordTest As String = ""
    Private Shared mNotLoggedCredentials As String = ""
    Private Shared mLocalCredentials As String = ""

    Public Shared Property ServerName As String
        Get
            Return mServerName
        End Get
        Friend Set(value As String)
            mServerName = value
        End Set
    End Property

    Public Shared Property ServerNameTest As String
        Get
            Return mServerNameTest
        End Get
        Friend Set(value As String)
            mServerNameTest = value
        End Set
    End Property

    Public Shared Property ServerAddress As String
        Get
            Return mServerAddress
        End Get
        Friend Set(value As String)
            mServerAddress = value
        End Set
    End Property

    Public Shared Property ServerAddressTest As String
        Get
            Return mServerAddressTest
        End Get
        Friend Set(value As String)
            mServerAddressTest = value
        End Set
    End Property

    Public Shared Property SystemCatalog As String
        Get
            Return mSystemCatalog
        End Get
        Friend Set(value As String)
            mSystemCatalog = value
        End Set
    End Property

    ''' <summary>Katalog lokální databáze; bez nastavení se vezme z řádku Local tabulky Pripojeni.</summary>
    Public Shared Property LocalCatalog As String
        Get
            ' A configured value wins. Otherwise the Local row of the non-test catalogs is read
            ' (Test = False) even in test mode, because test mode derives its name by appending
            ' "_Demo". Example: a Local row "Ubyt" gives LocalCatalog "Ubyt" and LocalTestCatalog
            ' "Ubyt_Demo".
            If mLocalCatalog <> "" Then Return mLocalCatalog
            Return DejKatalog(DatabazeEnum.Local, False)
        End Get
        Friend Set(value As String)
            mLocalCatalog = value
        End Set
    End Property

    ''' <summary>Testovací lokální databáze má ke jménu přidáno "_Demo" (viz colPripojeni.DejConnectionString).</summary>
    Public Shared ReadOnly Property LocalTestCatalog As String
        Get
            Return LocalCatalog & "_Demo"
        End Get
    End Property

    Public Shared Property DBUserName As String
        Get
            Return mDBUserName
        End Get
        Friend Set(value As String)
            mDBUserName = value
        End Set
    End Property

    Public Shared Property DBPassword As String
        Get
            Return mDBPassword
        End Get
        Friend Set(value As String)
            mDBPassword = value
        End Set
    End Property

    Public Shared Property DBUserNameTest As String
        Get
            Return mDBUserNameTest
        End Get
        Friend Set(value As String)
            mDBUserNameTest = value
        End Set
    End Property

    Public Shared Property DBPasswordTest As String
        Get
            Return mDBPasswordTest
        End Get
        Friend Set(value As String)
            mDBPasswordTest = value
        End Set
    End Property

    ''' <summary>Připojuje se za "User ID=", tedy "jméno;Password=heslo".</summary>
    Public Shared Property NotLoggedCredentials As String
        Get
            Return mNotLoggedCredentials
        End Get
        Friend Set(value As String)
            mNotLoggedCredentials = value
        End Set
    End Property

    Public Shared Property LocalCredentials As String
        Get
            ' With no local credentials configured, the local database uses the same login as the
            ' not-logged connection.
            If mLocalCredentials <> "" Then Return mLocalCredentials
            Return mNotLoggedCredentials
        End Get
        Friend Set(value As String)
            mLocalCredentials = value
        End Set
    End Property
#End Region

#Region "Katalogy podle režimu"
    Private Shared ReadOnly Property TestMode As Boolean
        Get
            ' Read from the core on every access, so all mode-dependent getters follow a mode
            ' change without any caching here.
            Return clsJadroISKAM.GetJadro.TestMode
        End Get
    End Property

    Private Shared Function DejKatalog(Databaze As DatabazeEnum, Test As Boolean) As String
        ' Takes the first row of the given mode's catalogs whose Databaze matches. It returns ""
        ' when there is no such row, and decodes the value again on each call.
        Dim p As clsPripojeni = colPripojeni.Catalogs(Test).FirstOrDefault(Function(c) c.Databaze = Databaze)
        If p Is Nothing Then Return ""
        Return p.ValueDecoded
    End Function

    Public Shared ReadOnly Property ActualServerName As String
        Get
            ' The test server name is used only in test mode and only when it is non-empty.
            ' Otherwise the normal name is returned, so a missing test setting silently falls back
            ' to the production server.
            Return If(TestMode AndAlso mServerNameTest <> "", mServerNameTest, mServerName)
        End Get
    End Property

    Public Shared ReadOnly Property ActualSystemCatalog As String
        Get
            ' Here the table row takes precedence over the setting, which is the opposite of
            ' LocalCatalog. Example: in test mode with no test System row, k is "" and the
            ' configured SystemCatalog is returned.
            Dim k As String = DejKatalog(DatabazeEnum.System, TestMode)
            Return If(k = "", mSystemCatalog, k)
        End Get
    End Property

    Public Shared ReadOnly Property ActualLocalCatalog As String
        Get
            Return If(TestMode, LocalTestCatalog, LocalCatalog)
        End Get
    End Property

    Public Shared ReadOnly Property HotelCatalog As String
        Get
            ' Unlike the System catalog, these have no configured fallback. A missing row for the
            ' current mode gives "".
            Return DejKatalog(DatabazeEnum.Hotel, TestMode)
        End Get
    End Property

    Public Shared ReadOnly Property StravovaniCatalog As String
        Get
            Return DejKatalog(DatabazeEnum.Stravovani, TestMode)
        End Get
    End Property

    Public Shared ReadOnly Property SkladyCatalog As String
        Get
            Return DejKatalog(DatabazeEnum.Sklady, TestMode)
        End Get
    End Property

    Public Shared ReadOnly Property ImportExportCatalog As String
        Get
            Return DejKatalog(DatabazeEnum.ImportExport, TestMode)
        End Get
    End Property

    ''' <summary>Databáze aktuálního režimu s katalogem; klíč je zároveň jménem připojení.</summary>
    Public Shared ReadOnly Property SeznamDatabazi As IEnumerable(Of KeyValuePair(Of DatabazeEnum, String))
        Get
            ' Only rows passing JeDatabaze are included, so DataSource, Credentials and
            ' unrecognised Param values are skipped. ToList makes a snapshot, so the catalogs are
            ' decoded once per access rather than on each enumeration.
            Return colPripojeni.Catalogs(TestMode).Where(Function(p) p.JeDatabaze).Select(Function(p) New KeyValuePair(Of DatabazeEnum, String)(p.Databaze, p.ValueDecoded)).ToList
        End Get
    End Property
#End Region

    Public Shared Function DejParamAndValue(ByVal Radek As DataRow) As ParamValuePair
        Dim Vysledek As New ParamValuePair
        ' Works on a raw DataRow, so it can decode rows without going through the collection.
        Vysledek.Param = Dekoduj(Radek("Param"))
        Vysledek.Value = Dekoduj(Radek("Value"))
        Vysledek.IsSpecial = JeZvlastni(Vysledek.Param)
        Return Vysledek
    End Function

    Private Shared Function Dekoduj(Hodnota As Object) As String
        ' Nothing, DBNull and "" all give "" without calling DecryptAES, so an empty column
        ' decodes to an empty string.
        If Hodnota Is Nothing OrElse IsDBNull(Hodnota) OrElse CStr(Hodnota) = "" Then Return ""
        Return clsSifrovani.DecryptAES(CStr(Hodnota))
    End Function

    Private Shared Function JeZvlastni(Param As String) As Boolean
        ' Exact, case-sensitive comparison on the already decoded Param.
        Return Param = "DataSource" OrElse Param = "Credentials"
    End Function

#Region "Řádek"
    Public ReadOnly Property ID As Int16
        Get
            Return Me("ID")
        End Get
    End Property

    Public ReadOnly Property Test As Boolean
        Get
            ' CBool on a DBNull value throws, so the Test column must always be filled.
            Return CBool(Me("Test"))
        End Get
    End Property

    Public ReadOnly Property ParamDecoded As String
        Get
            ' Decoded on every access. Properties that read it repeatedly, such as IsSpecial and
            ' Databaze, each decrypt again.
            Return Dekoduj(Me("Param"))
        End Get
    End Property

    Public ReadOnly Property ValueDecoded As String
        Get
            Return Dekoduj(Me("Value"))
        End Get
    End Property

    Public ReadOnly Property IsSpecial As Boolean
        Get
            Return JeZvlastni(ParamDecoded)
        End Get
    End Property

    ''' <summary>Řádek katalogu, jehož Param je členem DatabazeEnum (jen takový má smysl registrovat jako připojení).</summary>
    Public ReadOnly Property JeDatabaze As Boolean
        Get
            Dim d As DatabazeEnum
            ' Uses the same condition as Databaze, so a row is a database exactly when Databaze
            ' does not fall back to Siroty through failure. A row whose Param is literally
            ' "Siroty" still counts as a database.
            Return Not IsSpecial AndAlso [Enum].TryParse(ParamDecoded, d)
        End Get
    End Property

    ''' <summary>Databáze řádku podle jména v Param; řádek, který žádnou databází není (JeDatabaze False), vrátí Siroty.</summary>
    Public ReadOnly Property Databaze As DatabazeEnum
        Get
            Dim d As DatabazeEnum
            ' Examples: "Sklady" returns Sklady; "Credentials" is special and returns Siroty;
            ' "Neznamy" fails TryParse and returns Siroty.
            If Not IsSpecial AndAlso [Enum].TryParse(ParamDecoded, d) Then Return d
            Return DatabazeEnum.Siroty
        End Get
    End Property
#End Region

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As New DataRowBasedObject.LoadParams
        ' The table is read through the "System" connection. UpravLoadParams is called last, so an
        ' override there can replace any value set above.
        LP.LoadCommandForAllMembers = "SELECT * FROM Pripojeni WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT * FROM Pripojeni"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
        LP.ConnectionName = "System"
        LP.TableName = "Pripojeni"
        LP.HasValue = True
        LP.HasColumnZmenil = False
        LP.HasColumnZmeneno = False
        LP.CollectionName = "colPripojeni"
        UpravLoadParams(LP)
        Return LP
    End Function

    ''' <summary>
    ''' Required by the collection, which creates items itself. Code should obtain rows through
    ''' colPripojeni.GetItem instead.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

End Class
