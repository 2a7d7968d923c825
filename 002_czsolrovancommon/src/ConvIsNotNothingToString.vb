''' <summary>
''' Prevadi hodnotu na retezec podle toho, zda je nastavena.
''' </summary>
Public Class ConvIsNotNothingToString
    Inherits ConvFunction

    ''' <summary>
    ''' Hodnota pro nenastavenou hodnotu
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NothingValue As String

    ''' <summary>
    ''' Hodnota pro nastavenou hodnotu
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property NotNothingValue As String

    Public Sub New()
        MyBase.New(Nothing)
        ' Default texts are read at construction. Values set on NothingValue or NotNothingValue in
        ' markup replace them afterwards.
        NothingValue = Roos.GRS(SystemTexts.GET)
        NotNothingValue = Roos.GRS(SystemTexts.DEV)
        Funct = AddressOf NothingToString
    End Sub

    ''' <summary>
    ''' Prevada
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function NothingToString(Value As Object) As String
        Try
            ' Only null gives NothingValue. An empty string or zero counts as set.
            Return If(Value Is Nothing, NothingValue, NotNothingValue)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
