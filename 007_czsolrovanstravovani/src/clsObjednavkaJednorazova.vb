''' <summary>
''' Represents one one-off order, a row of table ObjednavkyJednorazove on the Stravovani connection,
''' built on DataRowBasedObject. GetLoadParams describes the table and its shared collection, then
''' passes the settings to UpravLoadParams, which replaces the load mode and the initial query so
''' that only orders not yet picked up are loaded at start. The link properties turn stored key
''' columns into objects taken from their collections. TranslateColumnNameToProperty maps those key
''' columns back to the property names. Cancelling and refunding are handed to StravovaniDB together
''' with this object or its receivable.
''' </summary>
Public Class clsObjednavkaJednorazova
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Runs at the end of GetLoadParams. The base call comes first, so the two values set here are
    ''' the ones that remain: loading becomes LargeOnDemandUpdateIfPossible, and the initial query
    ''' keeps only rows whose Odebrano is NULL.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM ObjednavkyJednorazove WHERE Odebrano IS NULL"
    End Sub
    ''' <summary>
    ''' Refunds only when the receivable's order has SrazetZeMzdy set to True; in every other case
    ''' nothing happens. Both Pohledavka and its Objednavka are dereferenced, so both must be set
    ''' before the call.
    ''' </summary>
    Public Sub VraceniPlatbyZeMzdy()
        If Me.Pohledavka.Objednavka.SrazetZeMzdy = True Then
            Call StravovaniDB.VraceniPlatbyZeMzdy(Me.Pohledavka)
        End If
    End Sub
    ''' <summary>
    ''' Hands this order and the flag to StravovaniDB, which cancels the order together with its
    ''' receivable. If the flag is omitted, ZrusZBurzy is False.
    ''' </summary>
    Public Sub ZrusMeAPohledavku(Optional ByVal ZrusZBurzy As Boolean = False)
        Call StravovaniDB.ZrusObjednavkuAPohledavku(Me, ZrusZBurzy)
    End Sub
    ''' <summary>
    ''' SmallStatic and the TOP 0 initial query are only defaults. UpravLoadParams runs just before
    ''' the return and overrides both.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LoadParams As New common.DataRowBasedObject.LoadParams
        ' WHERE 1=1 matches every row, so this command covers all members of the table.
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM ObjednavkyJednorazove WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM ObjednavkyJednorazove"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.ConnectionName = "Stravovani"
        LoadParams.TableName = "ObjednavkyJednorazove"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colObjednavkyJednorazove"

        UpravLoadParams(LoadParams)

        Return LoadParams
    End Function

    ''' <summary>
    ''' The Obsolete attribute makes a compiler warning appear on direct calls. Instances are meant
    ''' to come from the collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me.Item("ID"))
        End Get
    End Property
    Public Property KatalogObjednavek() As clsKatalogObjednavek
        Get
            ' A Nothing from Item means there is no linked catalogue. Otherwise the key is
            ' converted with CInt and looked up in colKatalogObjednavek.
            If Me.Item("IDKatalogObjednavek") Is Nothing Then
                Return Nothing
            Else
                Return colKatalogObjednavek.GetItem(CInt(Me.Item("IDKatalogObjednavek")))
            End If
        End Get
        Set(ByVal value As clsKatalogObjednavek)
            ' Clearing the link stores DBNull.Value rather than Nothing. Any other value stores
            ' only its ID, not the object.
            If value Is Nothing Then
                Me.Item("IDKatalogObjednavek") = DBNull.Value
            Else
                Me.Item("IDKatalogObjednavek") = value.ID
            End If
        End Set
    End Property
    <cz.solrovan.common.PopisParametru(147)> Public Property Klient() As sys.clsKlient
        Get
            If Me.Item("IDKlienti") Is Nothing Then
                Return Nothing
            Else
                Return sys.colKlienti.GetItem(CInt(Me.Item("IDKlienti")))
            End If
        End Get
        Set(ByVal value As sys.clsKlient)
            If value Is Nothing Then
                Me.Item("IDKlienti") = DBNull.Value
            Else
                Me.Item("IDKlienti") = value.ID
            End If
        End Set
    End Property
    <cz.solrovan.common.PopisParametru(3268)> Public Property Omezeni() As clsOmezeni
        Get
            If Me.Item("IDOmezeni") Is Nothing Then
                Return Nothing
            Else
                ' This key is converted with CShort, unlike the Integer keys of the catalogue and
                ' the client; the same holds for UzivatelZrusil.
                Return colOmezeni.GetItem(CShort(Me.Item("IDOmezeni")))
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
    <cz.solrovan.common.PopisParametru(3680)> Public Property Pohledavka() As sys.clsPohledavka
        Get
            If Me.Item("IDPohledavky") Is Nothing Then
                Return Nothing
            Else
                ' Receivables are keyed by Guid, so the stored value is cast straight to Guid
                ' before the lookup.
                Return sys.colPohledavky.GetItem(CType(Me.Item("IDPohledavky"), Guid))
            End If
        End Get
        Set(ByVal value As sys.clsPohledavka)
            If value Is Nothing Then
                Me.Item("IDPohledavky") = DBNull.Value
            Else
                Me.Item("IDPohledavky") = value.ID
            End If
        End Set
    End Property
    <cz.solrovan.common.PopisParametru(1430)> Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return sys.colUzivatele.GetItem(CShort(Me.Item("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As sys.clsUzivatel)
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property
    Public Property Objednano() As Date
        Get
            Return CDate(Me.Item("Objednano"))
        End Get
        Set(ByVal value As Date)
            ' The setter returns without writing when MenimHodnotuPropertky gives False for the
            ' new value. The other writable value properties follow the same pattern.
            If Not MenimHodnotuPropertky("Objednano", value) Then Return
            Me.Item("Objednano") = value
        End Set
    End Property
    ''' <summary>
    ''' A null here marks an order not yet picked up. UpravLoadParams limits the initial load to
    ''' exactly these rows.
    ''' </summary>
    Public Property Odebrano() As Nullable(Of Date)
        Get
            Return CType(Me.Item("Odebrano"), Nullable(Of Date))
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("Odebrano", value) Then Return
            Me.Item("Odebrano") = value
        End Set
    End Property
    Public Property VlozenoDoBurzy() As Nullable(Of Date)
        Get
            Return CType(Me.Item("VlozenoDoBurzy"), Nullable(Of Date))
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("VlozenoDoBurzy", value) Then Return
            Me.Item("VlozenoDoBurzy") = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me.Item("Zmeneno"))
        End Get
    End Property
    <cz.solrovan.common.PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return sys.colUzivatele.GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property
    Public Property Zruseno() As Nullable(Of Date)
        Get
            Return CType(Me.Item("Zruseno"), Nullable(Of Date))
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("Zruseno", value) Then Return
            Me.Item("Zruseno") = value
        End Set
    End Property
    ''' <summary>
    ''' Maps each key column to the link property that exposes it, for example IDPohledavky to
    ''' Pohledavka. Any other column maps to a property of the same name, so Odebrano gives
    ''' Odebrano.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()

        Select Case ColumnName
            Case "IDKatalogObjednavek"
                Return New String() {"KatalogObjednavek"}
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDOmezeni"
                Return New String() {"Omezeni"}
            Case "IDPohledavky"
                Return New String() {"Pohledavka"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select


    End Function
End Class
