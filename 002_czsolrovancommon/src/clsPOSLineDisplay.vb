' Writes text to a two-line POS for .NET line display, which the constructor opens, claims and
' enables once and keeps claimed. Each write request is handed to a logged background thread. A
' per-line counter lets only the newest pending write for a line reach the device. A lock shared
' by all instances keeps device calls from overlapping. Text is stripped of diacritics and padded
' or cut to the line width before output.
Imports System.Windows
Imports Microsoft.PointOfService

Public Class clsPOSLineDisplay : Implements iDisplej

  Private mDisplay As LineDisplay = Nothing
  ''' <summary>
  ''' Line width in characters; every output string is made exactly this long so it overwrites the
  ''' whole previous line.
  ''' </summary>
  Private mDelkaRadku As Integer = 20
  Private Shared mSyncDisplay As New Object
  Private mVerze(1) As Integer


  Public Sub New(ByVal LogicalName As String)

    Dim deviceInfo As DeviceInfo = Nothing

    Dim explorer As PosExplorer = New PosExplorer()
    deviceInfo = explorer.GetDevice(DeviceType.LineDisplay, LogicalName)
    If Not deviceInfo Is Nothing Then
      mDisplay = explorer.CreateInstance(deviceInfo)
      mDisplay.Open()
      mDisplay.Claim(1000)
      mDisplay.DeviceEnabled = True
    End If

  End Sub

  Public Sub DruhyRadek(ByVal Text As String, ByVal Zarovnani As System.Windows.TextAlignment) Implements iDisplej.DruhyRadek
    ' With no device found, write calls do nothing.
    If mDisplay Is Nothing Then
    Else
      ' The closure keeps this request's number; if a newer call has bumped the counter by the
      ' time the lock is taken, this write is skipped as stale.
      Dim v As Integer = System.Threading.Interlocked.Increment(mVerze(1))
      clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                SyncLock mSyncDisplay
                                                  If v = mVerze(1) Then VypisCore(1, Text, Zarovnani)
                                                End SyncLock
                                              End Sub)
    End If
  End Sub

  Public Sub PrvniRadek(ByVal Text As String, ByVal Zarovnani As System.Windows.TextAlignment) Implements iDisplej.PrvniRadek
    If mDisplay Is Nothing Then
    Else
      Dim v As Integer = System.Threading.Interlocked.Increment(mVerze(0))
      clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                SyncLock mSyncDisplay
                                                  If v = mVerze(0) Then VypisCore(0, Text, Zarovnani)
                                                End SyncLock
                                              End Sub)
    End If
  End Sub

  Private Sub VypisCore(ByVal Radek As Integer, ByVal Text As String, ByVal Zarovnani As System.Windows.TextAlignment)
    Try

      Dim Vystup As String
      Vystup = clsGlobalTools.OdstranDiakritiku(Text)
      Select Case Zarovnani
        Case TextAlignment.Right
          ' Pads with spaces on the left and keeps the rightmost 20: "ABC" becomes 17 spaces plus
          ' "ABC"; longer text keeps its last 20 characters.
          Vystup = Right$(Space(mDelkaRadku) & Vystup, mDelkaRadku)
        Case TextAlignment.Center
          Vystup = Left(Vystup, mDelkaRadku)
          ' Example: "ABC" gives z = 17, so 8 spaces go before and 9 after, 20 in all.
          Dim z As Integer = mDelkaRadku - Vystup.Length
          Vystup = Left(Space(CInt(Math.Floor(z / 2))) _
                      & Vystup _
                      & Space(CInt(Math.Ceiling(z / 2))), mDelkaRadku)
        Case Else
          Vystup = Left(Vystup & Space(mDelkaRadku), mDelkaRadku)
      End Select

      mDisplay.DisplayTextAt(Radek, 0, Vystup)

    Catch ex As Exception
      clsLogError.LogError(ex)
      ' The display is disabled and released but not closed, and nothing here enables it again.
      Try
        If mDisplay.DeviceEnabled = True Then
          mDisplay.DeviceEnabled = False
        End If
        If mDisplay.Claimed Then
          mDisplay.Release()
        End If
      Catch ex2 As Exception
      End Try
    End Try
  End Sub


End Class
