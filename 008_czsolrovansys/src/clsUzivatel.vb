Imports cz.solrovan.common

''' <summary>
''' Represents one user row of the Uzivatele table on top of DataRowBasedObject. Typed properties
''' read and write columns through the base indexer, and their setters truncate strings to the
''' lengths published in DelkyRetezcu. Validation rejects duplicate logins and delegates e-mail
''' checks to ValidaceEmailu. GetLoadParams builds the table and query settings and then passes them
''' through UpravLoadParams, whose choices therefore win. Passwords live in Passwd as a Guid, and
''' OverHeslo accepts either a SHA1-based or an MD5-based match; on an MD5 match a background thread
''' rewrites the value in SHA1 form five seconds later and saves the row. Several flags mark special
''' accounts by comparing the AES-encrypted lower-case login with fixed strings.
''' </summary>
Public Class clsUzivatel
    Inherits DataRowBasedObject
    Implements IComparable

    ''' <summary>
    ''' Called at the end of GetLoadParams, after the defaults are filled in, so both values set
    ''' here replace those defaults.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ' Replaces the default initial load, which fetches no rows, with every user whose Zrus
        ' flag is 0, so cancelled users are left out of the first load.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Uzivatele WHERE Zrus=0"

    End Sub

    ''' <summary>
    ''' Prepares a fresh row after the base initialisation has run: Passwd gets a random Guid, so it
    ''' holds a value until NastavHeslo sets a real hash, and both flags start as False.
    ''' </summary>
    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()

        mRow("Passwd") = Guid.NewGuid
        ZodpovidaZaDoklady = False
        Zrus = False
    End Sub

    ''' <summary>
    ''' Orders users by their display text, which is the full name, or the resource text for a new
    ''' user.
    ''' </summary>
    Public Function CompareTo(Obj As Object) As Integer Implements System.IComparable.CompareTo
        Try
            ' If Obj is not a clsUzivatel, TryCast yields Nothing and reading ToStringP on it
            ' throws; the exception is logged and the method falls through to return 0, so such a
            ' pair sorts as equal.
            Return ToStringP.CompareTo(TryCast(Obj, clsUzivatel).ToStringP)

        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Names the properties that must not be left empty: Login and the user group.
    ''' </summary>
    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()

        Return {"Login", "UzivateleSkupina"}
    End Function

    ''' <summary>
    ''' Returns an error text for the given property, or whatever the base class returns when no
    ''' check here applies.
    ''' </summary>
    Protected Overrides Function Validace(PropertyName As String) As String
        Select Case PropertyName
            Case "Login"
                ' A new user must not reuse any existing login. An existing user is checked with
                ' its own ID passed along, which keeps its own row from counting as a duplicate.
                ' On a clash the resource text 3726 is returned; otherwise control falls through
                ' to the base validation.
                If (IsNew AndAlso colUzivatele.ExistujeLogin(Login)) _
                    OrElse (Not IsNew AndAlso colUzivatele.ExistujeLogin(Login, ID)) Then
                    Return Roos.GRS(3726)

                End If
            Case "Email"
                Return ValidaceEmailu(Email)

        End Select

        Return MyBase.Validace(PropertyName)
    End Function

    ''' <summary>
    ''' Checks a plaintext password against the stored value and returns True on a match.
    ''' </summary>
    Public Function OverHeslo(Heslo As String) As Boolean
        ' vrací vlastnost, zda heslo je stejné jako má uživatel.

        If IsRemote Then
            ' For the remote account the stored column is ignored, and the SHA1-based Guid of the
            ' input is compared with this fixed Guid instead.
            Dim guid = New Guid("{edab6425-8f36-818f-b091-594255689ab6}")
            Return clsSifrovani.SHA1guid(Heslo) = guid
        Else

            ' Checked first, because values written by NastavHeslo are in this SHA1 form.
            If clsSifrovani.SHA1guid(Heslo) = Passwd Then Return True
            ' A match in the MD5 form still logs the user in, but a background thread is started
            ' to rewrite the value in SHA1 form. The thread is marked IsBackground so it does not
            ' keep the process alive.
            If clsSifrovani.md5(Heslo) = Passwd Then
                Dim thrd = New Threading.Thread(AddressOf PrehashujHesloZaChvili)
                thrd.IsBackground = True

                thrd.Start(Heslo)
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Starts the same delayed rehash for the password kept temporarily in the core object after
    ''' login. Nothing happens when that value is null or empty.
    ''' </summary>
    Public Sub PrehashujHeslo()
        ' pokud se právě uživatel přihlásil, pak byl na něm vlastnost... Heslo - tmp
        Dim h = clsJadroISKAM.GetJadro.HesloUzivateleTmp

        If Not String.IsNullOrEmpty(h) Then
            ' prehashovani
            Dim thrd = New Threading.Thread(AddressOf PrehashujHesloZaChvili)
            thrd.IsBackground = True

            thrd.Start(h)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a separate thread. It waits five seconds, stores the SHA1 form of the password,
    ''' saves the row and then clears the temporary password in the core object. Any exception is
    ''' logged rather than propagated, and in that case the temporary password is not cleared.
    ''' </summary>
    Private Sub PrehashujHesloZaChvili(Heslo As String)
        Try
            Threading.Thread.Sleep(5000)
            NastavHeslo(Heslo)
            SaveMe()

            clsJadroISKAM.GetJadro.HesloUzivateleTmp = ""

        Catch ex As Exception
            clsLogError.LogError(ex)

        End Try
    End Sub

    ''' <summary>
    ''' Only Passwd is written here; persisting the change is left to SaveMe.
    ''' </summary>
    Public Sub NastavHeslo(Heslo As String)
        ' nastaví heslo zahešované pomocí SHA1.

        mRow("Passwd") = clsSifrovani.SHA1guid(Heslo)

    End Sub

#Region "Přístupová práva"

    ''' <summary>
    ''' True only for the account reserved for remote connections.
    ''' </summary>
    Public ReadOnly Property IsRemote As Boolean
        ' vrací příznak, že se jedná o speciálního uživatele určeného pro vzdálené připojení.

        Get
            ' A Static local in an instance member is kept per object. The comparison therefore
            ' runs on the first read only and uses the Login value of that moment; later changes
            ' to Login are not reflected.
            Static _Is As Boolean = clsSifrovani.EncryptAES(Login.ToLower) = "2F4F715722B2E608A2D59731C6909552808CE2752843C2AF6DB63CF66CCF76B9"
            Return _Is
        End Get
    End Property

    Public ReadOnly Property IsJobworker As Boolean
        ' vrací příznak, že se jedná o jobworkera.

        Get
            ' Same pattern as IsRemote, with a different fixed string: evaluated once per object
            ' from the login at first access.
            Static _Is As Boolean = clsSifrovani.EncryptAES(Login.ToLower) = "CE2C450B0438746AF94871207EC49E7A7EC934F505FEE9FCBFF398FFB3042916"
            Return _Is
        End Get
    End Property

    Public ReadOnly Property IsFoodout As Boolean
        ' vrací příznak, že se jedná o speciálního uživatele.

        Get
            ' Same once-per-object comparison as IsRemote, against another fixed string.
            Static _Is As Boolean = clsSifrovani.EncryptAES(Login.ToLower) = "D82FE79F5B43E1A432EA087E2CD59B76"
            Return _Is
        End Get
    End Property

    Public ReadOnly Property IsAccountView As Boolean
        ' vrací příznak, že se jedná o speciálního uživatele.
        Get
            ' Same once-per-object comparison as IsRemote, against another fixed string.
            Static _Is As Boolean = clsSifrovani.EncryptAES(Login.ToLower) = "206815DB14FA2DE5C8F17B2DD4917E84ADDAB49F42894929B711C7D8C5FA0579"
            Return _Is
        End Get
    End Property

    Public ReadOnly Property IsOrders As Boolean
        ' vrací příznak, že se jedná o speciálního uživatele.
        Get
            ' Same once-per-object comparison as IsRemote, against another fixed string.
            Static _Is As Boolean = clsSifrovani.EncryptAES(Login.ToLower) = "10F93350F8805D312195C3E8A7FAE927"
            Return _Is
        End Get
    End Property

    ''' <summary>
    ''' Joins first and last name with a space, for example Jmeno "A" and Prijmeni "B" give "A B".
    ''' When Jmeno is null or empty, only Prijmeni is returned, with no leading space.
    ''' </summary>
    Public ReadOnly Property CeleJmeno As String
        ' vrací celé jméno.

        Get
            If Not String.IsNullOrEmpty(Jmeno) Then
                Return Jmeno + " " + Prijmeni
            End If

            Return Prijmeni
        End Get
    End Property

    ''' <summary>
    ''' A row not yet saved shows the resource text 33, because it may not have a name yet.
    ''' Otherwise the full name is shown, and CompareTo sorts by this value.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP As String
        ' ... pokud nové, pak text z prostředků, jinak celé jméno.

        Get
            If IsNew Then
                Return Roos.GRS(33)
            Else
                Return CeleJmeno
            End If
        End Get
    End Property

    ''' <summary>
    ''' Asks clsOpravneni whether this user holds the right with the given ID; this method adds no
    ''' logic of its own.
    ''' </summary>
    Public Function DejPravo(ID As Short) As Boolean
        ' vrací False, pokud uživatel nemá týkající se právo (ID).

        Return clsOpravneni.DejPravo(Me, ID)
    End Function

#End Region
#Region " Maximální délky řetězců "


    ''' <summary>
    ''' Exposes the single shared DelkyRetezcu instance, so callers can read limits without creating
    ''' one.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        ' vrací maximální délky řetězců pro jednotlivé vlastnosti.

        Get
            Return mDelky
        End Get
    End Property
    ''' <summary>
    ''' Each property returns the column limit that the matching setter below enforces with Left.
    ''' When one side changes, the other must change with it, or the two will disagree.
    ''' </summary>
    Public Class DelkyRetezcu

        ''' <summary>
        ''' Friend keeps instances inside this assembly; the shared mDelky is the one in use here.
        ''' </summary>
        Friend Sub New()
        End Sub

        Public ReadOnly Property Login() As Integer
            Get
                Return 30
            End Get
        End Property
        Public ReadOnly Property LoginDoIncidentu() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property Jmeno() As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property Prijmeni() As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property CiselnaRadaUzivatele() As Integer
            Get
                Return 3
            End Get
        End Property
        Public ReadOnly Property Email() As Integer
            Get
                Return 200
            End Get
        End Property
        Public ReadOnly Property Funkce() As Integer
            Get
                Return 200
            End Get
        End Property
        Public ReadOnly Property Telefon() As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property CP_IDUB() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property CP_Zkratka() As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property CP_Nazev() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property CP_Kontaktniosoba() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property CP_Okres() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property CP_Obec() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property CP_CastObce() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property CP_Ulice() As Integer
            Get
                Return 100
            End Get
        End Property
        Public ReadOnly Property CP_CisloPopisne() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property CP_CisloOrientacni() As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property CP_PSC() As Integer
            Get
                Return 5
            End Get
        End Property
        Public ReadOnly Property NazevCertifikatu() As Integer
            Get
                Return 100
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Shared and ReadOnly, so all users share one instance that is created once.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu

#End Region
#Region " Sloupce tabulky "

    ''' <summary>
    ''' The setter follows the pattern used by every string column here. The row is written only
    ''' when MenimHodnotuPropertky returns True. A non-null value is first cut to the limit in
    ''' DelkyRetezcu, here 3 characters, so "ABCD" is stored as "AB C" minus the last character,
    ''' that is "ABC". Nothing is passed through without cutting.
    ''' </summary>
    Public Property CiselnaRadaUzivatele() As String

        Get
            Return CStr(Me("CiselnaRadaUzivatele"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CiselnaRadaUzivatele", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 3)
                End If

                Me("CiselnaRadaUzivatele") = value
            End If
        End Set
    End Property

    Public Property CP_CastObce() As String

        Get
            Return CStr(Me("CP_CastObce"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_CastObce", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 100)
                End If

                Me("CP_CastObce") = value
            End If
        End Set
    End Property

    Public Property CP_CisloOrientacni() As String

        Get
            Return CStr(Me("CP_CisloOrientacni"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_CisloOrientacni", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 20)
                End If

                Me("CP_CisloOrientacni") = value
            End If
        End Set
    End Property

    Public Property CP_CisloPopisne() As String

        Get
            Return CStr(Me("CP_CisloPopisne"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_CisloPopisne", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 20)
                End If

                Me("CP_CisloPopisne") = value
            End If
        End Set
    End Property

    Public Property CP_IDUB() As String

        Get
            Return CStr(Me("CP_IDUB"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_IDUB", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 20)
                End If

                Me("CP_IDUB") = value
            End If
        End Set
    End Property

    Public Property CP_Kontaktniosoba() As String

        Get
            Return CStr(Me("CP_Kontaktniosoba"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_Kontaktniosoba", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 100)
                End If

                Me("CP_Kontaktniosoba") = value
            End If
        End Set
    End Property

    Public Property CP_Nazev() As String

        Get
            Return CStr(Me("CP_Nazev"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_Nazev", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 100)
                End If

                Me("CP_Nazev") = value
            End If
        End Set
    End Property

    Public Property CP_Obec() As String

        Get
            Return CStr(Me("CP_Obec"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_Obec", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 100)
                End If

                Me("CP_Obec") = value
            End If
        End Set
    End Property

    Public Property CP_Okres() As String

        Get
            Return CStr(Me("CP_Okres"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_Okres", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 100)
                End If

                Me("CP_Okres") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cut to 5 characters, so "123456" is stored as "12345".
    ''' </summary>
    Public Property CP_PSC() As String

        Get
            Return CStr(Me("CP_PSC"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_PSC", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 5)
                End If

                Me("CP_PSC") = value
            End If
        End Set
    End Property

    Public Property CP_Ulice() As String

        Get
            Return CStr(Me("CP_Ulice"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_Ulice", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 100)
                End If

                Me("CP_Ulice") = value
            End If
        End Set
    End Property

    Public Property CP_Zkratka() As String

        Get
            Return CStr(Me("CP_Zkratka"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("CP_Zkratka", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 50)
                End If

                Me("CP_Zkratka") = value
            End If
        End Set
    End Property

    Public Property Email() As String

        Get
            Return CStr(Me("Email"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Email", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 200)
                End If

                Me("Email") = value
            End If
        End Set
    End Property


    Public Property Funkce() As String

        Get
            Return CStr(Me("Funkce"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Funkce", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 200)
                End If

                Me("Funkce") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only primary key, used by the login uniqueness check and as the value other rows store
    ''' in their reference columns.
    ''' </summary>
    Public ReadOnly Property ID() As Int16

        Get
            Return CShort(Me("ID"))
        End Get
    End Property


    ''' <summary>
    ''' Resolved through the shared collection by the Short key in IDHlavickyExportuProCP. Assigning
    ''' Nothing stores DBNull.Value, so the reference column is cleared rather than pointed at a
    ''' missing row.
    ''' </summary>
    Public Property HlavickaExportuProCP() As clsHlavickaExportuProCP
        Get
            If Me("IDHlavickyExportuProCP") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsHlavickaExportuProCP, Short).GetItem(CShort(Me("IDHlavickyExportuProCP")))
        End Get
        Set(value As clsHlavickaExportuProCP)
            If value Is Nothing Then
                Me("IDHlavickyExportuProCP") = DBNull.Value

            Else
                Me("IDHlavickyExportuProCP") = value.ID

            End If
        End Set
    End Property


    ''' <summary>
    ''' Same lookup-and-store pattern as HlavickaExportuProCP, using IDUzivateleSkupiny. This is one
    ''' of the two properties that ValidaceNeprazdneVlastnosti requires to be filled.
    ''' </summary>
    <PopisParametru(3732)> _
    Public Property UzivateleSkupina() As clsUzivateleSkupina
        Get
            If Me("IDUzivateleSkupiny") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivateleSkupina, Short).GetItem(CShort(Me("IDUzivateleSkupiny")))
        End Get
        Set(value As clsUzivateleSkupina)
            If value Is Nothing Then
                Me("IDUzivateleSkupiny") = DBNull.Value

            Else
                Me("IDUzivateleSkupiny") = value.ID

            End If
        End Set
    End Property


    Public Property Jmeno() As String

        Get
            Return CStr(Me("Jmeno"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Jmeno", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 50)
                End If

                Me("Jmeno") = value
            End If
        End Set
    End Property


    Public Property Login() As String

        Get
            Return CStr(Me("Login"))
        End Get
        Set(value As String)
            ' Cut to 30 characters before storing. Validace then checks the cut value for
            ' duplicates.
            If MenimHodnotuPropertky("Login", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 30)
                End If

                Me("Login") = value
            End If
        End Set
    End Property


    Public Property LoginDoIncidentu() As String

        Get
            Return CStr(Me("LoginDoIncidentu"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("LoginDoIncidentu", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 20)
                End If

                Me("LoginDoIncidentu") = value
            End If
        End Set
    End Property


    Public Property NazevCertifikatu() As String

        Get
            Return CStr(Me("NazevCertifikatu"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("NazevCertifikatu", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 100)
                End If

                Me("NazevCertifikatu") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only; the value is written only by OnNewItem and NastavHeslo. When the column holds no
    ''' object, the default Guid is returned instead of letting the cast fail.
    ''' </summary>
    Public ReadOnly Property Passwd() As Guid

        Get
            Dim val = Me("Passwd")
            If val Is Nothing Then
                Return Nothing
            Else
                Return CType(val, Guid)
            End If

        End Get
    End Property


    Public Property Prijmeni() As String

        Get
            Return CStr(Me("Prijmeni"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Prijmeni", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 50)
                End If

                Me("Prijmeni") = value
            End If
        End Set
    End Property


    Public Property Telefon() As String

        Get
            Return CStr(Me("Telefon"))
        End Get
        Set(value As String)
            If MenimHodnotuPropertky("Telefon", value) Then
                If Not value Is Nothing Then
                    value = Left(value, 50)
                End If

                Me("Telefon") = value
            End If
        End Set
    End Property


    Public ReadOnly Property Zmeneno() As DateTime

        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property


    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel

        Get
            ' Looks up the user stored in the Zmenil column through the shared collection of
            ' users.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property


    ''' <summary>
    ''' Boolean columns are written under the same MenimHodnotuPropertky guard as the strings, with
    ''' no truncation needed.
    ''' </summary>
    Public Property ZodpovidaZaDoklady() As Boolean

        Get
            Return CBool(Me("ZodpovidaZaDoklady"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("ZodpovidaZaDoklady", value) Then

                Me("ZodpovidaZaDoklady") = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Rows with this flag set are excluded from the initial load defined in UpravLoadParams.
    ''' </summary>
    Public Property Zrus() As Boolean

        Get
            Return CBool(Me("Zrus"))
        End Get
        Set(value As Boolean)
            If MenimHodnotuPropertky("Zrus", value) Then

                Me("Zrus") = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Maps the two reference columns to the properties that expose them as objects, so
    ''' "IDUzivateleSkupiny" becomes "UzivateleSkupina". Every other column maps to a property of
    ''' the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

        Select Case ColumnName
            Case "IDHlavickyExportuProCP"
                Return {"HlavickaExportuProCP"}
            Case "IDUzivateleSkupiny"
                Return {"UzivateleSkupina"}
            Case Else
                Return {ColumnName}

        End Select

    End Function

#End Region


    ''' <summary>
    ''' Builds the load settings field by field from a default value. The settings name the System
    ''' connection and the Uzivatele table with key ID, mark the Zmenil and Zmeneno columns as
    ''' present, and register the collection name colUzivatele. UpravLoadParams is applied last, so
    ''' its initial-load query replaces the "TOP 0" one set here.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

        Dim ret As LoadParams = Nothing
        ret.LoadCommandForAllMembers = "SELECT * FROM Uzivatele WHERE 1=1"
        ret.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Uzivatele"
        ret.PrimaryKeyNameForQuery = "ID"
        ret.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        ret.ConnectionName = "System"
        ret.TableName = "Uzivatele"
        ret.HasValue = True
        ret.HasColumnZmenil = True
        ret.HasColumnZmeneno = True
        ret.CollectionName = "colUzivatele"

        UpravLoadParams(ret)
        Return ret
    End Function


    ''' <summary>
    ''' The collection needs a public parameterless constructor, but code should obtain users
    ''' through the collection's GetItem rather than through New.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New() : End Sub
End Class
