''' <summary>
''' Exposes one shared, writable string array to the whole application.
''' </summary>
Public Class clsCommandLineArgs
    Public Shared Property CommandLineArgs As String()
End Class
