Imports cz.solrovan.common
Imports cz.solrovan.sys

''' <summary>
''' Jádro modulu ubytování (Hotel.dll). Jádro iSKAMu je načte ze složky moduly (clsModulyDLL)
''' a po přihlášení zavolá Inicializace, která registruje naplánované úlohy modulu.
''' </summary>
Public Class clsJadroModuluHotel
    Inherits clsJadroModulu

    Private mVlastnostiModulu As New clsModulyDLL.Plugin

    Public Overrides ReadOnly Property Nazev() As String
        Get
            Return "Ubytování"
        End Get
    End Property

    ''' <summary>
    ''' Jméno DLL, které odkazy modulu uvádějí jako ModulName, např. AddURL("Hotel", ...)
    ''' </summary>
    Public Overrides ReadOnly Property DLL() As String
        Get
            Return "Hotel"
        End Get
    End Property

    Public Overrides Property VlastnostiModulu() As clsModulyDLL.Plugin
        Get
            Return mVlastnostiModulu
        End Get
        Set(value As clsModulyDLL.Plugin)
            mVlastnostiModulu = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DataTemplatesResource() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Modul ubytování má uživatel s právem Hotel.Modul; jobworker jej dostane vždy kvůli
    ''' naplánovaným úlohám.
    ''' </summary>
    Public Overrides Function MaUzivatelPravoKModulu() As Boolean
        Return clsOpravneni.Hotel.Modul OrElse clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsJobworker
    End Function

    ''' <summary>
    ''' Po obecné inicializaci předá signaleru hledání aktuálního ubytování klienta (ptají se ho
    ''' clsKlient a clsZadost) a vyhledávač (pole Hledat, okno Hledej) hledá i v pohledech ubytování
    ''' (HotelDB.ZdrojeHledani). Inicializace běží po každém přihlášení, zdroje se přihlásí jen jednou.
    ''' </summary>
    Public Overrides Sub Inicializace()
        MyBase.Inicializace()
        clsCommonSignaler.GetSignaler.FunkceProUbytovani = AddressOf clsUbytovani.AktualniUbytovani
        For Each Zdroj In HotelDB.ZdrojeHledani
            RemoveHandler clsCommonSignaler.GetSignaler.Hledej, Zdroj
            AddHandler clsCommonSignaler.GetSignaler.Hledej, Zdroj
        Next
    End Sub

    ''' <summary>
    ''' Naplánované úlohy ubytování
    ''' </summary>
    Protected Overrides Sub InicializaceNaplanovanychUloh()
        colUlohy.PridejUlohu("Penále za překročenou splatnost", AddressOf colUbytovani.VlozPenale)
        colUlohy.PridejUlohu("Inkaso pohledávek bydlících na další měsíc", AddressOf colUbytovani.DoInkasPohledavkyBydlicichIDalsiMesic)
        colUlohy.PridejUlohu("Vyúčtování dříve končících ubytování", AddressOf colUbytovani.VyuctovaniDriveKoncicichUbytovaniSNavazujicim)
        colUlohy.PridejUlohu("Zamítnutí nepotvrzených objednávek", AddressOf colObjednavkyHotel.ZamitniNepotvrzeneObjednavky)
        colUlohy.PridejUlohu("Import žádostí", AddressOf colZadosti.ImportujZadosti)
        colUlohy.PridejUlohu("Hromadné vyúčtování ubytování", AddressOf HromadneVyuctovani)
    End Sub

    ''' <summary>
    ''' Hromadné vyúčtování podle nastavení uloženého v parametrech úlohy
    ''' </summary>
    Public Shared Sub HromadneVyuctovani(ByVal Log As clsUlohaProvedena)
        Dim Nastaveni As New clsNastaveniHromadnehoVyuctovani
        Nastaveni.NactiDleNastaveniUlohy()
        Nastaveni.ProvedVyuctovaniUloha()
        Log.VlozZaznam(Nastaveni.ZapisDoLogu)
    End Sub

End Class
