Imports System
Imports Microsoft.Win32
Imports System.Net.Sockets
Imports System.Net

Public Class clsTestLocalDB

    ''' <summary>
    ''' Otestuje SQL dotaz na lokální databázi, bez transakce
    ''' </summary>    
    Public Shared Function OtestujSQLDotazLokalne() As clsTestLocalDBResult
        Return SystemDB.TestSQLDotazLocalDB
    End Function

    ''' <summary>
    ''' Otestuje SQL dotaz na server, bez transakce
    ''' </summary>    
    Public Shared Function OtestujSQLDotazNaServer() As clsTestLocalDBResult
        Return SystemDB.TestSQLDotazNaServerLocalDB
    End Function


    ''' <summary>
    ''' Otestuje SQL dotaz na server, v transakci
    ''' </summary>    
    Public Shared Function OtestujSQLDotazNaServerVTransakci() As clsTestLocalDBResult
        Return SystemDB.TestSQLDotazNaServerVTransakciLocalDB
    End Function

    ''' <summary>
    ''' Zjistí, jestli je nainstalován SQL Native Client
    ''' </summary>    
    Public Shared Function OtestujSQLNativeClient() As Boolean

        ' Opened read-only, and only whether the key exists is checked. Its values are not read.
        Dim klic As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Native Client 11.0\CurrentVersion", False)

        ' Only the 11.0 key is looked for, so another client version gives False.
        If Not klic Is Nothing Then
            klic.Close()
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function PrelinkujServer() As clsTestLocalDBResult
        Return SystemDB.PrelinkujServerVLocalDBNasilne()
    End Function

    ''' <summary>
    ''' Test availability of TCP port on managed server
    ''' </summary>
    ''' <param name="CisloPortu">Number of TCP port to test</param>    
    ''' <returns>Boolean - TRUE - OK | FALSE - NOT available</returns>
    Public Shared Function OtestujPort(ByVal CisloPortu As Integer) As Boolean

        Dim ToTest As IPAddress
        Dim sAdresaServeru As String
        Dim VysledekTestu As Boolean = False

        If clsJadroISKAM.GetJadro().TestMode Then
            sAdresaServeru = cz.solrovan.sys.clsPripojeni.ServerAddressTest
        Else
            sAdresaServeru = cz.solrovan.sys.clsPripojeni.ServerAddress
        End If

        'Neni sance bezet povoleny port na loopback - vrati true
        If sAdresaServeru = "127.0.0.1" Or sAdresaServeru = "::1" Then
            Return True
        End If

        ' Parse accepts only a literal IP address and throws on a host name or Nothing.
        ToTest = Net.IPAddress.Parse(sAdresaServeru)

        If Not (ToTest Is Nothing) Then

            ' Both families are tried. Only the socket matching the address family can connect,
            ' and the other one's failure is swallowed.
            Dim sockIPv4 As System.Net.Sockets.Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Dim sockIPv6 As System.Net.Sockets.Socket = New Socket(AddressFamily.InterNetworkV6, SocketType.Stream, ProtocolType.Tcp)

            ' Any exception, such as a refused connection, leaves the result False.
            Try
                sockIPv4.Connect(ToTest, CisloPortu)
                sockIPv4.Disconnect(False)
                VysledekTestu = True
            Catch ex As Exception
            End Try

            Try
                sockIPv6.Connect(ToTest, CisloPortu)
                sockIPv6.Disconnect(False)
                VysledekTestu = True
            Catch ex As Exception
            End Try

            sockIPv4.Close()
            sockIPv6.Close()

        End If

        ' True only if at least one connect succeeded.
        Return VysledekTestu

    End Function

End Class
