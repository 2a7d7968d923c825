Partial Friend Class SystemDB
    Inherits DBBase

    ''' <summary>
    ''' Instances can never be created, because the constructor always throws, so every member of
    ''' the class is used through Shared calls.
    ''' </summary>
    Private Sub New()
        Throw New NotImplementedException("SystemDB má mít jen sdílené metody")
    End Sub

    ''' <summary>
    ''' Picks the catalog set for TestMode and finds the single entry whose Databaze equals the
    ''' requested kind. If no entry matches, it returns an empty string. If more than one entry
    ''' matches, SingleOrDefault throws. Otherwise it returns the entry's ValueDecoded.
    ''' </summary>
    Private Shared Function DejNazevDatabaze(ByVal Pripojeni As clsPripojeni.DatabazeEnum, ByVal TestMode As Boolean) As String
        Dim c As clsPripojeni = colPripojeni.Catalogs(TestMode).SingleOrDefault(Function(clsPripojeni) clsPripojeni.Databaze = Pripojeni)
        If c Is Nothing Then Return ""
        Return c.ValueDecoded
    End Function

    ''' <summary>
    ''' This is the cached connection behind RemoteDB. It is shared by every Shared method in the
    ''' class that talks to the "System" database.
    ''' </summary>
    Private Shared mRemoteDB As cz.solrovan.common.clsSQLDatabase = Nothing
    ''' <summary>
    ''' The connection is created lazily on first access and then reused. If GetDatabase returns
    ''' Nothing, the field stays Nothing, so the next access calls GetDatabase again instead of
    ''' caching the failure.
    ''' </summary>
    Private Shared ReadOnly Property RemoteDB() As cz.solrovan.common.clsSQLDatabase
        Get
            If mRemoteDB Is Nothing Then
                mRemoteDB = cz.solrovan.common.clsSQLDatabase.GetDatabase("System")
            End If
            Return mRemoteDB
        End Get
    End Property

    ''' <summary>
    ''' Reads the Provoz ID of the current terminal through the core singleton on every access.
    ''' Nothing is cached here.
    ''' </summary>
    Private Shared ReadOnly Property IDProvoz() As Integer
        Get
            Return clsJadroISKAM.GetJadro.Terminal.Provoz.ID
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the "System" database is usable right now. A Closed connection is first
    ''' probed with a trivial query, and the state is then checked for Connected. Any exception,
    ''' including one raised while building RemoteDB, gives False rather than propagating.
    ''' </summary>
    Friend Shared Function MamPripojeniKSystemoveDB() As Boolean
        Try
            If RemoteDB Is Nothing Then
                Return False
            End If
            ' Only the Closed state triggers the probe. Any other state that is not Connected
            ' returns False without a connection attempt.
            If RemoteDB.State = cz.solrovan.common.clsSQLDatabase.States.Closed Then 'pokud neexistuje spojení nebo je uzaviřené
                ' SkipLogErrors stops the probe's failure from being logged, because an
                ' unreachable server is an expected outcome here. The probe's result is ignored;
                ' only the state it leaves behind matters.
                Dim qp As New cz.solrovan.common.clsSQLDatabase.QueryParams
                qp.SkipLogErrors = True
                RemoteDB.SQL("SELECT 1", qp)
            End If
            Return RemoteDB.State = cz.solrovan.common.clsSQLDatabase.States.Connected
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "Přihlášení uživatele"

    ''' <summary>
    ''' Checks a login and password against the non-cancelled users (Zrus=0) in the remote Uzivatele
    ''' table. LoginNalezen becomes True as soon as any row exists for the login, even when no
    ''' password matches. Each row's stored Guid is compared first with SHA1guid(Passwd) and then
    ''' with md5(Passwd). The first row that matches sets the ID and stops the loop.
    ''' </summary>
    Friend Shared Function OverUzivatele(ByVal Login As String, ByVal Passwd As String) As OvereniUzivateleReturn
        ' The result is built field by field with no New. IDUzivatele keeps its default value
        ' unless a password matches.
        Dim xReturn As OvereniUzivateleReturn
        xReturn.LoginNalezen = False
        xReturn.UspesnePrihlasen = False
        xReturn.Prehashovat = False
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("SELECT ID, Passwd")
        sb.AppendLine("FROM Uzivatele")
        sb.AppendLine("WHERE Zrus=0 AND Login=" & cz.solrovan.common.clsSQLDatabase.NotNull(Login))
        ' The login value is passed through NotNull while it is placed into the WHERE text.
        ' Nothing or no rows leaves all three flags False.
        Dim tb As DataTable = RemoteDB.SQL(sb.ToString)
        If Not tb Is Nothing AndAlso tb.Rows.Count > 0 Then
            For Each rw As DataRow In tb.Rows
                xReturn.LoginNalezen = True
                ' A SHA1guid match is a plain success. Prehashovat stays False because the stored
                ' hash is already in that form.
                If CType(rw.Item("Passwd"), Guid) = cz.solrovan.common.clsSifrovani.SHA1guid(Passwd) Then
                    xReturn.IDUzivatele = rw.Item("ID")
                    xReturn.UspesnePrihlasen = True
                    Exit For
                ElseIf CType(rw.Item("Passwd"), Guid) = cz.solrovan.common.clsSifrovani.md5(Passwd) Then
                    xReturn.IDUzivatele = rw.Item("ID")
                    xReturn.UspesnePrihlasen = True
                    xReturn.Prehashovat = True
                    Exit For
                End If
            Next
        End If
        Return xReturn
    End Function


#End Region

#Region "Local Database"

    ''' <summary>
    ''' This is the cached connection behind LocalDB, created on first use of "Local" and reused by
    ''' every local-database method below.
    ''' </summary>
    Private Shared mLocalDB As cz.solrovan.common.clsSQLDatabase = Nothing
    Private Shared mChybaPriPosledniSynchronizaci As Boolean? = Nothing
    Private Shared ReadOnly Property LocalDB() As cz.solrovan.common.clsSQLDatabase
        Get
            'deklarace proměnné mLocalDB není až uvnitř této property, protože pokud by timto zaniklo pripojeni
            'k databázi, mohlo by se následkem toho nespravne vykonavat cisteni spojeni
            If mLocalDB Is Nothing Then
                mLocalDB = cz.solrovan.common.clsSQLDatabase.GetDatabase("Local")
            End If
            Return mLocalDB
        End Get
    End Property

    ''' <summary>
    ''' Returns False when the "Local" connection object could not be obtained. Otherwise it defers
    ''' entirely to that object's MamPripojeni.
    ''' </summary>
    Friend Shared Function MamPripojeniKLokalniDB() As Boolean
        If LocalDB Is Nothing Then Return False
        Return LocalDB.MamPripojeni
    End Function

    ''' <summary>
    ''' Rebuilds the linked server on the local SQL Server that points at the current remote server.
    ''' It drops any existing definition together with its logins, adds it again with a credential
    ''' mapping, sets its options, and finally selects the server from sys.servers. JeVseOK is True
    ''' only when that final select returns a row. Dotaz always receives the script text, and
    ''' Odpoved receives the error chain on failure.
    ''' </summary>
    Friend Shared Function PrelinkujServerVLocalDBNasilne() As clsTestLocalDBResult
        Dim dt As DataTable
        Dim sb As New System.Text.StringBuilder
        Dim strRemoteServerName As String = clsPripojeni.ActualServerName
        Dim strRemoteSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim xReturn As New clsTestLocalDBResult
        Dim strDBUser As String
        Dim strDBPassword As String
        ' In test mode each test credential falls back to its production value independently.
        ' Example: a test user is set but the test password is empty, so the script uses the test
        ' user with the production password.
        If clsJadroISKAM.GetJadro.TestMode Then
            strDBUser = clsPripojeni.DBUserNameTest
            If strDBUser = "" Then strDBUser = clsPripojeni.DBUserName
            strDBPassword = clsPripojeni.DBPasswordTest
            If strDBPassword = "" Then strDBPassword = clsPripojeni.DBPassword
        Else
            strDBUser = clsPripojeni.DBUserName
            strDBPassword = clsPripojeni.DBPassword
        End If
        Try
            'podmínku nad existencí linkovaného serveru nahrazuji drop serveru - přinejmenším kvůli přidání droplogins
            sb.AppendLine(" IF EXISTS(SELECT *")
            sb.AppendLine("  FROM sys.servers")
            sb.AppendLine("  WHERE name=" & cz.solrovan.common.clsSQLDatabase.NotNull(strRemoteServerName) & ")")
            sb.AppendLine("  BEGIN")
            ' Dropping with droplogins also removes the login mappings. This lets the
            ' sp_addlinkedsrvlogin below start from a clean state instead of meeting a leftover
            ' mapping.
            sb.AppendLine("       EXEC master.dbo.sp_dropserver @server='" & strRemoteServerName & "', @droplogins='droplogins' ")
            sb.AppendLine("  END")

            ' The name is bracketed here but quoted as N'...' in the calls below, so it has to be
            ' valid in both forms.
            sb.AppendLine("	EXEC master.dbo.sp_addlinkedserver @server = [" & strRemoteServerName & "], @srvproduct=N'SQL Server'")
            ' Single quotes in the user name and password are doubled so they stay inside their
            ' N'...' literals. @locallogin=NULL maps every local login to this one remote account.
            sb.AppendLine("	EXEC master.dbo.sp_addlinkedsrvlogin @rmtsrvname=N'" & strRemoteServerName & "',@useself=N'False',@locallogin=NULL,@rmtuser=N'" & Replace(strDBUser, "'", "''") & "',@rmtpassword=N'" & Replace(strDBPassword, "'", "''") & "'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'collation compatible', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'data access', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'dist', @optvalue=N'false'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'pub', @optvalue=N'false'")
            sb.AppendLine("")
            ' The 'rpc' and 'rpc out' options allow stored procedures to be called across the link
            ' in both directions.
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'rpc', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'rpc out', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'sub', @optvalue=N'false'")
            sb.AppendLine("")
            ' A value of 0 for the connect timeout and the query timeout makes SQL Server use its
            ' instance-wide defaults instead of a per-link limit.
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'connect timeout', @optvalue=N'0'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'collation name', @optvalue=null")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'lazy schema validation', @optvalue=N'false'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'query timeout', @optvalue=N'0'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'use remote collation', @optvalue=N'true'")
            sb.AppendLine("")
            ' Transaction promotion lets a local transaction that calls a remote procedure become
            ' a distributed one. TestSQLDotazNaServerVTransakciLocalDB exercises that path.
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'remote proc transaction promotion', @optvalue=N'true'")
            sb.AppendLine("")
            ' Only this final result set decides success. The EXEC statements before it return no
            ' rows the code reads.
            sb.AppendLine("SELECT name FROM sys.servers WHERE name=" & cz.solrovan.common.clsSQLDatabase.NotNull(strRemoteServerName))
            sb.AppendLine("")
            dt = LocalDB.SQL(sb.ToString)
            If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
                xReturn.JeVseOK = True
            End If
        Catch ex As Exception
            ' Joins the message of the exception and of every inner exception, one per line, so
            ' the caller sees the full cause chain in Odpoved.
            Dim strError As New System.Text.StringBuilder
            strError.AppendLine(ex.Message)
            Dim chExc As Exception = ex.InnerException
            While Not (chExc Is Nothing)
                strError.AppendLine(chExc.Message)
                chExc = chExc.InnerException
            End While
            xReturn.Odpoved = strError.ToString
        Finally
            ' Setting Dotaz in Finally gives the caller the exact script, even when building or
            ' running it failed partway.
            xReturn.Dotaz = sb.ToString
        End Try
        Return xReturn

    End Function

    ''' <summary>
    ''' Runs a simple query on the local Terminaly table for the current terminal ID. JeVseOK
    ''' requires only a non-Nothing table, so an empty result still counts as OK. This test checks
    ''' that the query executes, not that the terminal row exists locally.
    ''' </summary>
    Friend Shared Function TestSQLDotazLocalDB() As clsTestLocalDBResult
        Dim dt As DataTable                             'Abych videl navrácené hodnoty z dotazu
        Dim sb As New System.Text.StringBuilder
        Dim xReturn As New clsTestLocalDBResult
        Try
            sb.AppendLine("SELECT T.ID")
            sb.AppendLine("FROM Terminaly T")
            sb.AppendLine("WHERE T.ID=" & clsJadroISKAM.GetJadro.Terminal.ID)
            dt = LocalDB.SQL(sb.ToString)
            If Not (dt Is Nothing) Then
                xReturn.JeVseOK = True
            End If
        Catch ex As Exception
            Dim strError As New System.Text.StringBuilder
            strError.AppendLine(ex.Message)
            Dim chExc As Exception = ex.InnerException
            While Not (chExc Is Nothing)
                strError.AppendLine(chExc.Message)
                chExc = chExc.InnerException
            End While
            xReturn.Odpoved = strError.ToString
        Finally
            xReturn.Dotaz = sb.ToString
        End Try
        Return xReturn

    End Function

    ''' <summary>
    ''' Queries Terminaly in the remote catalog through a four-part linked-server name from the
    ''' local connection. JeVseOK needs at least one row, so success shows that the link works and
    ''' that the current terminal exists remotely.
    ''' </summary>
    Friend Shared Function TestSQLDotazNaServerLocalDB() As clsTestLocalDBResult
        Dim dt As DataTable                             'Abych videl navrácené hodnoty z dotazu
        Dim sb As New System.Text.StringBuilder
        Dim strRemoteServerName As String = clsPripojeni.ActualServerName
        Dim strRemoteSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim xReturn As New clsTestLocalDBResult
        Try
            sb.AppendLine("SELECT T.ID")
            sb.AppendLine("FROM [" & strRemoteServerName & "].[" & strRemoteSystemCatalog & "].[dbo].[Terminaly] T")
            sb.AppendLine("WHERE T.ID=" & clsJadroISKAM.GetJadro.Terminal.ID)
            dt = LocalDB.SQL(sb.ToString)
            If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
                xReturn.JeVseOK = True
            End If
        Catch ex As Exception
            Dim strError As New System.Text.StringBuilder
            strError.AppendLine(ex.Message)
            Dim chExc As Exception = ex.InnerException
            While Not (chExc Is Nothing)
                strError.AppendLine(chExc.Message)
                chExc = chExc.InnerException
            End While
            xReturn.Odpoved = strError.ToString
        Finally
            xReturn.Dotaz = sb.ToString
        End Try
        Return xReturn
    End Function

    ''' <summary>
    ''' Runs the same linked-server query inside a distributed transaction that is then rolled back.
    ''' This shows whether distributed transactions can be opened across the link. The rollback
    ''' leaves no changes, and the rows come from the select that runs before it.
    ''' </summary>
    Friend Shared Function TestSQLDotazNaServerVTransakciLocalDB() As clsTestLocalDBResult
        Dim dt As DataTable                             'Abych videl navrácené hodnoty z dotazu
        Dim sb As New System.Text.StringBuilder
        Dim strRemoteServerName As String = clsPripojeni.ActualServerName
        Dim strRemoteSystemCatalog As String = clsPripojeni.ActualSystemCatalog
        Dim xReturn As New clsTestLocalDBResult
        Try
            sb.AppendLine("BEGIN DISTRIBUTED TRAN")
            sb.AppendLine("SELECT T.ID")
            sb.AppendLine("FROM [" & strRemoteServerName & "].[" & strRemoteSystemCatalog & "].[dbo].[Terminaly] T")
            sb.AppendLine("WHERE T.ID=" & clsJadroISKAM.GetJadro.Terminal.ID)
            sb.AppendLine("ROLLBACK TRAN")
            dt = LocalDB.SQL(sb.ToString)
            If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
                xReturn.JeVseOK = True
            End If
        Catch ex As Exception
            Dim strError As New System.Text.StringBuilder
            strError.AppendLine(ex.Message)
            Dim chExc As Exception = ex.InnerException
            While Not (chExc Is Nothing)
                strError.AppendLine(chExc.Message)
                chExc = chExc.InnerException
            End While
            xReturn.Odpoved = strError.ToString
        Finally
            xReturn.Dotaz = sb.ToString
        End Try
        Return xReturn
    End Function


    ''' <summary>
    ''' Creates the local database from scratch. It chooses the server, credentials, catalog and
    ''' file paths by TestMode, detaches any database with the same name, and creates the new one
    ''' with Czech_CI_AS collation. It adds the linked server only when it is missing, so an
    ''' existing link keeps its current credentials. An empty catalog name makes the call do
    ''' nothing, and errors are logged rather than thrown.
    ''' </summary>
    Friend Shared Sub VytvorLocalDB(ByVal TestMode As Boolean)
        Dim strLocalCatalog As String
        Dim strLocalFileData As String
        Dim strLocalFileLog As String
        Dim strRemoteServerName As String
        Dim strDBUser As String
        Dim strDBPassword As String
        Try
            'zjistení dat o pripojeni
            If TestMode Then
                ' In test mode the server, user and password each fall back to their production
                ' value when the test value is empty. The catalog and file paths always come from
                ' the test settings.
                strRemoteServerName = clsPripojeni.ServerNameTest
                If strRemoteServerName = "" Then strRemoteServerName = clsPripojeni.ServerName
                strDBUser = clsPripojeni.DBUserNameTest
                If strDBUser = "" Then strDBUser = clsPripojeni.DBUserName
                strDBPassword = clsPripojeni.DBPasswordTest
                If strDBPassword = "" Then strDBPassword = clsPripojeni.DBPassword
                strLocalCatalog = clsPripojeni.LocalTestCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogTestFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBTestFile
            Else
                strRemoteServerName = clsPripojeni.ServerName
                strDBUser = clsPripojeni.DBUserName
                strDBPassword = clsPripojeni.DBPassword
                strLocalCatalog = clsPripojeni.LocalCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBFile
            End If
            If strLocalCatalog Is Nothing OrElse strLocalCatalog = "" Then Exit Sub

            Dim sb As New System.Text.StringBuilder

            'nejprve odpojeni DB stávající
            sb.AppendLine("USE master")
            sb.AppendLine("")
            ' The script is split into batches with GO. Switching to master first matters because
            ' SQL Server will not detach a database that is the session's current database.
            sb.AppendLine("GO")
            sb.AppendLine("")
            sb.AppendLine("IF EXISTS(")
            sb.AppendLine("	SELECT name FROM sysdatabases")
            sb.AppendLine("	WHERE name=	" & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog) & "")
            sb.AppendLine("	)")
            sb.AppendLine("BEGIN")
            ' Detaching removes the database from the server but leaves its files on disk. If a
            ' file at the configured path still exists, CREATE DATABASE fails and the Catch below
            ' handles it.
            sb.AppendLine("   EXEC sp_detach_db " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog))
            sb.AppendLine("END")
            sb.AppendLine("GO")
            sb.AppendLine("")


            ' The data file starts at 4096 KB and grows by 1024 KB. The log starts at 1024 KB and
            ' grows by 10 %.
            sb.AppendLine("CREATE DATABASE [" & strLocalCatalog & "] ON  PRIMARY ")
            sb.AppendLine(" ( NAME = " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog & "_dat") & ", FILENAME = " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalFileData) & " , SIZE = 4096KB , FILEGROWTH = 1024KB )")
            sb.AppendLine(" LOG ON ")
            sb.AppendLine(" ( NAME = " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog & "_log") & " , FILENAME = " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalFileLog) & " , SIZE = 1024KB , FILEGROWTH = 10%)")
            sb.AppendLine(" COLLATE Czech_CI_AS")
            sb.AppendLine("")

            ' The IF NOT EXISTS guard leaves an existing linked server untouched.
            ' PrelinkujServerVLocalDBNasilne is the method that replaces a link with current
            ' credentials.
            sb.AppendLine(" IF NOT EXISTS(SELECT *")
            sb.AppendLine("  FROM sys.servers")
            sb.AppendLine("  WHERE name=" & cz.solrovan.common.clsSQLDatabase.NotNull(strRemoteServerName) & ")")
            sb.AppendLine("  BEGIN")
            sb.AppendLine("	EXEC master.dbo.sp_addlinkedserver @server = [" & strRemoteServerName & "], @srvproduct=N'SQL Server'")
            sb.AppendLine("	EXEC master.dbo.sp_addlinkedsrvlogin @rmtsrvname=N'" & strRemoteServerName & "',@useself=N'False',@locallogin=NULL,@rmtuser=N'" & Replace(strDBUser, "'", "''") & "',@rmtpassword=N'" & Replace(strDBPassword, "'", "''") & "'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'collation compatible', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'data access', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'dist', @optvalue=N'false'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'pub', @optvalue=N'false'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'rpc', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'rpc out', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'sub', @optvalue=N'false'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'connect timeout', @optvalue=N'0'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'collation name', @optvalue=null")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'lazy schema validation', @optvalue=N'false'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'query timeout', @optvalue=N'0'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'use remote collation', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("	EXEC master.dbo.sp_serveroption @server=N'" & strRemoteServerName & "', @optname=N'remote proc transaction promotion', @optvalue=N'true'")
            sb.AppendLine("")
            sb.AppendLine("  END")
            sb.AppendLine("")

            LocalDB.SQL(sb.ToString)
        Catch ex As Exception
            ' The error is logged under the "System" connection name, and the name is set back to
            ' "Local" afterwards. The exception is not rethrown, so the caller cannot tell that
            ' creation failed.
            cz.solrovan.common.clsLogError.ConnectionNameForLogError = "System"
            cz.solrovan.common.clsLogError.LogError(ex)
            cz.solrovan.common.clsLogError.ConnectionNameForLogError = "Local"
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the local catalog has to be re-attached by reading its registered file path
    ''' from sysdatabases. It returns False only when a row exists and its path equals the expected
    ''' data file exactly, as an ordinary VB string comparison. A missing catalog, a different path
    ''' or any error gives True.
    ''' </summary>
    Friend Shared Function JePotrebaReattachLocalDB(ByVal TestMode As Boolean)
        Try
            Dim strLocalCatalog As String
            Dim strLocalFileData As String
            Dim strLocalFileLog As String
            If TestMode Then
                strLocalCatalog = clsPripojeni.LocalTestCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogTestFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBTestFile
            Else
                strLocalCatalog = clsPripojeni.LocalCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBFile
            End If

            Dim sb As New System.Text.StringBuilder

            ' The log file path is selected but never compared. Only the primary data file path
            ' takes part in the check.
            sb.AppendLine("USE master")
            sb.AppendLine("GO")
            sb.AppendLine("")
            sb.AppendLine("SELECT filename")
            sb.AppendLine("FROM sysdatabases")
            sb.AppendLine("WHERE name = " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog))

            Dim tb As DataTable = LocalDB.SQL(sb.ToString)
            If Not tb Is Nothing AndAlso Not tb.Rows Is Nothing AndAlso tb.Rows.Count > 0 Then
                ' The first column of the first row is the filename of the catalog's primary data
                ' file. Example: a catalog attached from another folder returns that other path,
                ' so the method returns True.
                Dim strActualFileNameData As String = tb.Rows(0).Item(0).ToString
                If strActualFileNameData = strLocalFileData Then
                    'všechno ok, není potřeba
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Detaches the catalog if it is attached, then attaches it again from the configured data and
    ''' log files for TestMode. An empty catalog name makes the call do nothing. Unlike
    ''' VytvorLocalDB, errors are passed on to the caller.
    ''' </summary>
    Friend Shared Sub ReattachLocalDB(ByVal TestMode As Boolean)
        Try
            Dim strLocalCatalog As String
            Dim strLocalFileData As String
            Dim strLocalFileLog As String
            If TestMode Then
                strLocalCatalog = clsPripojeni.LocalTestCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogTestFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBTestFile
            Else
                strLocalCatalog = clsPripojeni.LocalCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBFile
            End If
            If strLocalCatalog Is Nothing OrElse strLocalCatalog = "" Then Exit Sub

            Dim sb As New System.Text.StringBuilder

            'nejprve odpojeni DB stávající
            sb.AppendLine("USE master")
            sb.AppendLine("GO")
            sb.AppendLine("")
            sb.AppendLine("IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME=" & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog) & ")")
            sb.AppendLine("EXEC sp_detach_db " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog))
            sb.AppendLine("GO")
            sb.AppendLine("")
            ' sp_attach_db takes the database name followed by the files, with the primary data
            ' file first and then the log. The files must already exist at these paths.
            sb.AppendLine("EXEC sp_attach_db " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog) & ", " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalFileData) & ", " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalFileLog))
            sb.AppendLine("GO")
            sb.AppendLine("")

            LocalDB.SQL(sb.ToString)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Only detaches the catalog, if it exists, from master, leaving its files on disk for a later
    ''' attach. An empty catalog name makes the call do nothing, and errors go to the caller.
    ''' </summary>
    Friend Shared Sub DetachLocalDB(ByVal TestMode As Boolean)
        Try
            Dim strLocalCatalog As String
            Dim strLocalFileData As String
            Dim strLocalFileLog As String
            If TestMode Then
                strLocalCatalog = clsPripojeni.LocalTestCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogTestFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBTestFile
            Else
                strLocalCatalog = clsPripojeni.LocalCatalog
                strLocalFileLog = cz.solrovan.common.clsLocalDB.LocalDBLogFile
                strLocalFileData = cz.solrovan.common.clsLocalDB.LocalDBFile
            End If
            If strLocalCatalog Is Nothing OrElse strLocalCatalog = "" Then Exit Sub

            Dim sb As New System.Text.StringBuilder

            'nejprve odpojeni DB stávající
            sb.AppendLine("USE master")
            sb.AppendLine("GO")
            sb.AppendLine("")
            sb.AppendLine("IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME=" & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog) & ")")
            sb.AppendLine("EXEC sp_detach_db " & cz.solrovan.common.clsSQLDatabase.NotNull(strLocalCatalog))
            sb.AppendLine("GO")
            sb.AppendLine("")

            LocalDB.SQL(sb.ToString)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


#End Region

End Class
