' A collection of clsSmena rows with shared helpers. They forward an exchange to systemdb, compute
' a payout from today's rate, and return views per terminal.
Option Strict On
Option Explicit On

Imports cz.solrovan.sys.clsParametr
Imports cz.solrovan.common.clsZpracovaniDokumentu

Public Class colSmeny
    Inherits cz.solrovan.common.TableBasedCollection(Of clsSmena, Integer)
    Public Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    Public Shared Function ProvedSmenuValut(ByVal MenaZdroj As clsMena, ByVal MenaCil As clsMena, ByVal CastkaPrijata As Decimal, ByVal Klient As clsKlient, ByVal Doklad As Boolean) As clsSmena
        Return cz.solrovan.sys.systemdb.ProvedSmenuValut(MenaZdroj, MenaCil, CastkaPrijata, Klient)
    End Function

    Public Shared Function PrepocitejCastkuDleAktualnihoKurzu(ByVal MenaZdroj As clsMena, ByVal MenaCil As clsMena, ByVal CastkaPrijata As Decimal) As Decimal
        Dim CastkaVyplacena As Decimal = 0
        ' Looks up today's rate for whichever currency is not the default one.
        Dim Kurz As clsKurzMeny = colKurzyMen.DejKurzMeny(CType(IIf(MenaCil.Equals(clsParametr.Jadro.VychoziMena.Hodnota), MenaZdroj, MenaCil), clsMena), Now.Date)
        If Kurz IsNot Nothing Then
            ' When MenaZdroj is the default currency, the amount is divided by ProdejValuty per
            ' Jednotka; otherwise it is multiplied by NakupValuty per Jednotka. For example,
            ' Jednotka 1 and ProdejValuty 25 turn 2500 into 100, rounded to MenaCil's decimal
            ' places with banker's rounding. With no rate, the result stays 0.
            If MenaZdroj.Equals(clsParametr.Jadro.VychoziMena.Hodnota) Then
                CastkaVyplacena = Math.Round((Kurz.Jednotka * CastkaPrijata) / Kurz.ProdejValuty, MenaCil.PocetDesetinnychMist, MidpointRounding.ToEven)
            Else
                CastkaVyplacena = Math.Round((Kurz.NakupValuty * CastkaPrijata) / Kurz.Jednotka, MenaCil.PocetDesetinnychMist, MidpointRounding.ToEven)
            End If
        End If
        Return CastkaVyplacena
    End Function

    Public Shared Function SmenyTerminaluOd(ByVal IDTerminaly As Short, ByVal Od As Date) As vcolSmeny
        Return New vcolSmeny(IDTerminaly, Od)
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
