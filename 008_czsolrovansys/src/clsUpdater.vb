Option Strict Off
Imports System.Windows.Input
Imports cz.solrovan.common

<NenabizetDoMetadat()> Partial Public Class clsUpdater
    Inherits clsViewModelBase

    ''' <summary>
    ''' Stays True while UploadCore runs on its background thread. CanProgress reads it through
    ''' IsUpgrading to block a second upload, and SetIsUpgrading raises the change notification.
    ''' </summary>
    Private mIsUpgrading As Boolean = False

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Each read builds a new command object that pairs CanProgress with DoUpload and passes along
    ''' this instance and the names of the two properties the check depends on.
    ''' </summary>
    Public ReadOnly Property UploadCommand() As ICommand
        Get
            Return New clsGenericCommand(AddressOf CanProgress, AddressOf DoUpload, Me, "DataBase", "IsUpgrading")
        End Get
    End Property
    ''' <summary>
    ''' An upload is allowed only outside design mode, when a database resolves for ConnectionName,
    ''' and when no upload is already running.
    ''' </summary>
    Private Function CanProgress(ByVal obj As Object) As Boolean
        If clsJadroISKAM.GetJadro.DesignMode Then
            Return False
        End If
        If DataBase Is Nothing Then Return False
        If IsUpgrading Then Return False
        Return True
    End Function
    Private Sub DoUpload(ByVal obj As Object)
        Upload()
    End Sub
    ''' <summary>
    ''' UploadCore runs on a background thread, so the command returns at once. IsBackground means
    ''' that thread does not keep the process alive when the application exits.
    ''' </summary>
    Private Sub Upload()
        Dim th As New Threading.Thread(AddressOf UploadCore)
        th.IsBackground = True
        th.Start()
    End Sub

    ''' <summary>
    ''' Looks up a file's stored change date in the Updater table that is already loaded. Single
    ''' quotes are doubled so that a name containing an apostrophe still forms a valid filter. If no
    ''' row is found, a fixed early fallback date is returned, so the local file counts as newer.
    ''' </summary>
    Private Function VerzeVDB(ByVal DT As DataTable, ByVal FileName As String) As Date
        Dim DR = DT.Select("NazevSouboru='" & FileName.Replace("'", "''") & "'", "")
        If DR.Length = 0 Then Return #1/1/2000#
        Return DR(0)("DatumZmeny")
    End Function
    ''' <summary>
    ''' Checks that the structure of the "VzdalenaSprava" database matches before anything is
    ''' written. It then stores every changed file from the application folder and from Moduly in
    ''' Updater, clears the PrenosAktivni marks, drops the cached comparison and flags logged-in
    ''' terminals as not updated.
    ''' </summary>
    Private Sub UploadCore()
        Try
            SetIsUpgrading(True)
            clsJadroISKAM.GetJadro.SetProgress(1, "Ověřuji strukturu databáze")
            Dim equals As Boolean
            equals = clsPorovnaniDatabazi.PorovnejSMouDatabazi("VzdalenaSprava")
            ' Leaving here still runs Finally, so progress is reset and IsUpgrading returns to
            ' False.
            If Not equals Then
                clsJadroISKAM.GetJadro.ErrorDialog("Databáze nejsou stejné!")
                Exit Sub
            End If
            Dim path As String = clsJadroISKAM.GetJadro.AplikacniSlozka
            If Not path.EndsWith("\") Then path = path & "\"
            Dim DT = DataBase.SQL("SELECT NazevSouboru, DatumZmeny FROM Updater")
            Dim list As New List(Of String)
            list.AddRange(My.Computer.FileSystem.GetFiles(path, FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.exe", "*.pdb", "*.dll", "roos.dat", "iskam.exe.config"}))
            list.AddRange(My.Computer.FileSystem.GetFiles(path & "\Moduly", FileIO.SearchOption.SearchTopLevelOnly, New String() {"*.exe", "*.pdb", "*.dll", "roos.dat"}))
            Dim i As Integer = 0
            For Each FileName In list
                i += 1
                ' Progress is the file's position as a percentage. The division is floating-point,
                ' so the 3rd of 12 files reports 25.
                clsJadroISKAM.GetJadro.SetProgress(i * 100 / list.Count, FileName)
                Dim fi As IO.FileInfo
                fi = My.Computer.FileSystem.GetFileInfo(FileName)
                ' Builds the key stored in NazevSouboru by removing the folder prefix. With path
                ' "C:\App\", the file "C:\App\Moduly\a.dll" becomes "Moduly\a.dll".
                Dim nFileName As String = fi.FullName.Replace(path, "")
                ' Names starting with "_" are old copies set aside during a download, so they are
                ' never uploaded.
                If fi.Name.StartsWith("_") Then
                    Continue For
                End If
                ' Allows one second of tolerance. A file written at 10:00:00.5 compares as
                ' 09:59:59.5 against a stored 10:00:00, which is earlier, so it is skipped as
                ' unchanged.
                If fi.LastWriteTime.AddSeconds(-1) < VerzeVDB(DT, nFileName) Then Continue For
                Dim DTF As DataTable
                DTF = DataBase.SQL("SELECT NazevSouboru FROM Updater WHERE NazevSouboru=" & clsSQLDatabase.NotNull(nFileName))
                ' A file with no row yet is uploaded only after the user confirms with Yes.
                If DTF.Rows.Count = 0 Then
                    If MsgBox("Opravdu jsi přidal soubor " & nFileName & "?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Continue For

                End If
                ' The delete and the insert run in one transaction, so any old row is replaced.
                ' The content is Deflate-compressed and then Base64-encoded, which contains no
                ' quote characters and can sit inside the literal. PrenosAktivni=1 marks the rows
                ' written in this run.
                Dim sqlWrite As New Text.StringBuilder
                sqlWrite.AppendLine("BEGIN TRAN")
                sqlWrite.AppendLine("DELETE FROM Updater WHERE NazevSouboru=" & clsSQLDatabase.NotNull(nFileName))
                sqlWrite.AppendLine("INSERT INTO Updater (NazevSouboru, VelikostSouboru, DatumZmeny, Data, PrenosAktivni, SDialogem)")
                sqlWrite.AppendLine("VALUES (" & clsSQLDatabase.NotNull(nFileName) & ",")
                sqlWrite.AppendLine("   " & fi.Length & ",")
                sqlWrite.AppendLine("   " & clsSQLDatabase.NotNull(fi.LastWriteTime) & ",")
                sqlWrite.AppendLine("   '" & CompressFileAsString(fi.FullName) & "',1,0)")
                sqlWrite.AppendLine("COMMIT TRAN")
                DataBase.SQL(sqlWrite.ToString, New clsSQLDatabase.QueryParams With {.TimeOut = 60 * 1})

            Next
            ' Once the loop has finished, this clears the in-progress mark on every row written in
            ' this run.
            DataBase.SQL("UPDATE Updater SET PrenosAktivni=0 WHERE PrenosAktivni=1")
            ' Setting the cache to Nothing makes the next read of Comparission rebuild it from the
            ' new table contents.
            mCompareFiles = Nothing
            OnPropertyChanged("Comparission")
            ' Marks each logged-in terminal as not updated and records -1 as the one who changed
            ' it.
            DataBase.SQL("UPDATE TerminalyAktivni SET Aktualizovan=0, Zmenil=-1, Zmeneno=GETDATE() WHERE Prihlasen=1")
        Catch ex As Exception
            ' Errors are logged and not rethrown, because nothing waits on this thread.
            clsLogError.LogError(ex)
        Finally
            clsJadroISKAM.GetJadro.SetProgress(-1, "")
            SetIsUpgrading(False)
        End Try
    End Sub
    ''' <summary>
    ''' Writes one file from Updater into the application folder with its stored date. It returns
    ''' False when the file was replaced cleanly, and True when a restart is needed or the download
    ''' failed. A file that cannot be deleted is renamed with a "_" prefix, and the new content goes
    ''' in under the original name.
    ''' </summary>
    Private Function StahniSoubor(ByVal FileName As String, ByVal Datum As Date) As Boolean
        Try
            ' If the row is missing, Rows(0) throws. The outer Catch logs the error and returns
            ' True.
            Dim Data As String = DataBase.SQL("SELECT Data FROM Updater WHERE NazevSouboru=" & clsSQLDatabase.NotNull(FileName)).Rows(0)(0)
            Dim path = clsJadroISKAM.GetJadro.AplikacniSlozka & "\"
            Dim fi As IO.FileInfo = Nothing
            If My.Computer.FileSystem.FileExists(path & FileName) Then
                fi = My.Computer.FileSystem.GetFileInfo(path & FileName)
                Try
                    fi.Delete()
                    ' Setting fi to Nothing after a successful delete means there is no "_" copy
                    ' to clean up later.
                    fi = Nothing
                Catch ex As Exception
                    If fi IsNot Nothing Then
                        Try
                            ' Clears out an older "_" copy so that the rename below can use that
                            ' name. If the copy is still locked, the file is left unchanged and
                            ' True is returned.
                            My.Computer.FileSystem.GetFileInfo(fi.DirectoryName & "\_" & fi.Name).Delete()
                        Catch exX As Exception
                            Return True
                        End Try
                    End If
                    My.Computer.FileSystem.RenameFile(path & FileName, "_" & fi.Name)
                End Try
            End If
            DecompressStringAsFile(Data, path & FileName)
            ' Stamping the file with the stored date makes the later one-second comparisons treat
            ' it as current.
            My.Computer.FileSystem.GetFileInfo(path & FileName).LastWriteTime = Datum
            If fi IsNot Nothing Then
                Try
                    My.Computer.FileSystem.GetFileInfo(fi.DirectoryName & "\_" & fi.Name).Delete()
                Catch ex As Exception
                    ' The renamed copy is still in use. It stays behind, and the next Update or
                    ' RestartRequired picks it up.
                    Return True
                End Try
            End If
            Return False
        Catch ex As Exception
            clsLogError.LogError(ex)
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Unless updates are paused, this first finishes any pending "_" swaps. It then downloads each
    ''' row whose stored date is more than one second newer than the local file and publishes
    ''' RestartRequired. The comparison is refreshed only if something was downloaded.
    ''' </summary>
    Public Sub Update()
        If clsParametr.Jadro.PozastavitUpdate.Hodnota Then
            mIsUpToDate = True
            OnPropertyChanged("IsUpToDate")
            Exit Sub
        End If

        Dim Dir As String = clsJadroISKAM.GetJadro.AplikacniSlozka & "\"
        Dim RestartRequired As Boolean = False
        Dim NewFile As Boolean = False

        If Not My.Computer.FileSystem.DirectoryExists(Dir & "Moduly") Then
            My.Computer.FileSystem.CreateDirectory(Dir & "Moduly")
        End If
        If Not My.Computer.FileSystem.DirectoryExists(Dir & "Data") Then
            My.Computer.FileSystem.CreateDirectory(Dir & "Data")
        End If

        Try
            Dim S As String
            ' Take "_a.dll" as an example. If "a.dll" exists, the copy is deleted, and a locked
            ' copy sets RestartRequired. If "a.dll" does not exist, the copy is renamed back to
            ' "a.dll".
            For Each Name In My.Computer.FileSystem.GetFiles(Dir, FileIO.SearchOption.SearchAllSubDirectories, "_*")
                Dim fi As IO.FileInfo
                fi = My.Computer.FileSystem.GetFileInfo(Name)
                S = fi.DirectoryName & "\" & fi.Name.Substring(1)
                If My.Computer.FileSystem.FileExists(S) Then
                    Try
                        fi.Delete()
                    Catch ex As Exception
                        RestartRequired = True
                    End Try
                Else
                    My.Computer.FileSystem.RenameFile(fi.FullName, fi.Name.Substring(1))
                End If
            Next
        Finally
        End Try

        Dim DT As DataTable

        DT = DataBase.SQL("SELECT NazevSouboru, DatumZmeny FROM Updater")

        If Not DT Is Nothing Then
            For Each DR As DataRow In DT.Rows
                Dim sF As String = DR("NazevSouboru")
                Dim DF As Date = DR("DatumZmeny")
                ' Names that resolve outside the folder are skipped. For a name that is not
                ' present locally, FileInfo reports a very early write time, so the file is
                ' downloaded.
                If Not JeVeSlozce(Dir, sF) Then Continue For
                Dim dfSouboru As Date = My.Computer.FileSystem.GetFileInfo(Dir & sF).LastWriteTime
                ' Take a stored 10:00:00 and a local 09:59:59.5. Adding one second gives
                ' 10:00:00.5, which is greater or equal, so no download happens.
                If dfSouboru.AddSeconds(1) >= DF Then Continue For
                Dim Stahl As Boolean
                ' The download runs on its own thread and is joined immediately, so files are
                ' still handled one at a time. The lambda writes the result into Stahl.
                Dim th As New Threading.Thread(Sub() Stahl = StahniSoubor(sF, DF))
                th.Start()
                th.Join()
                If Stahl Then
                    RestartRequired = True
                End If
                NewFile = True
            Next
        End If

        ' The notification is raised only on the first computation or when the value changes.
        If (mRestartRequired Is Nothing) OrElse (mRestartRequired <> RestartRequired) Then
            mRestartRequired = RestartRequired
            OnPropertyChanged("RestartRequired")
        End If
        If NewFile Then
            UpdateComparission()
            IsUpToDateByComparission()
        End If
    End Sub
    ''' <summary>
    ''' Stays Nothing until it is first computed. Update sets it directly to True when updates are
    ''' paused.
    ''' </summary>
    Private mIsUpToDate As Boolean?
    ReadOnly Property IsUpToDate As Boolean
        Get
            If (mIsUpToDate Is Nothing) Then
                IsUpToDateByComparission()
            End If
            Return mIsUpToDate
        End Get
    End Property
    ''' <summary>
    ''' Program je aktuální, když žádný soubor v tabulce Updater není novější než jeho místní kopie;
    ''' změna se hlásí přes IsUpToDate.
    ''' </summary>
    Private Sub IsUpToDateByComparission()
        ' All returns True for an empty comparison, so an empty Updater table counts as up to
        ' date.
        Dim Aktualni As Boolean = Comparission.Values.All(Function(f) f.IsUpToDate)
        If mIsUpToDate Is Nothing OrElse mIsUpToDate.Value <> Aktualni Then
            mIsUpToDate = Aktualni
            OnPropertyChanged("IsUpToDate")
        End If
    End Sub
    Private mRestartRequired As Boolean?
    Public ReadOnly Property RestartRequired As Boolean
        Get
            If mRestartRequired Is Nothing Then
                ' Any "_" file anywhere under the folder is a pending swap, and a pending swap
                ' needs a restart.
                mRestartRequired = My.Computer.FileSystem.GetFiles(clsJadroISKAM.GetJadro.AplikacniSlozka, FileIO.SearchOption.SearchAllSubDirectories, "_*").Count > 0
            End If
            Return mRestartRequired
        End Get
    End Property
    Private mCompareFiles As SortedDictionary(Of String, clsUpdaterFileInfo)
    ''' <summary>
    ''' Lock object that guards only the rebuild of mCompareFiles in UpdateComparission.
    ''' </summary>
    Dim mCompareFilesSync As New Object
    ''' <summary>
    ''' Compares a file's local write time with its stored time using the same one-second tolerance.
    ''' A local file that is newer still counts as up to date. A row with no local file counts as
    ''' out of date.
    ''' </summary>
    Public Class clsUpdaterFileInfo
        Property Name As String
        Property LocalVersion As Date?
        Property DBVersion As Date?
        Public ReadOnly Property FullName As String
            Get
                Return clsJadroISKAM.GetJadro.AplikacniSlozka & "\" & Name
            End Get
        End Property
        Public ReadOnly Property Stav As String
            Get
                If LocalVersion Is Nothing Then Return "Nový soubor ke stažení"
                If DBVersion Is Nothing Then Return "Nový soubor k odeslání"
                ' The status is shown only when the difference is more than one second. Within
                ' that range the empty string means the two times match.
                If LocalVersion < DBVersion.Value.AddSeconds(-1) Then Return "Ke stažení"
                If LocalVersion > DBVersion.Value.AddSeconds(1) Then Return "K odeslání"
                Return ""
            End Get
        End Property
        Public ReadOnly Property IsUpToDate As Boolean
            Get
                If LocalVersion Is Nothing Then Return False
                If DBVersion Is Nothing Then Return True
                If LocalVersion < DBVersion.Value.AddSeconds(-1) Then Return False
                Return True
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Builds the comparison on the first read. After that it returns the cached dictionary until
    ''' UploadCore or UpdateComparission replaces it.
    ''' </summary>
    Public ReadOnly Property Comparission As SortedDictionary(Of String, clsUpdaterFileInfo)
        Get
            If mCompareFiles Is Nothing Then Call UpdateComparission()
            Return mCompareFiles
        End Get
    End Property
    Public Sub UpdateComparission()
        SyncLock mCompareFilesSync
            mCompareFiles = New SortedDictionary(Of String, clsUpdaterFileInfo)
            Dim DT As DataTable
            ' Names containing "/" are read first. The SortedDictionary then orders entries by key
            ' on its own. Add throws if two rows share a name.
            DT = DataBase.SQL("SELECT NazevSouboru, DatumZmeny FROM Updater ORDER BY CASE WHEN NazevSouboru LIKE '%/%' THEN 0 ELSE 1 END, NazevSouboru")
            If Not DT Is Nothing Then
                For Each DR As DataRow In DT.Rows
                    Dim fi As New clsUpdaterFileInfo
                    fi.Name = DR("NazevSouboru")
                    fi.DBVersion = DR("DatumZmeny")
                    With fi
                        If My.Computer.FileSystem.FileExists(.FullName) Then
                            .LocalVersion = My.Computer.FileSystem.GetFileInfo(.FullName).LastWriteTime
                        End If
                    End With
                    mCompareFiles.Add(fi.Name, fi)
                Next
            End If
        End SyncLock
        ' Runs outside the lock. It may raise IsUpToDate and always raises Comparission.
        IsUpToDateByComparission()
        OnPropertyChanged("Comparission")
    End Sub


    ''' <summary>
    ''' Resolves both paths in full and checks the prefix without regard to case. With folder
    ''' "C:\App\", "Moduly\a.dll" passes and "..\x.dll" fails. Invalid paths return False.
    ''' </summary>
    Private Shared Function JeVeSlozce(ByVal Slozka As String, ByVal FileName As String) As Boolean
        Try
            Dim base As String = IO.Path.GetFullPath(Slozka)
            If Not base.EndsWith(IO.Path.DirectorySeparatorChar) Then base &= IO.Path.DirectorySeparatorChar
            Dim full As String = IO.Path.GetFullPath(Slozka & FileName)
            Return full.StartsWith(base, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Shared Function CompressFileAsString(ByVal OriginalFileName As String) As String
        Dim bSourceData() As Byte = My.Computer.FileSystem.ReadAllBytes(OriginalFileName)
        Dim msCompress As New IO.MemoryStream(100 + 2 * bSourceData.Length)
        ' leaveOpen is True, so closing the Deflate stream flushes the last compressed block
        ' without disposing msCompress before ToArray.
        Dim csCompress As New IO.Compression.DeflateStream(msCompress, IO.Compression.CompressionMode.Compress, True)
        csCompress.Write(bSourceData, 0, bSourceData.Length)
        csCompress.Close()
        Return Convert.ToBase64String(msCompress.ToArray)
    End Function
    ''' <summary>
    ''' Reverses CompressFileAsString. FileMode.Create overwrites any existing file, and the data is
    ''' copied in chunks until Read returns 0.
    ''' </summary>
    Private Shared Sub DecompressStringAsFile(ByVal Compressed As String, ByVal FileName As String)
        Dim ms As New IO.MemoryStream(Convert.FromBase64String(Compressed))
        Dim csCompress As New IO.Compression.DeflateStream(ms, IO.Compression.CompressionMode.Decompress, False)
        Dim f As New IO.FileStream(FileName, IO.FileMode.Create)
        Dim buf(1000) As Byte
        While True
            Dim nactenoBytu As Integer = csCompress.Read(buf, 0, 1000)
            If nactenoBytu = 0 Then Exit While
            f.Write(buf, 0, nactenoBytu)
        End While
        csCompress.Close()
        f.Close()
    End Sub
    ''' <summary>
    ''' DataBase is resolved from this name on every read, so changing the name also raises a change
    ''' for DataBase.
    ''' </summary>
    Private mConnectionName As String = "System"
    Property ConnectionName As String
        Get
            Return mConnectionName
        End Get
        Set(value As String)
            If mConnectionName = value Then Exit Property
            mConnectionName = value
            OnPropertyChanged("ConnectionName")
            OnPropertyChanged("DataBase")
        End Set
    End Property

    Public ReadOnly Property DataBase() As clsSQLDatabase
        Get
            Return clsSQLDatabase.GetDatabase(ConnectionName)
        End Get
    End Property

    Public ReadOnly Property IsUpgrading() As Boolean
        Get
            Return mIsUpgrading
        End Get
    End Property
    ''' <summary>
    ''' Called from the upload thread. The notification is raised only when the value actually
    ''' changes.
    ''' </summary>
    Private Sub SetIsUpgrading(ByVal value As Boolean)
        If mIsUpgrading = value Then Exit Sub
        mIsUpgrading = value
        OnPropertyChanged("IsUpgrading")
    End Sub
End Class
