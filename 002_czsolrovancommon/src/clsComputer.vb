' Provides one shared per-process object that reports machine identity and resource figures and
' holds the point-of-sale devices that the rest of the program registers. Identity values are read
' on first access and cached in fields or static locals, so later reads are cheap and return the
' first result: the board serial and processor ID come from WMI, the MAC list from network
' interfaces and the machine SID from directory services. Resource figures are shared properties
' that sample performance counters or machine info on every read. Device slots start as Nothing
' and are filled only by the matching Set method.
Imports System.Management.Instrumentation
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Diagnostics
Imports Microsoft.VisualBasic.Devices
Public Class clsComputer

#Region " Singleton "

    ''' <summary>
    ''' The Static local is created on the first call and reused after that. Visual Basic guards
    ''' that initialization, so concurrent first callers get the same instance.
    ''' </summary>
    Public Shared Function ThisComputer() As clsComputer
        Static Instance As New clsComputer
        Return Instance
    End Function

    ''' <summary>
    ''' Private so that ThisComputer is the only way to obtain an instance.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

    Private mBoardID As String = ""
    Private mMACs(-1) As String
    Private mZnakovaTiskarna As iZnakovaTiskarna = Nothing
    Private mPokladniZasuvka As iPokladniZasuvka = Nothing
    Private mDisplej As iDisplej = Nothing
    Private mCteckaDokladu As clsCteckaDokladu

    Private mCteckaCarKodu As clsCteckaCarKodu

    ''' <summary>
    ''' Returns the ProcessorID of the first processor instance that has one. It returns an empty
    ''' string when none has one or when the WMI query raises a ManagementException. BoardID uses it
    ''' as a fallback.
    ''' </summary>
    Private Function CisloProcesoru() As String
        Dim query As ManagementClass = Nothing
        Try
            query = New ManagementClass("Win32_Processor")
            For Each queryObj As ManagementObject In query.GetInstances()
                If queryObj("ProcessorID") IsNot Nothing Then
                    Return queryObj("ProcessorID").ToString
                End If
            Next
        Catch err As ManagementException

        Finally
            If Not query Is Nothing Then query.Dispose()
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Reads objectSID from the first child of the local WinNT computer entry, which is a local
    ''' account, and returns its AccountDomainSid. That value is the machine part of the account
    ''' SID. First throws if the computer entry has no children.
    ''' </summary>
    Private Function GetComputerSid() As Security.Principal.SecurityIdentifier
        Dim de As System.DirectoryServices.DirectoryEntry = Nothing

        de = New System.DirectoryServices.DirectoryEntry(String.Format("WinNT://{0},Computer", Environment.MachineName))

        Dim ud As System.DirectoryServices.DirectoryEntry = Nothing
        Try
            ud = (From chld In de.Children.Cast(Of System.DirectoryServices.DirectoryEntry)()).First()

            Dim sid As New Security.Principal.SecurityIdentifier(DirectCast(ud.InvokeGet("objectSID"), Byte()), 0)

            Return sid.AccountDomainSid
        Finally
            If ud IsNot Nothing Then ud.Dispose()
            de.Dispose()
        End Try

    End Function

    Public ReadOnly Property ComputerSID As String
        Get
            ' Evaluated once per instance, which means once per process for this singleton. An
            ' exception here reaches the caller.
            Static _sid As String = GetComputerSid.ToString
            Return _sid
        End Get
    End Property

    Public ReadOnly Property BoardID() As String
        Get
            ' An empty string means the value is not yet resolved, so on a machine where the query
            ' yields nothing the WMI query runs again on every read.
            If mBoardID = "" Then
                Dim query As ManagementClass = Nothing
                Try

                    query = New ManagementClass("Win32_BaseBoard")

                    ' Each base board instance overwrites mBoardID, so with several boards the
                    ' last one wins. A board without a SerialNumber falls back to the processor
                    ' ID.
                    For Each queryObj As ManagementObject In query.GetInstances()

                        If queryObj("SerialNumber") IsNot Nothing Then
                            mBoardID = queryObj("SerialNumber").ToString
                        Else
                            mBoardID = CisloProcesoru()

                        End If
                    Next
                Catch err As ManagementException

                Finally
                    If Not query Is Nothing Then query.Dispose()
                End Try
            End If
            Return mBoardID
        End Get
    End Property


    Public ReadOnly Property MACs() As String()
        Get
            ' The list is cached only when at least one address was found. With none, the array
            ' stays empty and the interfaces are enumerated again on the next read.
            If mMACs.Length = 0 Then
                Dim x As Integer = 0
                ' Fixed buffer of 101 slots, trimmed afterwards to the number actually filled.
                Dim Adresy(100) As String
                Dim Ifaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

                For Each iface In Ifaces
                    Select Case iface.NetworkInterfaceType
                        ' Only interfaces typed exactly as Ethernet are collected. Wireless,
                        ' loopback and all other types are skipped.
                        Case Net.NetworkInformation.NetworkInterfaceType.Ethernet
                            Dim phyAdr As PhysicalAddress = iface.GetPhysicalAddress
                            If Not phyAdr Is Nothing Then
                                Adresy(x) = phyAdr.ToString
                                x = x + 1
                            End If
                    End Select

                Next
                ' With x = 0 the upper bound becomes -1, which gives an empty array.
                ReDim Preserve Adresy(x - 1)
                mMACs = Adresy
            End If

            Return mMACs
        End Get
    End Property

    Public Shared ReadOnly Property VyuzitiProcesoru As Integer
        Get
            Using c As New PerformanceCounter("Processor", "% Processor Time", "_Total")
                ' The first NextValue of a rate counter has no earlier sample and returns 0.
                ' Waiting one second lets the second call report usage over that interval, so each
                ' read blocks the caller for about a second.
                c.NextValue()
                Threading.Thread.Sleep(1000)
                Return c.NextValue
            End Using
        End Get
    End Property

    Public Shared ReadOnly Property DostupnaPamet As Integer
        Get
            Using c As New PerformanceCounter("Memory", "Available MBytes")
                ' Returns the second sample, converted from Single to Integer megabytes.
                c.NextValue()
                Return c.NextValue
            End Using
        End Get
    End Property

    Public Shared ReadOnly Property FyzickaPamet As Integer
        Get
            Dim pc As New ComputerInfo
            ' Dividing the bytes twice by 1024 gives megabytes, which are rounded to Integer on
            ' return. For example, 8589934592 bytes yield 8192.
            Return pc.TotalPhysicalMemory / 1024 / 1024
        End Get
    End Property

    Public ReadOnly Property HostName As String
        Get
            Return IPGlobalProperties.GetIPGlobalProperties.HostName
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until SetZnakovaTiskarna is called. The other device properties below follow
    ''' the same pattern with their own Set methods.
    ''' </summary>
    Public ReadOnly Property ZnakovaTiskarna() As iZnakovaTiskarna
        Get
            Return mZnakovaTiskarna
        End Get
    End Property

    Public Sub SetZnakovaTiskarna(Tiskarna As iZnakovaTiskarna)
        mZnakovaTiskarna = Tiskarna
    End Sub

    Public ReadOnly Property CteckaDokladu As clsCteckaDokladu
        Get
            Return mCteckaDokladu
        End Get
    End Property

    Public Sub SetCteckaDokladu(Ctecka As clsCteckaDokladu)
        mCteckaDokladu = Ctecka
    End Sub


    Public ReadOnly Property CteckaCarKodu As clsCteckaCarKodu
        Get
            Return mCteckaCarKodu
        End Get
    End Property

    Public Sub SetCteckaCarovychKodu(Ctecka As clsCteckaCarKodu)
        mCteckaCarKodu = Ctecka
    End Sub

    Public ReadOnly Property PokladniZasuvka() As iPokladniZasuvka
        Get
            Return mPokladniZasuvka
        End Get
    End Property

    Public Sub SetPokladniZasuvka(Zasuvka As iPokladniZasuvka)
        mPokladniZasuvka = Zasuvka
    End Sub

    Public ReadOnly Property Displej() As iDisplej
        Get
            Return mDisplej
        End Get
    End Property

    Public Sub SetDisplej(Displej As iDisplej)
        mDisplej = Displej
    End Sub

End Class
