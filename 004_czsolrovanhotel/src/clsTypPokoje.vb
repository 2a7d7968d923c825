Imports cz.solrovan.common
Imports cz.solrovan.sys

''' <summary>
''' One row of table TypyPokoju on connection Hotel. The Nazev setter cuts the value to the length
''' given in DelkyRetezcu.
''' </summary>
Public Class clsTypPokoje
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Tato procedura umožní změnit vlastnosti "CollectionName" či "HasColumnZmeneno" ve struktuře LoadParams, která se jinak vyplní automaticky.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Tuto proceduru je třeba obvykle modifikovat v těchto třech případech
        '   1. Jedná-li se o jedináčka, pak je třeba u něho nastavit hodnotu SharedCollectionLoadType=SmallStatic
        '   2. Tabulku potomky je třeba nahradit selectem
        '   3. Je li na 'Slave straně one-to-many vztahu', pak se nastaví LoadCommandForInitialLoad, tak aby 
        '      zde byl select, který načte 0 záznamů, do kterých se budou importovat předefinovaným importem.
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        ' GetLoadParams calls this last, so these values replace its SmallStatic type and its
        ' TOP 0 initial load. The initial load therefore reads every row.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyPokoju"
    End Sub

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Names the properties that must not be empty when the row is validated. Here that is only
        ' Nazev.
        Return {"Nazev"}
    End Function

    ''' <summary>
    ''' Tato funkce vrací název objektu. Tento název se zobrazuje v nadpisu formuláře
    ''' a v editboxu, pokud odkazuje na tento objekt.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A new row has no Nazev yet, so resource text 3641 is shown instead.
            If Me.IsNew Then Return GRS(3641)
            ToStringP = Me.Nazev
        End Get
    End Property

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Tato třída zpřístupňuje maximální délky textových sloupců.
    ''' tak se nedá ukecat, že se špatně napsal název sloupce nebo název převzal z cizího zdroje,
    ''' který to psal podle svého, ale f4 při napsání objekt.Maxlen. ti doplní vše, co se týká jména sloupce.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Nazev() As Integer
            Get
                ' Must stay equal to the Left(Value, 50) in the Nazev setter, so change both
                ' together.
                Nazev = 50
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Následující funkce má tělo definované automaticky generátorem. Úpravy se provádějí
    ''' v proceduře UpravLoadParams.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        GetLoadParams = New LoadParams
        With GetLoadParams
            ' 1=1 matches every row, so this command loads the whole table.
            .LoadCommandForAllMembers = "SELECT * FROM TypyPokoju" & " WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyPokoju"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Hotel"
            .TableName = "TypyPokoju"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colTypyPokoju"
            ' Runs after the defaults above so that its assignments win. Calling it earlier would
            ' let the defaults overwrite them.
            UpravLoadParams(GetLoadParams)
        End With
    End Function


    ''' <summary>
    ''' Tento konstruktor je tu jen kvůli generickým kolekcím. Nevolej ho sám. Vždy bys měl
    ''' vytáhnout konkrétní objekt z kolekce. 
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Tato property zpřístupňuje maximální délky textových sloupců.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            MaximalniDelka = mDelky
        End Get
    End Property

  Public ReadOnly Property ID() As Short
            Get
                ' IDs are Short, so a key outside -32768..32767 would overflow here.
                ID = CShort(Me.Item("ID"))
            End Get
        End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil() As cz.solrovan.sys.clsUzivatel
        Get
            ' With no cancelling user this returns Nothing. The setter clears the column with
            ' DBNull.
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Item("IDUzivateleZrusil")))
        End Get
        Set(value As cz.solrovan.sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = System.DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

  Public Property Nazev() As System.String
            Get
                Nazev = CStr(Me.Item("Nazev"))
            End Get
            Set(ByVal Value As System.String)
                ' Change detection sees the untruncated value. When it reports no change, nothing
                ' is written.
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Nazev", Value)
                If Not zmena Then Exit Property
                ' Cuts to the 50-character column, e.g. a 60-character name keeps its first 50
                ' characters. Nothing passes through uncut.
                If Not Value Is Nothing Then Value = Left(Value, 50)
                Me.Item("Nazev") = Value
            End Set
        End Property

  Public Property Web() As System.Boolean
            Get
                Web = CBool(Me.Item("Web"))
            End Get
            Set(ByVal Value As System.Boolean)
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Web", Value)
                If Not zmena Then Exit Property
                Me.Item("Web") = Value
            End Set
        End Property

  Public ReadOnly Property Zmeneno() As System.DateTime
            Get
                Zmeneno = CDate(Me.Item("Zmeneno"))
            End Get
        End Property

  <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
            Get
                Zmenil = TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Me.Item("Zmenil")))
            End Get
        End Property

  Public Property Zruseno() As System.Nullable(Of DateTime)
            Get
                Dim XX As Object
                XX = Me.Item("Zruseno")
                ' Nothing means the type is not cancelled.
                If XX Is Nothing Then Return Nothing
                Return CDate(XX)
            End Get
            Set(ByVal Value As System.Nullable(Of DateTime))
                Dim zmena As Boolean = Me.MenimHodnotuPropertky("Zruseno", Value)
                If Not zmena Then Exit Property
                Me.Item("Zruseno") = Value
            End Set
        End Property


    ''' <summary>
    ''' Maps the column IDUzivateleZrusil to the property UzivatelZrusil that exposes it. Every
    ''' other column has a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    Select Case ColumnName
        Case "IDUzivateleZrusil"
            Return {"UzivatelZrusil"}
        Case Else
            Return {ColumnName}
    End Select
  End Function

End Class

Public Class colTypyPokoju
    Inherits TableBasedCollection(Of clsTypPokoje, Short)

    Private Shared ReadOnly mMyCollection As colTypyPokoju

    Shared Sub New()
        ' The sort is set on the shared table's default view before the collection wraps it. Every
        ' caller of DejTypyPokoju gets this one instance, ordered by Nazev.
        TableBasedCollection(Of clsTypPokoje, Short).SharedDataTable.DefaultView.Sort = "Nazev"
        mMyCollection = New colTypyPokoju(TableBasedCollection(Of clsTypPokoje, Short).SharedDataTable)
    End Sub

    Public Sub New()
    End Sub

    Shared Function DejTypyPokoju() As colTypyPokoju
        DejTypyPokoju = mMyCollection
    End Function

    ''' <summary>
    ''' Tato funkce vrací typy pokojů, které obsahují pokoj ve kterém je volné místo pro určitého
    ''' člověka mezi určitými daty.
    ''' </summary>
    Public Shared Function TypyPokojuVRozmezi( _
    ByVal TypOsoby As clsTypOsoby, _
    ByVal Zacatek As Date, _
    ByVal Konec As Date _
    ) As colTypyPokoju
        ' Each call wraps a fresh table from HotelDB in a new collection, because the DataTable
        ' constructor needs a table that no other collection uses.
        Return New colTypyPokoju(cz.solrovan.hotel.HotelDB.TypyPokojuVRozmezi( _
    TypOsoby, Zacatek, Konec))
    End Function

    ''' <summary>
    ''' Tato funkce vrací typy pokojů, které se nacházejí v určitém bloku
    ''' </summary>
    Public Shared Function TypyPokojuBlok( _
    ByVal Blok As clsBlok _
    )
        ' Also builds a new collection on every call.
        Return New colTypyPokoju(cz.solrovan.hotel.HotelDB.TypyPokojuProBlok(Blok))
    End Function

    ''' <summary>
    ''' Tato funkce vytvoří kolekci z DataTable.
    ''' </summary>
    ''' <param name="DT">Datová tabulka, která bude obsahem kolekce. Tato tabulka nesmí být použita pro inicializaci jiné kolekce.</param>
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
