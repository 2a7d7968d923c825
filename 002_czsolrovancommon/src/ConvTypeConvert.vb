''' <summary>
''' Passes the same object through unchanged in both directions.
''' </summary>
Public Class ConvTypeConvert
    Inherits ConvFunction

    Sub New()
        MyBase.New(Nothing)
        Me.Funct = New Func(Of Object, Object)(AddressOf DoConvert)
        Me.FunctBack = New Func(Of Object, Object)(AddressOf DoConvert)
    End Sub

    ''' <summary>
    ''' Funct and FunctBack both point here, so a round trip returns the original reference.
    ''' </summary>
    Private Function DoConvert(x As Object) As Object
        Return x
    End Function

End Class
