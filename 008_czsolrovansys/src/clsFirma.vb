' Represents one company row of the Firmy table, with typed properties over the row, validation
' rules and display strings. Each string setter first asks MenimHodnotuPropertky whether to go on,
' then cuts the value to a column length that DelkyRetezcu also publishes, so the two sets of
' numbers must be kept in step by hand. Link properties store only the integer key of an address,
' client or account and look the object up in a shared collection on every read. GetLoadParams
' builds the table description and hands it to UpravLoadParams last, which changes the initial
' load to read the whole table.
Imports cz.solrovan.common

Public Class clsFirma
    Inherits DataRowBasedObject

#Region "Načítání dat"

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        ' The base method is not called here. Because GetLoadParams calls this last, the TOP 0
        ' initial load and LargeOnDemandUpdateIfPossible set there are replaced by loading all of Firmy with keys only
        ' in the shared collection.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Firmy"
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub


#End Region

#Region "ToStringP"

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' A new, unsaved company shows resource string 130. Otherwise the name is shown with
            ' each CRLF pair turned into a semicolon, so "A" CRLF "B" becomes "A;B". A saved row
            ' whose Nazev is Nothing throws here.
            If IsNew Then Return Roos.GRS(130) Else Return Nazev.Replace(vbCrLf, ";")
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            ' Puts resource string 148 and a colon with a space in front of ToStringP.
            Return Roos.GRS(148, ": ") & ToStringP
        End Get
    End Property

    Public ReadOnly Property NazevBezEnteru As String
        Get
            ' CR becomes a space and LF is dropped. A CRLF pair therefore yields one space ("A"
            ' CRLF "B" gives "A B"), and a lone LF joins the words ("A" LF "B" gives "AB").
            Return Nazev.Replace(vbCr, " ").Replace(vbLf, "")
        End Get
    End Property

#End Region

#Region "Ukládání hotnot"

    Protected Overrides Function Validace(PropertyName As String) As String
        Select Case PropertyName
            Case "Email"
                Return ValidaceEmailu(Email)
            Case "Nazev"
                ' In Visual Basic, comparing Nothing with "" gives True, so a missing name fails
                ' here as well as an empty one.
                If Me.Nazev = "" Then Return Roos.GRS(3731)
            Case "IC"
                ' An empty or missing IC passes. Otherwise it must be exactly 8 characters,
                ' numeric by IsNumeric, and free of spaces and hyphens: "1234567" fails on length,
                ' "1234-678" fails on the hyphen, and "12345678" passes. Or does not
                ' short-circuit, so every test runs.
                If Not String.IsNullOrEmpty(Me.IC) AndAlso (Len(Me.IC) <> 8 Or Not IsNumeric(Me.IC) Or Me.IC.Contains(" ") Or Me.IC.Contains("-")) Then Return Roos.GRS(2369)
        End Select

        ' Cases that return no message, and all other properties, fall through to the base
        ' validation.
        Return MyBase.Validace(PropertyName)
    End Function

#End Region

#Region "Mapování dat do DB"

    ''' <summary>
    ''' One shared instance serves every company, since the lengths do not depend on the row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As New LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM Firmy WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Firmy"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "Firmy"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colFirmy"

        ' Called last, so the clsFirma override replaces the initial load command set above.
        UpravLoadParams(LP)
        Return LP

    End Function


#End Region

#Region "Konstuktory"

    ''' <summary>
    ''' Obsolete without the error flag, so a call only produces a compiler warning.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Sloupce"

    ''' <summary>
    ''' Returns the same shared DelkyRetezcu for every company.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Fixed maximum lengths per column. Each value equals the Left cut in the matching setter, for
    ''' example Nazev 500 and Poznamka 1024. The Friend constructor keeps other assemblies from
    ''' creating instances.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IC As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property DIC As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property ZkratkaFakulty As Integer
            Get
                Return 16
            End Get
        End Property

        Public ReadOnly Property Nazev As Integer
            Get
                Return 500
            End Get
        End Property

        Public ReadOnly Property Telefon1 As Integer
            Get
                Return 20
            End Get
        End Property

        Public ReadOnly Property Telefon2 As Integer
            Get
                Return 20
            End Get
        End Property

        Public ReadOnly Property Fax As Integer
            Get
                Return 20
            End Get
        End Property

        Public ReadOnly Property Email As Integer
            Get
                Return 60
            End Get
        End Property

        Public ReadOnly Property Jednatel As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property KontaktOsoba As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property ESID As Integer
            Get
                Return 20
            End Get
        End Property

        Public ReadOnly Property Poznamka As Integer
            Get
                Return 1024
            End Get
        End Property

    End Class

    Public Property DIC As String
        Get
            Return CType(Me("DIC"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("DIC", value) Then Exit Property
            ' The cut runs after MenimHodnotuPropertky, so that check sees the untruncated value.
            ' Left returns shorter strings whole, and a 60-character DIC is stored as its first 50
            ' characters.
            If value IsNot Nothing Then value = Left(value, 50)
            Me("DIC") = value
        End Set
    End Property

    ''' <summary>
    ''' Hlavní email firmy. Ostatní na ní napojené dají do poznámky.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Email As String
        Get
            Return CType(Me("Email"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Email", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 60)
            Me("Email") = value
        End Set
    End Property

    Public Property ESID As String
        Get
            Return CType(Me("ESID"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("ESID", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 20)
            Me("ESID") = value
        End Set
    End Property

    Public Property Fax As String
        Get
            Return CType(Me("Fax"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Fax", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 20)
            Me("Fax") = value
        End Set
    End Property

    Public Property IC As String
        Get
            Return CType(Me("IC"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("IC", value) Then Exit Property
            ' The 50-character cut does not enforce the 8-character rule; only Validace checks
            ' that.
            If value IsNot Nothing Then value = Left(value, 50)
            Me("IC") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CType(Me("ID"), Integer)
        End Get
    End Property

    ''' <summary>
    ''' adresa fakturace
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PopisParametru(128)>
    Public Property AdresaFaktur As clsAdresa
        Get
            ' Returns Nothing only when the indexer yields Nothing. Otherwise the stored integer
            ' key is looked up in colAdresy on every read.
            If IsNothing(Me("IDAdresyFaktur")) Then
                Return Nothing
            Else
                Return colAdresy.GetItem(CType(Me("IDAdresyFaktur"), Integer))
            End If
        End Get
        Set(value As clsAdresa)
            If IsNothing(value) Then
                ' Clearing the link writes DBNull; setting it stores only value.ID, not the
                ' object.
                Me("IDAdresyFaktur") = DBNull.Value
            Else
                Me("IDAdresyFaktur") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' adresa sídlo firmy
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <PopisParametru(127)>
    Public Property AdresaSidlo As clsAdresa
        Get
            If IsNothing(Me("IDAdresySidlo")) Then
                Return Nothing
            Else
                Return colAdresy.GetItem(CType(Me("IDAdresySidlo"), Integer))
            End If
        End Get
        Set(value As clsAdresa)
            If IsNothing(value) Then
                Me("IDAdresySidlo") = DBNull.Value
            Else
                Me("IDAdresySidlo") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(2775)>
    Public Property KlientProSluzby As clsKlient
        Get
            If IsNothing(Me("IDKlientiProSluzby")) Then
                Return Nothing
            Else
                ' Unlike the other links, this lookup goes through the generic shared
                ' TableBasedCollection method for clsKlient with an Integer key, not through a
                ' named collection class.
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CType(Me("IDKlientiProSluzby"), Integer))
            End If
        End Get
        Set(value As clsKlient)
            If IsNothing(value) Then
                Me("IDKlientiProSluzby") = DBNull.Value
            Else
                Me("IDKlientiProSluzby") = value.ID
            End If
        End Set
    End Property

    ''' <summary>
    ''' účet pro platby z účtu pro daného klienta
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Ucet As clsUcet
        Get
            If IsNothing(Me("IDUcty")) Then
                Return Nothing
            Else
                ' Looks the account up in colUcty by its integer key on every read.
                Return colUcty.GetItem(CType(Me("IDUcty"), Integer))
            End If
        End Get
        Set(value As clsUcet)
            If IsNothing(value) Then
                Me("IDUcty") = DBNull.Value
            Else
                Me("IDUcty") = value.ID
            End If
        End Set
    End Property

    Public Property Jednatel As String
        Get
            Return CType(Me("Jednatel"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Jednatel", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Jednatel") = value
        End Set
    End Property

    Public Property KontaktOsoba As String
        Get
            Return CType(Me("KontaktOsoba"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("KontaktOsoba", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 50)
            Me("KontaktOsoba") = value
        End Set
    End Property

    Public Property NabizetNaWebu As Boolean
        Get
            Return CType(Me("NabizetNaWebu"), Boolean)
        End Get
        Set(value As Boolean)
            If Not Me.MenimHodnotuPropertky("NabizetNaWebu", value) Then Exit Property
            Me("NabizetNaWebu") = value
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return CType(Me("Nazev"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Nazev", value) Then Exit Property
            ' A 600-character name is stored as its first 500 characters.
            If value IsNot Nothing Then value = Left(value, 500)
            Me("Nazev") = value
        End Set
    End Property

    Public Property OrPocetStrav As Integer?
        Get
            ' Nullable Integer, so the property can carry no value as well as zero.
            Return CType(Me("OrPocetStrav"), Integer?)
        End Get
        Set(value As Integer?)
            If Not Me.MenimHodnotuPropertky("OrPocetStrav", value) Then Exit Property
            Me("OrPocetStrav") = value
        End Set
    End Property

    Public Property Poznamka As String
        Get
            Return CType(Me("Poznamka"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Poznamka", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 1024)
            Me("Poznamka") = value
        End Set
    End Property

    Public Property Skryt As Boolean
        Get
            Return CType(Me("Skryt"), Boolean)
        End Get
        Set(value As Boolean)
            If Not Me.MenimHodnotuPropertky("Skryt", value) Then Exit Property
            Me("Skryt") = value
        End Set
    End Property

    Public Property Telefon1 As String
        Get
            Return CType(Me("Telefon1"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Telefon1", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 20)
            Me("Telefon1") = value
        End Set
    End Property

    Public Property Telefon2 As String
        Get
            Return CType(Me("Telefon2"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Telefon2", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 20)
            Me("Telefon2") = value
        End Set
    End Property

    Public Property VychoziSleva As Decimal?
        Get
            ' Nullable like OrPocetStrav, so having no default discount is distinct from a zero
            ' discount.
            Return CType(Me("VychoziSleva"), Decimal?)
        End Get
        Set(value As Decimal?)
            If Not Me.MenimHodnotuPropertky("VychoziSleva", value) Then Exit Property
            Me("VychoziSleva") = value
        End Set
    End Property

    Public Property ZkratkaFakulty As String
        Get
            Return CType(Me("ZkratkaFakulty"), String)
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("ZkratkaFakulty", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 16)
            Me("ZkratkaFakulty") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CType(Me("Zmeneno"), DateTime)
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' The user key is read as Short, unlike the Integer keys of the other links.
            Return colUzivatele.GetItem(CType(Me("Zmenil"), Short))
        End Get
    End Property

#End Region

#Region "Překlad názvů"

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            ' Each foreign-key column is reported under the name of the property that exposes it;
            ' every other column keeps its own name.
            Case "IDAdresyFaktur" : Return {"AdresaFaktur"}
            Case "IDAdresySidlo" : Return {"AdresaSidlo"}
            Case "IDKlientiProSluzby" : Return {"KlientProSluzby"}
            Case "IDUcty" : Return {"Ucet"}
            Case Else : Return {ColumnName}
        End Select
    End Function

#End Region

End Class
