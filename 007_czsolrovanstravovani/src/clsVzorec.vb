' Models one formula record from the Vzorce table: abbreviation, name, note, the two texts
' VzorecHotove and VzorecFaktura with their rounding values, the display flag, the Omezeni link
' and audit users and dates. GetLoadParams sets the load settings and UpravLoadParams finishes
' them. Setters check the change through MenimHodnotuPropertky, then cut strings to the lengths
' DelkyRetezcu reports, so the two must stay in step. Formula tests and usage checks go to
' StravovaniDB, and a new record gets the logged-in user as creator on save if none was set.
Imports cz.solrovan.common

Public Class clsVzorec

    Inherits DataRowBasedObject

    ''' <summary>
    ''' Reports the maximum stored length of each text property. The numbers match the Left cuts in
    ''' the setters (6, 64, 1024, 1024, 256), so changing one means changing the other. Its
    ''' constructor is Friend, and one shared instance is handed out through MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu

        Friend Sub New()

        End Sub

        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 6
            End Get
        End Property

        Public ReadOnly Property Nazev() As Integer
            Get
                Return 64
            End Get
        End Property

        Public ReadOnly Property VzorecHotove() As Integer
            Get
                Return 1024
            End Get
        End Property

        Public ReadOnly Property VzorecFaktura() As Integer
            Get
                Return 1024
            End Get
        End Property

        Public ReadOnly Property Poznamka() As Integer
            Get
                Return 256
            End Get
        End Property

    End Class

    ''' <summary>
    ''' GetLoadParams calls this last, and it does not call MyBase. It therefore replaces the
    ''' SmallStatic type with LargeOnDemandUpdateIfPossible, and replaces the TOP 0 initial command
    ''' with one that loads every uncancelled formula sorted by Nazev.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Vzorce WHERE Zruseno IS NULL ORDER BY Nazev"
    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Names the properties that must not be empty, so a formula needs both Zkratka and Nazev.
        Return {"Zkratka", "Nazev"}
    End Function

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A new, unsaved formula, such as the one returned when no lookup matches, shows the
            ' Roos.GRS text instead of Nazev.
            If IsNew Then
                Return Roos.GRS(4227)
            Else
                Return Nazev
            End If
        End Get
    End Property

    Public ReadOnly Property ZkratkaSNazvem() As String
        Get
            ' Example: Zkratka AB and Nazev Lunch give AB: Lunch.
            Return Zkratka & ": " & Nazev
        End Get
    End Property

    Protected Overrides Sub OnBeforeSaveOfNewItem()
        ' The base logic runs first, and the creator is filled only when still unset, so one set
        ' by the caller is kept.
        MyBase.OnBeforeSaveOfNewItem()

        If UzivatelZadal Is Nothing Then
            UzivatelZadal = cz.solrovan.sys.clsJadroISKAM.GetJadro().PrihlasenyUzivatel
        End If
    End Sub

    Public Shared Function OtestujVzorce(ByVal vz1 As String, ByVal vz2 As String) As Boolean
        Return StravovaniDB.TestVzorcu(vz1, vz2)
    End Function

    Public Function JePouzitVzorec() As Boolean
        Return StravovaniDB.JePouzitVzorec(Me)
    End Function

    ''' <summary>
    ''' One instance is shared by every formula, since the limits do not differ per record.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' Získá informace o maximálních délkách vlastností.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Vrací parametry pro potřeby načítání z DB.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        ' With works on the return variable, so these settings go into the returned value.
        ' UpravLoadParams receives it ByRef as the last step, so its choices win.
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Vzorce WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Vzorce"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Stravovani"
            .TableName = "Vzorce"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colVzorce"
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()

    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return Me.Item("ID")
        End Get
    End Property

    Public Property Omezeni() As clsOmezeni
        Get
            ' Nothing in the key column gives no Omezeni, and the setter writes DBNull.Value for
            ' Nothing. UzivatelZadal and UzivatelZrusil follow the same pattern.
            If Me.Item("IDOmezeni") Is Nothing Then
                Return Nothing
            Else
                Return colOmezeni.GetItem(Me.Item("IDOmezeni"))
            End If
        End Get
        Set(ByVal value As clsOmezeni)
            If value Is Nothing Then
                Me.Item("IDOmezeni") = DBNull.Value
            Else
                Me.Item("IDOmezeni") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(596)>
    Public Property UzivatelZadal() As cz.solrovan.sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.sys.colUzivatele.GetItem(Me.Item("IDUzivateleZadal"))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZadal") = DBNull.Value
            Else
                Me.Item("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)>
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.sys.colUzivatele.GetItem(Me.Item("IDUzivateleZrusil"))
            End If
        End Get
        Set(ByVal value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property JeZobrazen() As Boolean
        Get
            Return Me.Item("JeZobrazen")
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("JeZobrazen", value) = False Then Exit Property
            Item("JeZobrazen") = value
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return Item("Nazev")
        End Get
        Set(ByVal Value As String)
            ' The change check sees the uncut value, because the cut happens after it. Example: a
            ' 70-character name is stored as its first 64 characters, while Nothing is stored
            ' unchanged.
            If MenimHodnotuPropertky("Nazev", Value) = False Then Exit Property
            If Not Value Is Nothing Then Value = Left(Value, 64)
            Item("Nazev") = Value
        End Set
    End Property

    Public Property Poznamka() As String
        Get
            Return Item("Poznamka")
        End Get
        Set(ByVal Value As String)
            If MenimHodnotuPropertky("Poznamka", Value) = False Then Exit Property
            If Not Value Is Nothing Then Value = Left(Value, 256)
            Item("Poznamka") = Value
        End Set
    End Property

    Public Property VzorecFaktura() As String
        Get
            Return Item("VzorecFaktura")
        End Get
        Set(ByVal Value As String)
            If MenimHodnotuPropertky("VzorecFaktura", Value) = False Then Exit Property
            ' Both formula texts are cut to 1024 characters, the limit DelkyRetezcu reports for
            ' VzorecFaktura and VzorecHotove.
            If Not Value Is Nothing Then Value = Left(Value, 1024)
            Item("VzorecFaktura") = Value
        End Set
    End Property

    Public Property VzorecHotove() As String
        Get
            Return Item("VzorecHotove")
        End Get
        Set(ByVal Value As String)
            If MenimHodnotuPropertky("VzorecHotove", Value) = False Then Exit Property
            If Not Value Is Nothing Then Value = Left(Value, 1024)
            Item("VzorecHotove") = Value
        End Set
    End Property

    Public Property Zadano() As Date
        Get
            Return Item("Zadano")
        End Get
        Set(ByVal Value As Date)
            If MenimHodnotuPropertky("Zadano", Value) = False Then Exit Property
            Item("Zadano") = Value
        End Set
    End Property

    Public Property ZaokrouhleniFaktura() As Decimal
        Get
            Return Item("ZaokrouhleniFaktura")
        End Get
        Set(ByVal Value As Decimal)
            If MenimHodnotuPropertky("ZaokrouhleniFaktura", Value) = False Then Exit Property
            Item("ZaokrouhleniFaktura") = Value
        End Set
    End Property

    Public Property ZaokrouhleniHotove() As Decimal
        Get
            Return Item("ZaokrouhleniHotove")
        End Get
        Set(ByVal Value As Decimal)
            If MenimHodnotuPropertky("ZaokrouhleniHotove", Value) = False Then Exit Property
            Item("ZaokrouhleniHotove") = Value
        End Set
    End Property

    Public Property Zkratka() As String
        Get
            Return Item("Zkratka")
        End Get
        Set(ByVal Value As String)
            If MenimHodnotuPropertky("Zkratka", Value) = False Then Exit Property
            ' Cut to 6 characters, the DelkyRetezcu.Zkratka limit.
            If Not Value Is Nothing Then Value = Left(Value, 6)
            Item("Zkratka") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Item("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            ' No Nothing check here; the Zmenil value is passed to colUzivatele.GetItem as it is.
            Return cz.solrovan.sys.colUzivatele.GetItem(Item("Zmenil"))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            Return Item("Zruseno")
        End Get
        Set(ByVal Value As Date?)
            If MenimHodnotuPropertky("Zruseno", Value) = False Then Exit Property
            ' A set Zruseno excludes the formula from the three colVzorce views, which filter on
            ' Zruseno IS NULL, and from the initial load command.
            Item("Zruseno") = Value
        End Set
    End Property

    'Pokuste se nepoužívat MyBase pro přístup k vlastnostem v potomcích, ale pouze pro přístup ke stejnojmenné vlastnosti předka. 
    'Pro přístup k jinnným vlastnostem předka použijte jejich názvy nebo klíčové slovo ME.
    '<<< Advanced properties >>

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Maps IDOmezeni, IDUzivateleZadal and IDUzivateleZrusil to their object properties; any
        ' other column maps to a property of the same name.
        Select Case ColumnName
            Case "IDOmezeni"
                Return {"Omezeni"}
            Case "IDUzivateleZadal"
                Return {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

End Class
