' Fires a POS for .NET cash drawer, found by logical name, without holding the device between
' uses. Each open request runs on a logged background thread. It performs the open, claim, enable,
' kick, disable, release and close steps in turn, under one per-instance lock, so overlapping
' requests run one after another.
Imports Microsoft.PointOfService

Public Class clsPOSCashDrawer : Implements iPokladniZasuvka

  Private mDrawer As CashDrawer = Nothing
  Private mDrawerSyncLock As New Object()

  Public Shared Function ExistujeCashDrawer(ByVal LogicalName As String) As Boolean
    Try
      Dim explorer As PosExplorer = New PosExplorer()
      ' Any exception from the device lookup is treated as the drawer being absent.
      Return Not (explorer.GetDevice(DeviceType.CashDrawer, _
           LogicalName) Is Nothing)
    Catch ex As Exception
      Return False
    End Try
  End Function

  Public Sub New(ByVal LogicalName As String)

    Dim deviceInfo As DeviceInfo = Nothing

    Dim explorer As PosExplorer = New PosExplorer()
    deviceInfo = explorer.GetDevice(DeviceType.CashDrawer, LogicalName)
    If Not deviceInfo Is Nothing Then
      ' If the name is not found, mDrawer stays Nothing.
      mDrawer = explorer.CreateInstance(deviceInfo)
    End If

  End Sub

  Public Sub OtevriSuplik() Implements iPokladniZasuvka.OtevriSuplik
    clsLogError.RunAsLoggedBackgroundThread(AddressOf OtevriCore)
  End Sub

  Private Sub OtevriCore()
    SyncLock mDrawerSyncLock
      Try

        mDrawer.Open()

        ' Waits up to 1000 ms for exclusive access; a timeout throws and goes to the cleanup
        ' below.
        mDrawer.Claim(1000)
        mDrawer.DeviceEnabled = True
        mDrawer.OpenDrawer()
        mDrawer.DeviceEnabled = False

        mDrawer.Release()
        mDrawer.Close()

      Catch ex As Exception
        clsLogError.LogError(ex)
        ' Undoes only the steps that took effect, in reverse order, so a later request can open
        ' the device again; errors here are ignored because the first one is already logged.
        Try
          If mDrawer.DeviceEnabled = True Then
            mDrawer.DeviceEnabled = False
          End If
          If mDrawer.Claimed Then
            mDrawer.Release()
          End If
          mDrawer.Close()
        Catch ex2 As Exception
        End Try
      End Try
    End SyncLock
  End Sub

End Class
