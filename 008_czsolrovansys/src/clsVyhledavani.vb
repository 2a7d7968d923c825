Imports System.Collections.Generic
Imports System.Data

''' <summary>
''' Every method only passes its arguments to SystemDB, so searching, view structure and full-text
''' counts all behave as SystemDB defines them.
''' </summary>
Public Class clsVyhledavani

    ''' <summary>
    ''' Vrací strukturu pohledu.
    ''' </summary>
    ''' <param name="Pohled">jméno pohledu (view)</param>
    ''' <returns>DataTable</returns>
    Public Shared Function StrukturaPohledu(ByVal Pohled As String) As DataTable
        Return SystemDB.StrukturaPohledu(Pohled)
    End Function

    ''' <summary>
    ''' Vyhledá v daném pohledu záznamy odpovídající hledanému textu CoHledat a true hodnotám v Vlastnosti.
    ''' </summary>
    ''' <param name="Pohled">jméno pohledu, kde se mají dané záznamy hledat</param>    
    ''' <param name="CoHledat">hledaný text, může být jakýkoliv výraz</param>
    ''' <param name="PresneVlastnosti">seznam vlastností, které musí přesně odpovídat hledanému textu</param>
    ''' <param name="Vlastnosti">vlastnosti, kterých by mely pohledy vyhledávat</param>
    ''' <param name="PocetFTPohledu">Hledani probiha v prvnich PocetFTPohledu indexovych pohledech</param>
    ''' <returns>vrací DataTable, strukturu pohledu + sloupec O_Oblibenost, který souvisí se šířkou zásahu</returns>
    Public Shared Function HledejVPohledu(ByVal Pohled As String,
                                          ByVal CoHledat As String,
                                          ByVal PresneVlastnosti As Dictionary(Of String, String),
                                          ByVal Vlastnosti As DBBase.VyhledavaciVlastnosti,
                                          ByVal PocetFTPohledu As Integer) As DataTable

        ' Arguments are passed through unchanged, so SystemDB alone decides how empty text or
        ' Nothing for the dictionary is handled.
        Return SystemDB.HledejVPohledu(Pohled, CoHledat, PresneVlastnosti, Vlastnosti, PocetFTPohledu)

    End Function

    ''' <summary>Vraci pocet fultextovych pohledu</summary>
    ''' <param name="Pohled">Ktereho pohledu se to tyka</param>
    ''' <returns>Integer or 0</returns>
    Public Shared Function PocetFTPohledu(ByVal Pohled As String) As Integer
        ' The count is returned as SystemDB gives it, with no default applied here.
        Return SystemDB.PocetFTPohledu(Pohled)
    End Function

End Class
