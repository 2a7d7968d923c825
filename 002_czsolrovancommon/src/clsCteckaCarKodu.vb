' Connects to a barcode scanner through POS for .NET and raises NactenyKod with each scanned
' label. The constructor walks the scanners whose service object is SYMBOL_SCANNER, opening,
' claiming and enabling each in turn. It closes the previous scanner each time, so the last one
' that opens without error stays in use. DataEvent delivers the label bytes, which NactenKod
' decodes and passes on from a background thread.
Imports System.Timers
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.PointOfService

Public Class clsCteckaCarKodu

#Region "Event Args"
    Public Class NactenyKodEventArgs
        Inherits EventArgs

        Public Property Kod As String
    End Class
#End Region

    Public Event NactenyKod(ByVal sender As Object, ByVal e As NactenyKodEventArgs)

    Private mExplorer As PosExplorer
    Private mCtecka As Scanner

    Public Sub New()
        mExplorer = New PosExplorer

        For Each device As DeviceInfo In mExplorer.GetDevices("Scanner").Cast(Of DeviceInfo).Where(Function(f) f.ServiceObjectName = "SYMBOL_SCANNER")
            ' A device that is already held is skipped. If opening or claiming fails, the error is
            ' logged, the scanner is closed and mCtecka is left Nothing for that device.
            If device Is Nothing OrElse device.IsDeviceInfoOf(mCtecka) Then Continue For
            If mCtecka IsNot Nothing Then
                mCtecka.Close()
                mCtecka = Nothing
            End If
            mCtecka = TryCast(mExplorer.CreateInstance(device), Scanner)
            If mCtecka IsNot Nothing Then
                Try
                    mCtecka.Open()
                    ' Claim waits up to 1000 ms for exclusive access to the device.
                    mCtecka.Claim(1000)
                    mCtecka.DeviceEnabled = True
                    mCtecka.DataEventEnabled = True
                    mCtecka.DecodeData = True
                    AddHandler mCtecka.DataEvent, AddressOf NactenKod
                    AddHandler mCtecka.ErrorEvent, AddressOf NactenaChyba
                Catch ex As Exception
                    clsLogError.LogError(ex)
                    Try
                        mCtecka.Close()
                    Catch closeEx As Exception
                        clsLogError.LogError(closeEx)
                    End Try
                    mCtecka = Nothing
                End Try

            End If
        Next device
    End Sub

    ''' <summary>
    ''' ScanDataLabel is decoded as ASCII, so any byte above 127 becomes ?. POS for .NET switches
    ''' data events off after each delivery, so DataEventEnabled is set again to receive the next
    ''' scan. NactenaChyba does the same after an error.
    ''' </summary>
    Private Sub NactenKod(ByVal sender As Object, ByVal e As DataEventArgs)
        Try
            Dim ascii As ASCIIEncoding = New ASCIIEncoding()
            Dim label As String = ascii.GetString(mCtecka.ScanDataLabel)
            clsLogError.RunAsLoggedBackgroundThread(Sub() OnNactenyKod(New NactenyKodEventArgs With {.Kod = label}))
            mCtecka.DataEventEnabled = True
        Catch ex As System.Exception
            clsLogError.LogError(ex)

        End Try
    End Sub

    Private Sub NactenaChyba(sender As Object, e As DeviceErrorEventArgs)
        mCtecka.DataEventEnabled = True
    End Sub

    Protected Sub OnNactenyKod(ByVal e As NactenyKodEventArgs)
        RaiseEvent NactenyKod(Me, e)
    End Sub

End Class
