Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Datová vrstva nad System.Data.SqlClient. Jedna instance na název připojení ("System", "Hotel",
''' "Stravovani", "Local", ...); připojovací řetězce registruje sys přes InitConnection.
''' Každý příkaz si otevře vlastní spojení z poolu, takže instance lze volat z více vláken.
''' </summary>
Public Class clsSQLDatabase

    Public Enum States
        Closed = 0
        Connected = 1
    End Enum

    ''' <summary>
    ''' Stav spojení pro UI: mění se po každém příkazu kterékoliv databáze s připojovacím řetězcem.
    ''' </summary>
    Public Class ConnectionState
        Inherits clsPropertyChangedBase

        Private mState As States = States.Closed
        Public Property State As States
            Get
                Return mState
            End Get
            Set(value As States)
                If mState = value Then Return
                mState = value
                OnPropertyChanged("State")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Parametry dotazu. AddTimeStamp vloží čas serveru před provedením dotazu do
    ''' ExtendedProperties("TimeStamp") každé vrácené tabulky.
    ''' </summary>
    Public Class QueryParams
        Public Property Transaction As Boolean
        Public Property XActAbort As Boolean
        Public Property TimeOut As Integer = 30
        Public Property AddTimeStamp As Boolean
        Public Property SkipLogErrors As Boolean
        Public Property Parametry As New List(Of DbTableType)
    End Class

    ''' <summary>
    ''' Parametr dotazu předávaný mimo text příkazu (binární data); název se zapisuje s @ i bez.
    ''' </summary>
    Public Class DbTableType
        Public ReadOnly Property Nazev As String
        Public ReadOnly Property Typ As SqlDbType
        Public ReadOnly Property Hodnota As Object

        Public Sub New(Nazev As String, Hodnota As Byte())
            Me.New(Nazev, SqlDbType.VarBinary.ToString, Hodnota)
        End Sub
        Public Sub New(Nazev As String, Typ As String, Hodnota As Object)
            Me.Nazev = If(Nazev.StartsWith("@"), Nazev, "@" & Nazev)
            Me.Typ = CType([Enum].Parse(GetType(SqlDbType), Typ, True), SqlDbType)
            Me.Hodnota = Hodnota
        End Sub

        Friend Function DejParametr() As SqlParameter
            Dim p As New SqlParameter(Nazev, Typ)
            If Typ = SqlDbType.VarBinary Then p.Size = -1
            p.Value = If(Hodnota, DBNull.Value)
            Return p
        End Function
    End Class

    Private Shared ReadOnly mDatabaze As New Dictionary(Of String, clsSQLDatabase)(StringComparer.OrdinalIgnoreCase)
    Public Shared ReadOnly Property SharedConnectionState As New ConnectionState

    Private mConnectionString As String = ""
    Private mState As States? = Nothing
    Private ReadOnly mOdlozeneDotazy As New List(Of String)

    Public ReadOnly Property ConnectionName As String

    Private Sub New(ConnectionName As String)
        Me.ConnectionName = ConnectionName
    End Sub

#Region "Připojení"

    ''' <summary>
    ''' Vrací instanci pro název připojení; vytvoří ji, i když ještě nemá připojovací řetězec.
    ''' </summary>
    Public Shared Function GetDatabase(ConnectionName As String) As clsSQLDatabase
        SyncLock mDatabaze
            Dim db As clsSQLDatabase = Nothing
            If Not mDatabaze.TryGetValue(If(ConnectionName, ""), db) Then
                db = New clsSQLDatabase(If(ConnectionName, ""))
                mDatabaze.Add(db.ConnectionName, db)
            End If
            Return db
        End SyncLock
    End Function

    Public Shared Sub InitConnection(ConnectionName As String, ConnectionString As String)
        Dim db As clsSQLDatabase = GetDatabase(ConnectionName)
        db.mConnectionString = If(ConnectionString, "")
        db.mState = Nothing
    End Sub

    Public ReadOnly Property InitCatalog As String
        Get
            Return New SqlConnectionStringBuilder(mConnectionString).InitialCatalog
        End Get
    End Property

    ''' <summary>
    ''' Dokud nebyl proveden žádný příkaz, stav se zjistí otevřením spojení.
    ''' </summary>
    Public ReadOnly Property State As States
        Get
            If Not mState.HasValue Then
                Try
                    Using conn As New SqlConnection(mConnectionString)
                        conn.Open()
                    End Using
                    NastavStav(States.Connected)
                Catch ex As Exception
                    NastavStav(States.Closed)
                End Try
            End If
            Return mState.Value
        End Get
    End Property

    Public ReadOnly Property MamPripojeni As Boolean
        Get
            Return State = States.Connected
        End Get
    End Property

    ''' <summary>
    ''' Název bez připojovacího řetězce (např. "Local" bez řádku v Pripojeni) selže jen ve vlastním
    ''' volání; sdílený stav a s ním offline celého programu se řídí nastavenými připojeními serveru (ne Local).
    ''' </summary>
    Private Sub NastavStav(Stav As States)
        mState = Stav
        If mConnectionString <> "" AndAlso ConnectionName <> "Local" Then SharedConnectionState.State = Stav
    End Sub

#End Region

#Region "Dotazy"

    Public Function SQL(Command As String) As DataTable
        Return SQL(Command, New QueryParams)
    End Function
    Public Function SQL(Command As String, TimeOut As Integer) As DataTable
        Return SQL(Command, New QueryParams With {.TimeOut = TimeOut})
    End Function
    Public Function SQL(Command As String, Parametry As List(Of DbTableType), TimeOut As Integer) As DataTable
        Return SQL(Command, New QueryParams With {.Parametry = Parametry, .TimeOut = TimeOut})
    End Function
    ''' <summary>
    ''' Vrací první tabulku výsledku, Nothing když příkaz nic nevrací.
    ''' </summary>
    Public Function SQL(Command As String, Params As QueryParams) As DataTable
        Dim ds As DataSet = SQLDS(Command, Params)
        If ds.Tables.Count = 0 Then Return Nothing
        Dim dt As DataTable = ds.Tables(0)
        ds.Tables.Remove(dt)
        Return dt
    End Function

    Public Function SQLDS(Command As String) As DataSet
        Return SQLDS(Command, New QueryParams)
    End Function

    ''' <summary>
    ''' Skript dělený řádky GO se provádí po dávkách v jednom spojení (a v jedné transakci, je-li
    ''' požadována). Chyba se zaloguje (není-li SkipLogErrors) a vyhodí dál.
    ''' </summary>
    Public Function SQLDS(Command As String, Params As QueryParams) As DataSet
        If Params Is Nothing Then Params = New QueryParams
        Dim ds As New DataSet
        Try
            Using conn As New SqlConnection(mConnectionString)
                conn.Open()
                Dim tran As SqlTransaction = If(Params.Transaction, conn.BeginTransaction, Nothing)
                Try
                    If Params.XActAbort Then Proved(conn, tran, "SET XACT_ABORT ON", Params, Nothing)
                    Dim CasServeru As Object = Nothing
                    If Params.AddTimeStamp Then CasServeru = Proved(conn, tran, "SELECT GETDATE()", Params, Nothing).Tables(0).Rows(0)(0)
                    For Each Davka As String In RozdelNaDavky(Command)
                        For Each dt As DataTable In Proved(conn, tran, Davka, Params, Params.Parametry).Tables.Cast(Of DataTable).ToList
                            dt.DataSet.Tables.Remove(dt)
                            dt.TableName = "Table" & If(ds.Tables.Count = 0, "", ds.Tables.Count.ToString)
                            If CasServeru IsNot Nothing Then dt.ExtendedProperties("TimeStamp") = CasServeru
                            ds.Tables.Add(dt)
                        Next
                    Next
                    If tran IsNot Nothing Then tran.Commit()
                Catch
                    If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                    Throw
                End Try
            End Using
            NastavStav(States.Connected)
        Catch ex As Exception
            If Not TypeOf ex Is SqlException OrElse CType(ex, SqlException).Class >= 20 Then NastavStav(States.Closed)
            If Not Params.SkipLogErrors Then clsLogError.LogError(ex, ConnectionName & ": " & Command)
            Throw
        End Try
        Return ds
    End Function

    Private Shared Function Proved(conn As SqlConnection, tran As SqlTransaction, Prikaz As String, Params As QueryParams, Parametry As List(Of DbTableType)) As DataSet
        Using cmd As New SqlCommand(Prikaz, conn, tran) With {.CommandTimeout = Params.TimeOut}
            If Parametry IsNot Nothing Then
                For Each p As DbTableType In Parametry
                    cmd.Parameters.Add(p.DejParametr)
                Next
            End If
            Dim ds As New DataSet
            Using da As New SqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
            Return ds
        End Using
    End Function

    ''' <summary>
    ''' Rozdělí skript podle samostatných řádků GO; prázdné dávky vynechá.
    ''' </summary>
    Friend Shared Function RozdelNaDavky(Command As String) As List(Of String)
        Return Regex.Split(Command, "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Where(Function(d) d.Trim <> "").ToList
    End Function

    ''' <summary>
    ''' Příkaz, který se nesmí ztratit: když se nepovede, zařadí se mezi odložené dotazy a
    ''' provede se v PerformDelayedQueries. Nic nevyhazuje ani neloguje.
    ''' </summary>
    Public Sub SureSQL(Command As String)
        Try
            SQLDS(Command, New QueryParams With {.SkipLogErrors = True})
        Catch ex As Exception
            SyncLock mOdlozeneDotazy
                mOdlozeneDotazy.Add(Command)
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Provede odložené dotazy v pořadí, v jakém přišly; ty, které opět selžou, zůstanou.
    ''' </summary>
    Public Sub PerformDelayedQueries()
        Dim Dotazy As List(Of String)
        SyncLock mOdlozeneDotazy
            Dotazy = mOdlozeneDotazy.ToList
            mOdlozeneDotazy.Clear()
        End SyncLock
        For Each d As String In Dotazy
            SureSQL(d)
        Next
    End Sub

#End Region

#Region "Hodnoty jako literály"

    ''' <summary>
    ''' Hodnota jako literál T-SQL; Nothing a DBNull dávají NULL.
    ''' </summary>
    Public Shared Function NotNull(Hodnota As Object) As String
        If Hodnota Is Nothing OrElse TypeOf Hodnota Is DBNull Then Return "NULL"
        Select Case True
            Case TypeOf Hodnota Is String, TypeOf Hodnota Is Char
                Return "N'" & Hodnota.ToString.Replace("'", "''") & "'"
            Case TypeOf Hodnota Is Boolean
                Return If(CBool(Hodnota), "1", "0")
            Case TypeOf Hodnota Is Date
                Return "'" & CDate(Hodnota).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
            Case JePismenovyEnum(Hodnota)
                Return "'" & ChrW(CInt(Hodnota)) & "'"
            Case TypeOf Hodnota Is [Enum]
                Return Convert.ToInt64(Hodnota).ToString(CultureInfo.InvariantCulture)
            Case TypeOf Hodnota Is IConvertible
                Return CType(Hodnota, IConvertible).ToString(CultureInfo.InvariantCulture)
            Case TypeOf Hodnota Is Byte()
                Return "0x" & BitConverter.ToString(CType(Hodnota, Byte())).Replace("-", "")
            Case TypeOf Hodnota Is IID
                Return NotNull(CType(Hodnota, IID).ID)
            Case Else
                Return "'" & Hodnota.ToString.Replace("'", "''") & "'"
        End Select
    End Function

    ''' <summary>
    ''' Výčet nad Byte, jehož všechny hodnoty jsou písmena (Asc("H")), kóduje sloupec CHAR(1):
    ''' zapisuje se jako znak, ostatní výčty jako číslo.
    ''' </summary>
    Private Shared Function JePismenovyEnum(Hodnota As Object) As Boolean
        If Not TypeOf Hodnota Is [Enum] OrElse [Enum].GetUnderlyingType(Hodnota.GetType) IsNot GetType(Byte) Then Return False
        Return [Enum].GetValues(Hodnota.GetType).Cast(Of Byte).All(Function(b) b >= 65 AndAlso b <= 90)
    End Function

    ''' <summary>
    ''' Text se zkrátí na MaxDelka znaků.
    ''' </summary>
    Public Shared Function NotNull(Hodnota As Object, MaxDelka As Integer) As String
        If TypeOf Hodnota Is String AndAlso CStr(Hodnota).Length > MaxDelka Then Hodnota = CStr(Hodnota).Substring(0, MaxDelka)
        Return NotNull(Hodnota)
    End Function

    ''' <summary>
    ''' Jako NotNull, ale prázdný text a nula (nevyplněné ID) se zapíší jako NULL.
    ''' </summary>
    Public Shared Function AllowNull(Hodnota As Object) As String
        If TypeOf Hodnota Is String AndAlso CStr(Hodnota) = "" Then Return "NULL"
        If NotNull(Hodnota) = "0" AndAlso Not TypeOf Hodnota Is Boolean AndAlso Not TypeOf Hodnota Is [Enum] Then Return "NULL"
        Return NotNull(Hodnota)
    End Function

    ''' <summary>
    ''' Hodnota jako literál pro DataTable.Select, RowFilter a Compute.
    ''' </summary>
    Public Shared Function NotNullFiltr(Hodnota As Object) As String
        If Hodnota Is Nothing OrElse TypeOf Hodnota Is DBNull Then Return "NULL"
        Select Case True
            Case TypeOf Hodnota Is String, TypeOf Hodnota Is Char
                Return "'" & Hodnota.ToString.Replace("'", "''") & "'"
            Case TypeOf Hodnota Is Boolean
                Return If(CBool(Hodnota), "True", "False")
            Case TypeOf Hodnota Is Date
                Return "#" & CDate(Hodnota).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "#"
            Case JePismenovyEnum(Hodnota)
                Return "'" & ChrW(CInt(Hodnota)) & "'"
            Case TypeOf Hodnota Is [Enum]
                Return Convert.ToInt64(Hodnota).ToString(CultureInfo.InvariantCulture)
            Case TypeOf Hodnota Is IConvertible
                Return CType(Hodnota, IConvertible).ToString(CultureInfo.InvariantCulture)
            Case Else
                Return "'" & Hodnota.ToString.Replace("'", "''") & "'"
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Tabulka ze XML (text nebo cesta k souboru ve formátu DataSet.WriteXml, nejlépe se schématem).
    ''' </summary>
    Public Shared Function TableFromXML(Zdroj As String, TableName As String) As DataTable
        Dim ds As New DataSet
        If Zdroj.TrimStart.StartsWith("<") Then
            ds.ReadXml(New IO.StringReader(Zdroj))
        Else
            ds.ReadXml(Zdroj)
        End If
        ' Jako po načtení z databáze: řádky jsou nezměněné, změny se sledují až od teď.
        ds.AcceptChanges()
        Return ds.Tables(TableName)
    End Function

End Class
