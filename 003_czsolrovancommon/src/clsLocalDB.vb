' Static helpers that prepare a machine for the local database. They keep configurable paths to a
' main and a test .mdf/.ldf pair in the application's Data folder, check for and delete those
' files, start and probe the sqllocaldb instance v11.0, install and start the MSDTC service, and
' replace three inbound netsh firewall rules for one remote IP. Each external tool runs as a
' hidden child process with redirected output. Most failures are logged through clsLogError or
' turned into False, while StartLocalDB and the flagged MSDTC check rethrow.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports System.ServiceProcess

Public Class clsLocalDB


    ''' <summary>
    ''' The default is the Data folder beside the executable, and the setter lets callers point the
    ''' existence check and deletion at another file.
    ''' </summary>
    Private Shared mLocalDBFile As String = My.Application.Info.DirectoryPath & "\Data\RenleZa4.mdf"
    Public Shared Property LocalDBFile As String
        Get
            Return mLocalDBFile
        End Get
        Set(value As String)
            mLocalDBFile = value
        End Set
    End Property

    Private Shared mLocalDBLogFile As String = My.Application.Info.DirectoryPath & "\Data\RenleZa4.ldf"
    Public Shared Property LocalDBLogFile As String
        Get
            Return mLocalDBLogFile
        End Get
        Set(value As String)
            mLocalDBLogFile = value
        End Set
    End Property

    Private Shared mLocalDBTestFile As String = My.Application.Info.DirectoryPath & "\Data\RenleZaTest4.mdf"
    Public Shared Property LocalDBTestFile As String
        Get
            Return mLocalDBTestFile
        End Get
        Set(value As String)
            mLocalDBTestFile = value
        End Set
    End Property

    Private Shared mLocalDBLogTestFile As String = My.Application.Info.DirectoryPath & "\Data\RenleZaTest4.ldf"
    Public Shared Property LocalDBLogTestFile As String
        Get
            Return mLocalDBLogTestFile
        End Get
        Set(value As String)
            mLocalDBLogTestFile = value
        End Set
    End Property

    Public Shared Function ExistujeLocalDBFile() As Boolean
        Return My.Computer.FileSystem.FileExists(LocalDBFile)
    End Function
    Public Shared Function ExistujeLocalDBTestFile() As Boolean
        Return My.Computer.FileSystem.FileExists(LocalDBTestFile)
    End Function

    ''' <summary>
    ''' The data file is deleted before its log file with no handling, so if the first delete
    ''' throws, the log file stays and the exception reaches the caller.
    ''' </summary>
    Public Shared Sub SmazLocalDBFile()
        My.Computer.FileSystem.DeleteFile(LocalDBFile)
        My.Computer.FileSystem.DeleteFile(LocalDBLogFile)
    End Sub
    Public Shared Sub SmazLocalDBTestFile()
        My.Computer.FileSystem.DeleteFile(LocalDBTestFile)
        My.Computer.FileSystem.DeleteFile(LocalDBLogTestFile)
    End Sub

    Public Sub New()
        ' Any instantiation throws, so the class is used only through its shared members.
        Throw New NotImplementedException("Konstruktor by se neměl volat!")
    End Sub


    Public Shared Sub StartLocalDB()
        Try
            ' Runs sqllocaldb start for instance v11.0 hidden and waits with no timeout, so the
            ' call blocks until the tool exits.
            Dim oInfo As New ProcessStartInfo("sqllocaldb", "start v11.0")
            Using oProcess As New Process
                oInfo.RedirectStandardOutput = True
                oInfo.UseShellExecute = False
                oInfo.CreateNoWindow = True
                oProcess.StartInfo = oInfo
                oProcess.Start()
                oProcess.WaitForExit()
            End Using

        Catch ex As Exception
            ' The error is written through the System connection, and the name is then set to
            ' Local whatever it was before. LogError swallows its own failures, so this reset
            ' always runs before the rethrow.
            clsLogError.ConnectionNameForLogError = "System"
            clsLogError.LogError(ex)
            clsLogError.ConnectionNameForLogError = "Local"
            Throw
        End Try
    End Sub

    Public Shared Sub VytvorPravidlaProFirewall(ByVal IPAdresaServeru As String)
        Try
            ' Double quotes are stripped so the value cannot close the quoted remoteip argument
            ' early.
            IPAdresaServeru = Replace(IPAdresaServeru, """", "")
            Dim p As New Process
            Dim pa(2) As ProcessStartInfo
            ' Rules with these names are deleted first so repeated calls do not pile up
            ' duplicates; a delete that finds nothing, as on the first run, is not checked.
            pa(0) = New ProcessStartInfo("netsh.exe", "advfirewall firewall delete rule name=""DTC RPC (ISKaM)""")
            pa(1) = New ProcessStartInfo("netsh.exe", "advfirewall firewall delete rule name=""DTC RPC-EPMAP (ISKaM)""")
            pa(2) = New ProcessStartInfo("netsh.exe", "advfirewall firewall delete rule name=""DTC MSDTC TCP-In (ISKaM)""")
            ' Each netsh call gets up to 10 seconds, after which the loop moves on.
            Dim TimeOut As Integer = 10000
            For Each poi As ProcessStartInfo In pa
                poi.RedirectStandardOutput = True
                poi.UseShellExecute = False
                poi.CreateNoWindow = True
                ' One Process object is reused for all six commands by swapping StartInfo before
                ' each Start.
                p.StartInfo = poi
                p.Start()
                p.WaitForExit(TimeOut)
            Next

            ' The recreated rules allow inbound TCP only from the given address: dynamic RPC and
            ' endpoint-mapper ports for svchost, and any port for msdtc.exe.
            pa(0) = New ProcessStartInfo("netsh.exe", "advfirewall firewall add rule name=""DTC RPC (ISKaM)"" program=""%SystemRoot%\system32\svchost.exe"" enable=yes remoteip=""" & IPAdresaServeru & _
                                         """ profile=any dir=in protocol=TCP localport=RPC remoteport=Any action=allow description=""Vytvoril ISKaM 4""")
            pa(1) = New ProcessStartInfo("netsh.exe", "advfirewall firewall add rule name=""DTC RPC-EPMAP (ISKaM)"" program=""%SystemRoot%\system32\svchost.exe"" enable=yes remoteip=""" & IPAdresaServeru & _
                                         """ profile=any dir=in protocol=TCP localport=RPC-EPMap remoteport=Any action=allow description=""Vytvoril ISKaM 4""")
            pa(2) = New ProcessStartInfo("netsh.exe", "advfirewall firewall add rule name=""DTC MSDTC TCP-In (ISKaM)"" program=""%SystemRoot%\system32\msdtc.exe"" enable=yes remoteip=""" & IPAdresaServeru & _
                                         """ profile=any dir=in protocol=TCP localport=Any remoteport=Any action=allow description=""Vytvoril ISKaM 4""")
            For Each poi As ProcessStartInfo In pa
                poi.RedirectStandardOutput = True
                poi.UseShellExecute = False
                poi.CreateNoWindow = True
                p.StartInfo = poi
                p.Start()
                p.WaitForExit(TimeOut)
            Next

        Catch ex As Exception
            ' Failures are only logged, and the caller gets no signal that the rules were not set.
            clsLogError.LogError(ex)
        End Try

    End Sub

    Public Shared Sub NainstalujMSDTC()
        Try
            ' Runs msdtc -install hidden and waits for it, then checks the service with the flag
            ' set so a service that is still missing does not trigger another install.
            Dim oInfo As New ProcessStartInfo("msdtc", "-install")
            Using oProcess As New Process
                oInfo.RedirectStandardOutput = True
                oInfo.UseShellExecute = False
                oInfo.CreateNoWindow = True
                oProcess.StartInfo = oInfo
                oProcess.Start()
                oProcess.WaitForExit()
            End Using
            ZkontrolujStavMSDTC(True)
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts MSDTC if it is not running. ServiceController raises InvalidOperationException when
    ''' the service is missing or cannot be started. Without the flag, that leads to one
    ''' NainstalujMSDTC call, which calls back here with the flag set, so a second failure is
    ''' rethrown and then logged inside NainstalujMSDTC.
    ''' </summary>
    Public Shared Sub ZkontrolujStavMSDTC(Optional ByVal ZamezitCykleni As Boolean = False)
        Try
            Using sc As New ServiceProcess.ServiceController("MSDTC")
                If sc.Status <> ServiceControllerStatus.Running Then
                    sc.Start()
                End If
            End Using
        Catch ex As InvalidOperationException
            If ZamezitCykleni Then
                Throw ex
            Else
                NainstalujMSDTC()
            End If
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any exception, including a missing service, yields False, so False does not separate an
    ''' absent service from a stopped one.
    ''' </summary>
    Public Shared Function BeziMSDTC() As Boolean
        Try
            Using sc As New ServiceProcess.ServiceController("MSDTC")
                If sc.Status = ServiceControllerStatus.Running Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function BeziLocalDB() As Boolean

        Try
            Using oProcess As New Process
                Dim TimeOut As Integer = 10000
                ' Asks sqllocaldb about instance v11.0, waits up to 10 seconds, then reads all
                ' output lines and joins them without separators.
                Dim oInfo As New ProcessStartInfo("sqllocaldb", "info v11.0")
                oInfo.RedirectStandardOutput = True
                oInfo.UseShellExecute = False
                oInfo.CreateNoWindow = True
                oProcess.StartInfo = oInfo
                oProcess.Start()
                Dim sb As New StringBuilder
                oProcess.WaitForExit(TimeOut)
                Do Until oProcess.StandardOutput.EndOfStream
                    sb.Append(oProcess.StandardOutput.ReadLine())
                Loop
                ' Returns True only if Running appears anywhere in the output. A failure such as
                ' sqllocaldb not being installed makes the catch return False.
                If sb.ToString.Contains("Running") Then
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Return False
        End Try

    End Function


End Class
