''' <summary>
''' Exposes four diagnostic checks as public shared functions, each passing straight through to a
''' SystemDB function and returning its integer result unchanged.
''' </summary>
Public Class clsDiagnostiky

    Public Shared Function KontrolaStavuKont() As Integer
        Return SystemDB.KontrolaStavuKontSouctem()
    End Function

    Public Shared Function ChybneUhrazenePohledavky() As Integer
        Return SystemDB.ChybneUhrazenePohledavky()
    End Function
    Public Shared Function VyuctovaniBezPohledavky() As Integer
        Return SystemDB.VyuctovaniBezPohledavky()
    End Function

    Public Shared Function KontrolaStavuSkladu() As Integer
        Return SystemDB.KontrolaStavuSkladu()
    End Function

End Class
