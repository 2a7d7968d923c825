' Stand-in for POS for .NET (Microsoft.PointOfService), the device layer for cash drawers, line
' displays, receipt printers and scanners; no registry serves it. PosExplorer finds no device,
' so the callers' own "no device" paths run. The device classes exist for their declarations;
' with no device behind them, Open throws.

Namespace Microsoft.PointOfService

    ''' <summary>Device type names as PosExplorer takes them.</summary>
    Public NotInheritable Class DeviceType
        Private Sub New()
        End Sub
        Public Const CashDrawer As String = "CashDrawer"
        Public Const LineDisplay As String = "LineDisplay"
        Public Const PosPrinter As String = "PosPrinter"
        Public Const Scanner As String = "Scanner"
    End Class

    Public Enum PrinterStation
        Receipt = 2
    End Enum

    ''' <summary>A device found by PosExplorer.</summary>
    Public Class DeviceInfo
        Public Property Type As String
        Public Property LogicalNames As String()
        Public Property ServiceObjectName As String

        Public Function IsDeviceInfoOf(ByVal device As PosCommon) As Boolean
            Return device IsNot Nothing AndAlso device.DeviceInfo Is Me
        End Function
    End Class

    Public Class DeviceCollection
        Inherits System.Collections.ObjectModel.Collection(Of DeviceInfo)
    End Class

    ''' <summary>Finds the POS devices installed on this machine: none here.</summary>
    Public Class PosExplorer
        Public Function GetDevices(ByVal type As String) As DeviceCollection
            Return New DeviceCollection()
        End Function

        Public Function GetDevice(ByVal type As String, ByVal logicalName As String) As DeviceInfo
            Return GetDevices(type).FirstOrDefault(Function(d) d.LogicalNames IsNot Nothing AndAlso d.LogicalNames.Contains(logicalName))
        End Function

        Public Function CreateInstance(ByVal device As DeviceInfo) As PosCommon
            If device Is Nothing Then Throw New ArgumentNullException(NameOf(device))
            Select Case device.Type
                Case DeviceType.CashDrawer : Return New CashDrawer(device)
                Case DeviceType.LineDisplay : Return New LineDisplay(device)
                Case DeviceType.PosPrinter : Return New PosPrinter(device)
                Case DeviceType.Scanner : Return New Scanner(device)
            End Select
            Throw New PosControlException("Unknown device type " & device.Type & ".")
        End Function
    End Class

    Public Class PosControlException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>What every device has: open, claim, enable, release, close.</summary>
    Public MustInherit Class PosCommon
        Private mOpen As Boolean

        Protected Sub New(ByVal device As DeviceInfo)
            Me.DeviceInfo = device
        End Sub

        Public ReadOnly Property DeviceInfo As DeviceInfo
        Public ReadOnly Property Claimed As Boolean
        Public Property DeviceEnabled As Boolean

        Public Sub Open()
            Throw New PosControlException("No POS device " & DeviceInfo.ServiceObjectName & " is present.")
        End Sub

        Public Sub Claim(ByVal timeout As Integer)
            ' mOpen is never set, so Claim always throws and Claimed stays False; in POS for .NET
            ' a successful Open lets Claim take the device.
            If Not mOpen Then Throw New PosControlException("The device is not open.")
        End Sub

        Public Sub Release()
            _Claimed = False
        End Sub

        Public Sub Close()
            DeviceEnabled = False
            _Claimed = False
            mOpen = False
        End Sub
    End Class

    Public Class CashDrawer
        Inherits PosCommon
        Public Sub New(ByVal device As DeviceInfo)
            MyBase.New(device)
        End Sub
        Public Sub OpenDrawer()
        End Sub
    End Class

    Public Class LineDisplay
        Inherits PosCommon
        Public Sub New(ByVal device As DeviceInfo)
            MyBase.New(device)
        End Sub
        Public Sub DisplayTextAt(ByVal row As Integer, ByVal column As Integer, ByVal data As String)
        End Sub
    End Class

    Public Class PosPrinter
        Inherits PosCommon
        Public Sub New(ByVal device As DeviceInfo)
            MyBase.New(device)
        End Sub
        ''' <summary>
        ''' A fixed 40 here; POS for .NET reports the line width that the printer's service object
        ''' gives.
        ''' </summary>
        Public ReadOnly Property RecLineChars As Integer = 40
        Public Sub PrintNormal(ByVal station As PrinterStation, ByVal data As String)
        End Sub
    End Class

    Public Class DataEventArgs
        Inherits EventArgs
    End Class

    Public Class DeviceErrorEventArgs
        Inherits EventArgs
    End Class

    Public Class Scanner
        Inherits PosCommon
        Public Sub New(ByVal device As DeviceInfo)
            MyBase.New(device)
        End Sub
        Public Property DataEventEnabled As Boolean
        Public Property DecodeData As Boolean
        ''' <summary>
        ''' Always empty, and DataEvent and ErrorEvent are never raised; with POS for .NET a real
        ''' scanner fills the label and raises DataEvent on each scan.
        ''' </summary>
        Public ReadOnly Property ScanDataLabel As Byte() = New Byte() {}
        Public Event DataEvent As EventHandler(Of DataEventArgs)
        Public Event ErrorEvent As EventHandler(Of DeviceErrorEventArgs)
    End Class

End Namespace
