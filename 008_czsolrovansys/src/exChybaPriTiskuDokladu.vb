''' <summary>
''' Tisk dokladu selhal; původní chyba je ve vnitřní výjimce.
''' </summary>
Public Class exChybaPriTiskuDokladu
    Inherits Exception

    Public Sub New(ByVal Zprava As String, ByVal VnitrniVyjimka As Exception)
        MyBase.New(Zprava, VnitrniVyjimka)
    End Sub
End Class
