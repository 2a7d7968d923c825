' Models one service booked to a hotel stay as an object over a single row of the Sluzby table,
' reached through the shared collection and not built directly. Column values are read and written
' through the base indexer, and foreign keys are turned into objects from other shared
' collections. Changing dates or service type recomputes the price and raises change notices for
' derived values. Billing state is read from the service's billings, which load lazily on first
' use. Saving appends extra SQL to the save batch, then refreshes the owning stay and, for group
' stays, the group table.
Imports System.Windows.Input
Imports cz.solrovan.common
Imports cz.solrovan.sys

Partial Public Class clsSluzba
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Maximum string lengths for this class's text columns, shared by all instances through
    ''' MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Must match the truncation in the Poznamka setter, which cuts values to 100 characters.
        ''' </summary>
        Public ReadOnly Property Poznamka() As Integer
            Get
                Return 100
            End Get
        End Property
    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' OSTRĚ VAROVÁNÍ!!! Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu
    ''' GetItem z kolekce.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets the base load parameters, then lets UpravLoadParams override some of them, so the
    ''' values written here for load type and initial query do not survive.
    ''' </summary>
    Protected Overloads Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        GetLoadParams = New DataRowBasedObject.LoadParams
        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM Sluzby WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Sluzby"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"
        GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        GetLoadParams.ConnectionName = "Hotel"
        GetLoadParams.TableName = "Sluzby"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True
        GetLoadParams.CollectionName = "colSluzby"
        UpravLoadParams(GetLoadParams)
    End Function

    ''' <summary>
    ''' Calls the base first and then overrides, so these two settings win over both GetLoadParams
    ''' and the base. The condition 0=1 matches no row, so the initial load brings only the table's
    ''' columns.
    ''' </summary>
    Protected Overloads Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Sluzby WHERE 0=1"
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A one-time service shows only its start date. A service over a period also shows its
            ' end date after a further separator.
            Return TypUbytovaciSluzby.Nazev & " | " & Ubytovani.Klient.CeleJmeno & " | " & Zacatek.ToShortDateString & If(TypUbytovaciSluzby.Jednorazova, "", " | " & Konec.ToShortDateString)
        End Get
    End Property

    Public Overrides Sub ZrusMe()
        HotelDB.ZrusSluzbu(Me)
    End Sub

    Protected Overrides Sub OnNewItem()
        MyBase.OnNewItem()
        Cena = 0D
    End Sub

    Protected Overrides Sub OnBeforeSaveOfNewItem()
        MyBase.OnBeforeSaveOfNewItem()
    End Sub

    ''' <summary>
    ''' Adds to the save batch after the base query. For a new row, the entered-by user and time are
    ''' copied from the changed-by columns just written. Every save then appends the price recompute
    ''' query from HotelDB.
    ''' </summary>
    Protected Overrides Sub AlterSaveQuery(ByVal SQL As System.Text.StringBuilder)
        MyBase.AlterSaveQuery(SQL)
        If IsNew Then
            SQL.AppendLine("UPDATE Sluzby SET IDUzivateleZadal=Zmenil, Zadano=Zmeneno WHERE ID=@ID")
        End If
        SQL.AppendLine(HotelDB.PrepocitejCenuSluzbyDotaz)
    End Sub

    Public Overrides Sub SaveMe()
        MyBase.SaveMe()
        ' Reloads the owning stay after the base save, so the stay's data reflects this saved
        ' service.
        Ubytovani.ReloadMeNasilne()

        If Ubytovani.Skupina IsNot Nothing Then
            TableBasedCollection(Of clsSkupina, Integer).UpdateSharedTable()
        End If

    End Sub

    ''' <summary>
    ''' Recomputes the price when the dates or the service type change. Names raised again here,
    ''' such as Delka and ToStringP, match no Case, so the recursion stops after one level.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "Zacatek", "Konec"
                PrepocitejCenuSluzby()
                OnPropertyChanged("Delka")
                OnPropertyChanged("ToStringP")
            Case "TypUbytovaciSluzby"
                PrepocitejCenuSluzby()
                OnPropertyChanged("ToStringP")
        End Select
    End Sub

    Public ReadOnly Property KonecPokudNeniJednorazova() As Date?
        Get
            ' When Konec equals Zacatek, no Return runs, so the getter yields Nothing.
            If Konec <> Zacatek Then
                Return Konec
            End If
        End Get
    End Property

    ''' <summary>
    ''' End of the latest billing of this service that is not cancelled; Nothing when none is.
    ''' </summary>
    Public ReadOnly Property VyuctovanaDo() As Date?
        Get
            ' The IsNew check comes first because VyuctovaniSluzeb returns Nothing for a new
            ' object.
            If IsNew OrElse VyuctovaniSluzeb.Count = 0 Then Return Nothing
            Return VyuctovaniSluzeb.Max(Function(V) V.Konec)
        End Get
    End Property

    Public ReadOnly Property JeVyuctovana() As Boolean
        Get
            ' True when the latest billing reaches Konec or goes past it. Billing that stops short
            ' of Konec leaves the service partly billed.
            Return VyuctovanaDo >= Konec
        End Get
    End Property

    Public ReadOnly Property JeSluzbaUhrazena() As Boolean
        Get
            ' Subscribes to the total debt item of the stay's payer, so that its HasChanged notice
            ' raises JeSluzbaUhrazena again. Removing the handler before adding it keeps one
            ' subscription however often this getter runs. The loop then requires every billing's
            ' receivable to carry an Uhrazeno date. For example, two billings with one unpaid give
            ' False.
            If Not JeVyuctovana Then Return False
            Dim Dluh As clsCelkovyDluhKlienta = TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).GetItem(Ubytovani.Platce.ID)
            RemoveHandler Dluh.PropertyChanged, AddressOf CelkovyDluhChanged
            AddHandler Dluh.PropertyChanged, AddressOf CelkovyDluhChanged
            Dim TmpValue As Boolean = True
            Dim Pohledavka As Date?
            For Each Vyuctovani As clsVyuctovaniSluzby In VyuctovaniSluzeb
                Pohledavka = Vyuctovani.Pohledavka.Uhrazeno
                If Pohledavka Is Nothing Then
                    TmpValue = False 'Existuje pohledávka, která nemá sluzbu uhrazenou
                End If
            Next
            Return TmpValue 'všechny pohledávky byly uopatřeny uhrazením
        End Get
    End Property

    ''' <summary>
    ''' Forwards only the HasChanged notice from the payer's debt item and ignores other property
    ''' names.
    ''' </summary>
    Private Sub CelkovyDluhChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "HasChanged" Then OnPropertyChanged("JeSluzbaUhrazena")
    End Sub

    Private Sub PrepocitejCenuSluzby()
        ' A new row, a missing stay or type, or a manual price leaves Cena unchanged. A manual
        ' price stays in force through date and type changes.
        If Not IsNew AndAlso Ubytovani IsNot Nothing AndAlso TypUbytovaciSluzby IsNot Nothing AndAlso CenaRucne Is Nothing Then
            'Pokud se týká již existujícího objektu, přepočtu cenu služby, pokud nebyla zadána ruční cena. Ta zůstane po přepočtu zachována
            Cena = HotelDB.DejCenuSluzby(Me)
        End If
    End Sub

    ''' <summary>
    ''' Computes a price for any given range without storing it in Cena.
    ''' </summary>
    Public Function VypoctiCenuSluzby(ByVal Zacatek As Date, ByVal Konec As Date) As Decimal
        Return HotelDB.VypoctiCenuSluzby(Me, Zacatek, Konec)
    End Function

    Public ReadOnly Property Delka() As Integer
        Get
            ' A one-time service always counts as length 1. Otherwise CInt rounds TotalDays to the
            ' nearest whole number, halves to even. For example, a start at midnight on day 1 and
            ' an end at midnight on day 4 give 3.
            If TypUbytovaciSluzby.Jednorazova Then
                Return 1
            Else
                Return CInt(Konec.Subtract(Zacatek).TotalDays)
            End If
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            ' Returns an empty string when the service has not been billed. When billing covers
            ' Konec, it returns "Uhrazeno" if every receivable is paid and "Vyúčtováno" otherwise.
            ' Partial billing shows the date it was billed up to. The paid check repeats the loop
            ' in JeSluzbaUhrazena but does not subscribe to debt changes.
            If VyuctovanaDo Is Nothing Then
                Return ""
            Else
                If VyuctovanaDo >= Konec Then
                    Dim TmpValue As Boolean = True
                    Dim Pohledavka As Date?
                    For Each Vyuctovani As clsVyuctovaniSluzby In VyuctovaniSluzeb
                        Pohledavka = Vyuctovani.Pohledavka.Uhrazeno
                        If Pohledavka Is Nothing Then
                            TmpValue = False 'Existuje pohledávka, která nemá sluzbu uhrazenou
                        End If
                    Next
                    If TmpValue Then
                        Return "Uhrazeno"
                    Else
                        Return "Vyúčtováno"
                    End If
                Else
                    Return VyuctovanaDo.Value.ToShortDateString
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property VyuctovaniSluzeb() As vcolVyuctovaniSluzeb
        Get
            If IsNew Then Return Nothing ''Pokud je nový objekt, neexistují žádné pohledávky
            ' A Static local in an instance property is kept separately for each object, so this
            ' cache is built once per service.
            Static mVyuctovaniSluzeb As vcolVyuctovaniSluzeb = Nothing
            If mVyuctovaniSluzeb Is Nothing Then
                ' Loads this service's billings into the shared store first, so the view created
                ' next has rows to show.
                colVyuctovaniSluzeb.NactiVyuctovaniSluzby(Me)
                mVyuctovaniSluzeb = New vcolVyuctovaniSluzeb(Me)

                AddHandler mVyuctovaniSluzeb.CollectionChanged, AddressOf Vyuctovani_Changed 'V případě změn ve vyúčtování sdělovat změnu vlastní kolekci Pohledavky
                ' Binders may have read the billing-dependent properties before the lazy load, so
                ' they are told to read them again.
                OnPropertyChanged("JeVyuctovana")
                OnPropertyChanged("VyuctovanaDo")
                OnPropertyChanged("Status")
                OnPropertyChanged("JeSluzbaUhrazena")
            End If
            Return mVyuctovaniSluzeb
        End Get
    End Property

    ''' <summary>
    ''' Exceptions thrown by listeners are logged instead of escaping into the code that changed the
    ''' billing collection.
    ''' </summary>
    Private Sub Vyuctovani_Changed(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        Try
            OnPropertyChanged("JeVyuctovana")
            OnPropertyChanged("VyuctovanaDo")
            OnPropertyChanged("Status")
            OnPropertyChanged("JeSluzbaUhrazena")
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

    'Ani jeden atribut nesmí být vázaný singletonem stojícím za colSluzeb. Jelikož vycházíme z toho, že sluzba má pouze jednoho majitele (tedy ubytovani).

    Public ReadOnly Property ZrusCommand() As ICommand
        Get
            ' Cancelling is allowed only for a saved service that has no billing and whose stay is
            ' not checked out. Running the command asks a yes or no question that names the
            ' service type, and cancels only on yes.
            Return New clsGenericCommand(Function() Not VyuctovanaDo.HasValue AndAlso Not IsNew AndAlso Ubytovani.IDkTypyUbytovani <> TypyUbytovani.Odhlasen,
                                         Sub()
                                             If clsJadroISKAM.GetJadro.YesNoDialog(Roos.GRS(4070) & " " & TypUbytovaciSluzby.Nazev & "?") Then ZrusMe()
                                         End Sub,
                                         Me, "VyuctovanaDo", "IsNew")
        End Get
    End Property

    Public Property Cena() As Decimal
        Get
            Return Me("Cena")
        End Get
        Set(ByVal value As Decimal)
            ' Writes the column only when MenimHodnotuPropertky reports a change. The other
            ' settable scalar properties follow the same pattern.
            If MenimHodnotuPropertky("Cena", value) Then
                Me("Cena") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing means the price is recomputed automatically. Any value blocks PrepocitejCenuSluzby.
    ''' </summary>
    Public Property CenaRucne() As Decimal?
        Get
            Return Me("CenaRucne")
        End Get
        Set(ByVal value As Decimal?)
            If MenimHodnotuPropertky("CenaRucne", value) Then
                Me("CenaRucne") = value
            End If
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Foreign-key pattern, also used by the next four properties: an empty column gives Nothing,
    ''' and any other value is looked up in that type's shared collection. Setting Nothing stores
    ''' DBNull. These setters bypass MenimHodnotuPropertky.
    ''' </summary>
    Public Property Provoz() As clsProvoz
        Get
            If Me("IDProvozy") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsProvoz, Short).GetItem(CShort(Me("IDProvozy")))
            End If
        End Get
        Set(ByVal value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozy") = DBNull.Value
            Else
                Me("IDProvozy") = value.ID
            End If
        End Set
    End Property

    Public Property TypUbytovaciSluzby() As clsTypUbytovaciSluzby
        Get
            If Me("IDTypyUbytovacichSluzeb") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsTypUbytovaciSluzby, Short).GetItem(CShort(Me("IDTypyUbytovacichSluzeb")))
            End If
        End Get
        Set(ByVal value As clsTypUbytovaciSluzby)
            If value Is Nothing Then
                Me("IDTypyUbytovacichSluzeb") = DBNull.Value
            Else
                Me("IDTypyUbytovacichSluzeb") = value.ID
            End If
        End Set
    End Property

    Public Property Ubytovani() As clsUbytovani
        Get
            If Me("IDUbytovani") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUbytovani, Integer).GetItem(CInt(Me("IDUbytovani")))
            End If
        End Get
        Set(ByVal value As clsUbytovani)
            If value Is Nothing Then
                Me("IDUbytovani") = DBNull.Value
            Else
                Me("IDUbytovani") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(596)>
    Public Property UzivatelZadal() As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)>
    Public Property UzivatelZrusil() As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Konec() As Date
        Get
            Return Me("Konec")
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Konec", value) Then
                Me("Konec") = value
            End If
        End Set
    End Property

    Public Property Poznamka() As String
        Get
            Return Me("Poznamka")
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("Poznamka", value) Then
                ' Truncation happens after the change check, so the check compares the untruncated
                ' value.
                If value IsNot Nothing Then value = Left(value, 100)
                Me("Poznamka") = value
            End If
        End Set
    End Property

    Public Property Skryt() As Boolean
        Get
            Return Me("Skryt")
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("Skryt", value) Then
                Me("Skryt") = value
            End If
        End Set
    End Property

    Public Property Sleva() As Single?
        Get
            Return Me("Sleva")
        End Get
        Set(ByVal value As Single?)
            If MenimHodnotuPropertky("Sleva", value) Then
                Me("Sleva") = value
            End If
        End Set
    End Property

    Public Property Zacatek() As Date
        Get
            Return Me("Zacatek")
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Zacatek", value) Then
                Me("Zacatek") = value
            End If
        End Set
    End Property

    Public Property Zadano() As Date?
        Get
            Return Me("Zadano")
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Zadano", value) Then
                Me("Zadano") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Unlike the other user references, this one has no empty-column check before CShort.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            Return Me("Zruseno")
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then
                Me("Zruseno") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps foreign-key column names to the object properties built from them, so a change in a
    ''' column is reported under the property name. Any other column is reported under its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDProvozy"
                Return New String() {"Provoz"}
            Case "IDTypyUbytovacichSluzeb"
                Return New String() {"TypUbytovaciSluzby"}
            Case "IDUbytovani"
                Return New String() {"Ubytovani"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
