Imports cz.solrovan.common
Imports cz.solrovan.sys

''' <summary>
''' Jádro modulu stravování (Stravovani.dll). Jádro iSKAMu je načte ze složky moduly (clsModulyDLL)
''' a po přihlášení zavolá Inicializace, která registruje naplánované úlohy modulu.
''' </summary>
Public Class clsJadroModuluStravovani
    Inherits clsJadroModulu

    Private mVlastnostiModulu As New clsModulyDLL.Plugin

    Public Overrides ReadOnly Property Nazev() As String
        Get
            Return "Stravování"
        End Get
    End Property

    ''' <summary>
    ''' Jméno DLL, které odkazy modulu uvádějí jako ModulName, např. AddURL("Stravovani", ...)
    ''' </summary>
    Public Overrides ReadOnly Property DLL() As String
        Get
            Return "Stravovani"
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
    ''' Modul stravování má uživatel s právem Stravovani.Modul; jobworker jej dostane vždy kvůli
    ''' naplánovaným úlohám.
    ''' </summary>
    Public Overrides Function MaUzivatelPravoKModulu() As Boolean
        Return clsOpravneni.Stravovani.Modul OrElse clsJadroISKAM.GetJadro.PrihlasenyUzivatel.IsJobworker
    End Function

    ''' <summary>
    ''' Na výdejním terminálu (-foodout) nastaví výdej z parametrů a na pozadí spustí úvodní
    ''' a průběžné synchronizace lokální databáze. Program nastaví FoodOut už před přihlášením, během
    ''' kterého Inicializace běží.
    ''' </summary>
    Public Overrides Sub Inicializace()
        MyBase.Inicializace()
        Dim Jadro As clsJadroISKAM = clsJadroISKAM.GetJadro
        If Jadro.FoodOut OrElse Jadro.PrihlasenyUzivatel.IsFoodout Then
            clsVydej.NactiNastaveni()
            clsLogError.RunAsLoggedBackgroundThread(Sub()
                                                        clsVydej.SynchronizujLocalStart()
                                                        clsVydej.SpustiSynchrnizace()
                                                    End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Naplánované úlohy stravování
    ''' </summary>
    Protected Overrides Sub InicializaceNaplanovanychUloh()
        colUlohy.PridejUlohu("Výpočet omezení odběru", AddressOf colOmezeniOdberu.VypoctiOmezeniOdberu)
    End Sub

End Class
