''' <summary>
''' Single shared instance, reachable only through GetParams because the constructor is private,
''' holding two nullable IDs and a database name that error logging reads.
''' </summary>
Public Class clsGlobalParams

    Private Shared mParams As New clsGlobalParams

    Public Shared Function GetParams() As clsGlobalParams
        Try
            Return mParams
        Catch ex As Exception
            clsLogError.LogError(ex)
            Throw
        End Try
    End Function

    Private Sub New()
    End Sub

    Public Property IDPrihlasenehoUzivatele As Integer?
    Public Property IDTerminalu As Integer?
    Public Property LocalDBName As String
End Class
