' Stand-in for the raw-input keyboard helper InputDevice (a Windows device interface that no
' registry serves). It finds no devices: EnumerateDevices returns 0, ProcessMessage handles
' nothing and KeyPressed is never raised, so the reader's keyboard-wedge path stays idle.
' It sits in the global namespace, where clsCtecka finds it before WPF's InputDevice.

Public Class InputDevice

    ''' <summary>A keyboard known to raw input.</summary>
    Public Class DeviceInfo
        Public Property Name As String
        Public Property UniqueID As String
        Public Property myKey As System.Windows.Forms.Keys
    End Class

    Public Class KeyControlEventArgs
        Inherits EventArgs

        Public Sub New(ByVal Keyboard As DeviceInfo)
            Me.Keyboard = Keyboard
        End Sub

        Public ReadOnly Property Keyboard As DeviceInfo
        Public Property Handled As Boolean
    End Class

    Public Delegate Sub KeyPressedEventHandler(ByVal sender As Object, ByVal e As KeyControlEventArgs)
    Public Event KeyPressed As KeyPressedEventHandler

    Private ReadOnly mHwnd As IntPtr

    ''' <summary>Registers the window that would receive raw input.</summary>
    Public Sub New(ByVal hwnd As IntPtr)
        mHwnd = hwnd
    End Sub

    ''' <summary>The number of keyboards found: none here.</summary>
    Public Shared Function EnumerateDevices() As Integer
        Return 0
    End Function

    ''' <summary>True when the message was raw keyboard input and was handled; with no devices, never.</summary>
    Public Function ProcessMessage(ByVal message As System.Windows.Forms.Message) As Boolean
        Return False
    End Function

End Class
