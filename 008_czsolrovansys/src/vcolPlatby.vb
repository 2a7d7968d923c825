Imports cz.solrovan.common

''' <summary>
''' Platby jednoho terminálu a způsobu platby za období (obě meze včetně). Řádky se před vytvořením
''' pohledu dotáhnou do sdílené tabulky plateb, která se jinak plní jen po jednom.
''' </summary>
Public Class vcolPlatby
    Inherits ViewBasedCollection(Of clsPlatba, Guid)

    Public Sub New(ByVal IDTerminaly As Short, ByVal Zacatek As Date, ByVal Konec As Date, ByVal ZpusobPlatby As ZpusobyPlatby)
        MyBase.New(NactiPlatby(IDTerminaly, Zacatek, Konec, ZpusobPlatby), "Uhrazeno")
    End Sub

    Private Shared Function NactiPlatby(ByVal IDTerminaly As Short, ByVal Zacatek As Date, ByVal Konec As Date, ByVal ZpusobPlatby As ZpusobyPlatby) As String
        TableBasedCollection(Of clsPlatba, Guid).UpdateSharedTable("IDTerminaly=@IDTerminaly AND Uhrazeno>=@Zacatek AND Uhrazeno<=@Konec AND IDkZpusobyPlatby=@Zpusob", New clsSQLDatabase.DbTableType("IDTerminaly", "SmallInt", IDTerminaly),
                                                                   New clsSQLDatabase.DbTableType("Zacatek", "DateTime", Zacatek), New clsSQLDatabase.DbTableType("Konec", "DateTime", Konec), New clsSQLDatabase.DbTableType("Zpusob", "Char", Chr(ZpusobPlatby)))
        Return "IDTerminaly=" & clsSQLDatabase.NotNullFiltr(IDTerminaly) & " AND Uhrazeno>=" & clsSQLDatabase.NotNullFiltr(Zacatek) & " AND Uhrazeno<=" & clsSQLDatabase.NotNullFiltr(Konec) & " AND IDkZpusobyPlatby='" & Chr(ZpusobPlatby) & "'"
    End Function
End Class
