Imports cz.solrovan.common

''' <summary>
''' Číselník uživatelů
'''    Připravovaný Write.vb
'''    Vytvořen k dnešnímu datu 24.7.2012 9:09:19
'''    Na základě MasterSqlTable Uzivatele dostupném z databáze.
''' </summary>
Public Class colUzivatele
    Inherits TableBasedCollection(Of clsUzivatel, Short)


#Region "Sdílené proměnné"
    ''' <summary>
    ''' Privátní sdílená proměnná sloužící pro uložení připravené kolekce
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mMycollection As colUzivatele
#End Region

#Region "Konstruktory a samotné načtení kolekce"
    ''' <summary>
    ''' Nasdílená metoda Shared New() která se spustí nejdříve před voláním prvního člena třídy (pro plně sdílené kaskády není ekvivalentní metoda!)
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()
        ' Failures are only logged. The type initialiser then completes, but mMycollection stays
        ' Nothing until DejUzivatele loads it again.
        Try
            ' Nascitani kolekci uzivatelu již při startu aplikace
            Nacti()

        Catch ex As Exception
            clsLogError.LogError(ex)
            ' Neřešíme chybu v tomto konstruktoru, bude vyřešena v době, kdy se bude pracovat s kolekcí! 
        End Try
    End Sub

    Private Shared Sub Nacti()
        colUzivatele.LzeNacistZLokalni = (clsJadroISKAM.GetJadro.Terminal IsNot Nothing AndAlso clsJadroISKAM.GetJadro.Terminal.LocalDB)
        mMycollection = New colUzivatele(SharedDataTable)
        ' The sort is set on the shared table's default view, so it applies to every view that
        ' uses it.
        SharedDataTable.DefaultView.Sort = "Prijmeni, Jmeno, Login"
    End Sub

    ''' <summary>
    ''' základní konstruktor s načtením členů
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New(ByVal Where As String)
        MyBase.New(Where)
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.new(DT)
    End Sub
#End Region

#Region "Sdílené vlastnosti"
    ''' <summary>
    ''' Sdílená vlastnost pro okamžitý přístup na plně připravenou kolekci static
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property DejUzivatele() As colUzivatele
        Get
            If mMycollection Is Nothing Then Nacti()
            Return mMycollection
        End Get
    End Property

    Public Shared ReadOnly Property DejNormalniUzivatele() As vcolUzivatele
        Get
            Static mNormalniUzivatelsss As vcolUzivatele = New vcolUzivatele("ID>0") ' 0 je záporný, supervisor. jobworker je vypočtená položka číselníku. Od -1 do -127 jsou pro programátora/správce
            Return mNormalniUzivatelsss
        End Get
    End Property
#End Region

    Public Shared Function OverUzivatele(ByVal Login As String, ByVal Passwd As String) As clsUzivatel
        ' For this login with a Nothing password, the account is returned without OverHeslo and
        ' without a security log entry. It is looked up in a new collection over the shared table.
        If Login = "jobworker" AndAlso Passwd Is Nothing Then
            Return New colUzivatele(SharedDataTable).SingleOrDefault(Function(x) x.Login.ToLower = Login.ToLower)
        End If


        ' Match ignores case through ToLower. A Nothing login throws, and two logins differing
        ' only in case make SingleOrDefault throw.
        Dim mojeata = DejUzivatele.SingleOrDefault(Function(x) x.Login.ToLower = Login.ToLower)
        ' A cancelled account is logged as LOGINUNKNOWN, the same as a missing login.
        If mojeata Is Nothing OrElse mojeata.Zrus Then
            clsLogZabezpeceni.NovyZaznam("LOGINUNKNOWN", Login, Nothing)
            Return Nothing
        End If
        If mojeata.OverHeslo(Passwd) Then
            Return mojeata
        Else
            ' Only a wrong password on an existing, non-cancelled account is logged as
            ' LOGINFAILED.
            clsLogZabezpeceni.NovyZaznam("LOGINFAILED", Login, Nothing)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Určuje, zda existuje daný login v systému
    ''' </summary>
    ''' <param name="Login"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ExistujeLogin(ByVal Login As String) As Boolean
        ' There is no Zrus filter, so cancelled accounts also count as existing.
        Return SharedDataTable.Select("Login=" & cz.solrovan.common.clsSQLDatabase.NotNullFiltr(Login), "").Length > 0
    End Function

    ''' <summary>
    ''' Ověřuje, zda existuje jiný uživatel, než ten daný, který má stejný login
    ''' </summary>
    ''' <param name="Login"></param>
    ''' <param name="MimoID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function ExistujeLogin(ByVal Login As String, ByVal MimoID As Short) As Boolean
        ' The row with ID MimoID is excluded, so a user's own login does not count as a duplicate.
        Return SharedDataTable.Select("Login=" & cz.solrovan.common.clsSQLDatabase.NotNullFiltr(Login) & " AND ID<>" & MimoID, "").Length > 0
    End Function

    Public Shared Function UzivateleSkupiny(ByVal IDUzivateleSkupiny As Short) As vcolUzivatele
        ' True keeps cancelled members.
        Return New vcolUzivatele(IDUzivateleSkupiny, True)
    End Function

    Public Shared Function PlatniUzivateleSkupiny(ByVal IDUzivateleSkupiny As Short) As vcolUzivatele
        ' False adds the Zrus=0 filter.
        Return New vcolUzivatele(IDUzivateleSkupiny, False)
    End Function

End Class
