' Records exceptions as rows in LogChyb by building one INSERT statement and running it through
' clsSQLDatabase on the connection named in ConnectionNameForLogError. The shorter overloads fill
' the user ID from clsGlobalParams, or with -6 for web errors. An in-memory DebugLog table
' separately collects messages with the time, the thread and caller method names. The thread
' helpers log any exception an action throws.
Imports System.Reflection
Imports System.Text

Public Class clsLogError
    ''' <summary>
    ''' When this is empty or Nothing, LogError builds the statement but writes nothing.
    ''' </summary>
    Public Shared Property ConnectionNameForLogError As String


    Public Shared Event SomethingLogged()

    ''' <summary>
    ''' Removes the directory prefix in front of \Sources\. For example, "at F() in
    ''' C:\x\Sources\A.vb" gives Cesta "C:\x" and becomes "at F() in \Sources\A.vb", with every copy
    ''' of that prefix removed. The next pass finds the same \Sources\ with an empty Cesta,
    ''' String.Replace rejects it, and the catch returns the edited text.
    ''' </summary>
    Private Shared Function UpravStackTrace(ByVal StackTrace As String) As String
        Try
            Do
                Dim idxSources As Integer = StackTrace.IndexOf("\Sources\")
                If idxSources <= 0 Then Return StackTrace
                Dim idxIn As Integer = StackTrace.LastIndexOf(" in ", idxSources)
                If idxIn <= 0 Then Return StackTrace
                Dim Cesta As String = StackTrace.Substring(idxIn + 4, idxSources - idxIn - 4)
                StackTrace = StackTrace.Replace(Cesta, "")
            Loop
        Catch ex As Exception
            Return StackTrace
        End Try
    End Function

    Public Shared Sub LogError(ByVal ex As Exception, ByVal Message As String, _
                               ByVal IDUzivatele As Integer?)
        ' Every failure inside, including the database write, ends in the final catch and is
        ' discarded, so logging never throws to its caller.
        Try
            Dim sb As New StringBuilder

            ' vytvořím insert do LogChyb
            sb.AppendLine("INSERT INTO LogChyb (Typ, Popis, Stack, Poznamka, IDTerminaly, Zmenil, Zmeneno) VALUES (")

            ' typ chyby
            sb.AppendLine(clsSQLDatabase.NotNull(ex.GetType.FullName) & ",")

            ' detailní popis chyby
            Dim popis As String = ex.Message
            ' Up to ten inner exceptions are followed, each message on its own line, so an
            ' exception with two nested inner ones gives three lines.
            Dim exCurrent As Exception = ex
            Dim lp As Integer = 0
            While Not exCurrent.InnerException Is Nothing And lp < 10
                popis &= vbCrLf & "Inner exception: " & exCurrent.InnerException.Message
                exCurrent = exCurrent.InnerException
                lp += 1
            End While
            sb.AppendLine(clsSQLDatabase.NotNull(popis, 1000) & ",")

            ' zásobník
            ' upravím stack aby se vešel do textového pole
            ' a chybná cesta už mne nebude děsit
            sb.AppendLine(clsSQLDatabase.NotNull(UpravStackTrace(ex.StackTrace)) & ",")

            ' Poznamka
            sb.AppendLine(clsSQLDatabase.NotNull(ex.Message & IIf(Message = "", "", vbCrLf & Message)) & ",")

            ' IDTerminalu
            sb.AppendLine(clsSQLDatabase.NotNull(clsGlobalParams.GetParams.IDTerminalu) & ",")

            ' IDUzivatel
            sb.AppendLine(clsSQLDatabase.NotNull(IDUzivatele) & ",")

            ' Kdy
            sb.AppendLine(clsSQLDatabase.NotNull(Date.Now) & ")")

            'Vlákno pro logování chyb nemá název připojení - vytváří se jinak - např. v databázovém programu pomocí new 
            If ConnectionNameForLogError = "" Then Exit Sub

            ' provedu insert do databáze
            Dim db As clsSQLDatabase = clsSQLDatabase.GetDatabase(ConnectionNameForLogError)
            ' The statement runs only after the empty-name check above, and SomethingLogged fires
            ' only if this call returns without an exception.
            db.SureSQL(sb.ToString)

            ' pokud to vyjde, vyvolám událost
            RaiseEvent SomethingLogged()

        Catch ex2 As Exception
            ' fatální chyba

        End Try
    End Sub

    Public Shared Sub LogError(ByVal ex As Exception, ByVal Message As String)
        LogError(ex, Message, clsGlobalParams.GetParams.IDPrihlasenehoUzivatele)
    End Sub
    Public Shared Sub LogError(ByVal ex As Exception)
        LogError(ex, "")
    End Sub

#Region "Web"

    Public Shared Sub LogWebError(ByVal ex As Exception, ByVal Message As String)
        ' Web errors pass the fixed user ID -6 in place of the global one.
        LogError(ex, Message, -6)
    End Sub
    Public Shared Sub LogWebError(ByVal ex As Exception)
        LogError(ex, "", -6)
    End Sub

#End Region

    ''' <summary>
    ''' Provede všechny požadavky na uložení dat LogChyb do databáze
    ''' </summary>
    Public Shared Sub PerformDelayedQueries()
        ' Uses the same connection name as LogError but without its empty-name check.
        Dim db As clsSQLDatabase = clsSQLDatabase.GetDatabase(ConnectionNameForLogError)
        db.PerformDelayedQueries()
    End Sub

    ' Debug Log je interní datová tabulka pro logování 
    ' nekritického průběhu programu
    Private Shared mDebugLog As New Data.DataTable

    Shared Sub New()
        mDebugLog.Columns.Add("Cas", GetType(Date))
        mDebugLog.Columns.Add("Popis", GetType(String))
        mDebugLog.Columns.Add("Thread", GetType(String))
        mDebugLog.Columns.Add("Stack", GetType(String))
    End Sub

    Public Shared Sub AddToDebugLog(ByVal Popis As String)

        Try

            ' The lock serialises writers because DataTable is not safe for concurrent changes;
            ' DebugLog hands out the same table without this lock.
            SyncLock mDebugLog
            Dim dr As Data.DataRow = mDebugLog.NewRow
            dr("Cas") = Now
            dr("Popis") = Popis
            Dim thr As Threading.Thread = Threading.Thread.CurrentThread
            dr("Thread") = thr.ManagedThreadId & " " & thr.Name
            ' Skipping one frame leaves out AddToDebugLog itself, so Stack lists the caller and
            ' its callers by method name only, one per line.
            Dim st As New StackTrace(1)
            For Each sf As StackFrame In st.GetFrames
                dr("Stack") &= sf.GetMethod.Name & " " & vbCrLf
            Next
            mDebugLog.Rows.Add(dr)
            End SyncLock

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Public Shared ReadOnly Property DebugLog As Data.DataTable
        Get
            Return mDebugLog
        End Get
    End Property

    Public Shared Function GetLoggedThread(ByVal Action As Action) As Threading.Thread
        ' Returns an unstarted thread whose body catches and logs any exception from Action, so
        ' that exception does not end the process.
        Return New Threading.Thread(
                Sub()
                    Try
                        Threading.Thread.Sleep(0)
                        Action()
                    Catch ex As Exception
                        LogError(ex)
                    End Try
                End Sub
            )
    End Function

    Public Shared Sub RunAsLoggedThread(ByVal Action As Action)
        GetLoggedThread(Action).Start()
    End Sub

    Public Shared Sub RunAsLoggedBackgroundThread(ByVal Action As Action)
        Dim x As Threading.Thread = GetLoggedThread(Action)
        ' A background thread does not keep the process alive once the foreground threads finish.
        x.IsBackground = True
        x.Start()
    End Sub

End Class
