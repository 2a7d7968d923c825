' Maps rows of the Bonusy table to objects that tie a client, a Poradnik record and a bonus type
' to an optional value, and offers two ways to get them. colBonusy.NactiBonusy runs its own SQL
' query against HotelDB.RemoteDB and wraps the returned table. The Dej* factories build vcolBonusy
' views over the shared data, either every row of a client and Poradnik pair or only rows with a
' non-null Hodnota. GetLoadParams hands its settings to UpravLoadParams, which switches to an
' on-demand load type with an initial query that returns no rows.
Imports cz.solrovan.common

''' <summary>
''' Bonusy a body.
''' </summary>
Public Class clsBonus
    Inherits DataRowBasedObject


    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' The base adjustments run before the assignments below, so these two values are the ones
        ' that remain.
        MyBase.UpravLoadParams(LoadParams)

        ' This runs at the end of GetLoadParams, so LargeOnDemandUpdateIfPossible replaces LargeLoadWhenNeeded. The
        ' initial load uses WHERE 0=1, which, like the TOP 0 query, returns no rows.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Bonusy WHERE 0=1"
    End Sub

    ''' <summary>
    ''' The display text is the bonus type's Nazev; if the TypBonusu getter returns Nothing, reading
    ''' Nazev throws NullReferenceException.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP As String
        Get
            Return TypBonusu.Nazev
        End Get
    End Property

    ''' <summary>
    ''' All fields are written into the implicit return variable, which is then passed ByRef to
    ''' UpravLoadParams and returned as that call leaves it.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams

        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM Bonusy WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Bonusy"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"

        GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
        GetLoadParams.ConnectionName = "Hotel"
        GetLoadParams.TableName = "Bonusy"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True

        GetLoadParams.CollectionName = "colBonusy"

        UpravLoadParams(GetLoadParams)
    End Function

    ''' <summary>
    ''' Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()

    End Sub

    Public Property Hodnota As Nullable(Of Integer)
        Get
            ' Hodnota can be empty; vcolBonusy built with Vsechny False drops rows where it is
            ' null.
            Return DirectCast(Me("Hodnota"), Nullable(Of Integer))
        End Get
        Set(value As Nullable(Of Integer))
            ' When MenimHodnotuPropertky returns False, the assignment is skipped.
            If Not MenimHodnotuPropertky("Hodnota", value) Then Return
            Me("Hodnota") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property Klient As sys.clsKlient
        Get
            ' This returns Nothing only if the indexer yields Nothing; otherwise the client is
            ' looked up by Integer key in the shared collection.
            If Me("IDKlienti") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of sys.clsKlient, Integer).GetItem(Me("IDKlienti"))
        End Get
        Set(value As sys.clsKlient)
            ' Nothing clears the key column to DBNull.Value, and a client stores its ID.
            If value Is Nothing Then
                Me("IDKlienti") = DBNull.Value
            Else
                Me("IDKlienti") = value.ID
            End If
        End Set
    End Property

    Public Property Poradnik As clsPoradnik
        Get
            If Me("IDPoradniky") Is Nothing Then Return Nothing
            ' Poradnik records are looked up with a Short key.
            Return cz.solrovan.common.TableBasedCollection(Of clsPoradnik, Short).GetItem(Me("IDPoradniky"))
        End Get
        Set(value As clsPoradnik)
            If value Is Nothing Then
                Me("IDPoradniky") = DBNull.Value
            Else
                Me("IDPoradniky") = value.ID
            End If
        End Set
    End Property

    Public Property TypBonusu As clsTypBonusu
        Get
            If Me("IDTypyBonusu") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of clsTypBonusu, Short).GetItem(Me("IDTypyBonusu"))
        End Get
        Set(value As clsTypBonusu)
            If value Is Nothing Then
                Me("IDTypyBonusu") = DBNull.Value
            Else
                Me("IDTypyBonusu") = value.ID
            End If
        End Set
    End Property

    <common.PopisParametru(596)>
    Public Property UzivatelZadal As sys.clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(Me("IDUzivateleZadal"))
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    Public Property Zadano As DateTime
        Get
            ' The stored value is converted to DateTime on return; a value that cannot convert
            ' throws.
            Return Me("Zadano")
        End Get
        Set(value As DateTime)
            If Not MenimHodnotuPropertky("Zadano", value) Then Return
            Me("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <common.PopisParametru(102)>
    Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            Return cz.solrovan.common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

        ' The four foreign-key columns map to their link properties, so for example IDTypyBonusu
        ' gives {"TypBonusu"}; other columns map to their own names.
        Select Case ColumnName
            Case "IDKlienti" : Return {"Klient"}
            Case "IDPoradniky" : Return {"Poradnik"}
            Case "IDTypyBonusu" : Return {"TypBonusu"}
            Case "IDUzivateleZadal" : Return {"UzivatelZadal"}
            Case Else : Return {ColumnName}
        End Select
    End Function


End Class

''' <summary>
''' Bonusy a body.
''' </summary>
Public Class colBonusy
    Inherits TableBasedCollection(Of clsBonus, Integer)

    ''' <summary>
    ''' This goes to the database each time instead of filtering shared data, using NotNull rather
    ''' than NotNullFiltr to format the IDs; no Hodnota filter is applied, and a Nothing client or
    ''' Poradnik throws NullReferenceException.
    ''' </summary>
    Public Shared Function NactiBonusy(Klient As sys.clsKlient, Poradnik As clsPoradnik) As colBonusy
        Return New colBonusy(HotelDB.RemoteDB.SQL("SELECT * FROM Bonusy WHERE IDKlienti=" & clsSQLDatabase.NotNull(Klient.ID) &
                                                   " AND IDPoradniky=" & clsSQLDatabase.NotNull(Poradnik.ID)))
    End Function

    ''' <summary>
    ''' Only bonuses with a value: this passes Vsechny False, which adds the Hodnota IS NOT NULL
    ''' condition.
    ''' </summary>
    Public Shared Function DejBonusy(Klient As sys.clsKlient, Poradnik As clsPoradnik) As vcolBonusy
        Return New vcolBonusy(Klient, Poradnik, False)
    End Function

    ''' <summary>
    ''' Every bonus of the pair: Vsechny True appends nothing to the filter.
    ''' </summary>
    Public Shared Function DejVsechnyBonusy(Klient As sys.clsKlient, Poradnik As clsPoradnik) As vcolBonusy
        Return New vcolBonusy(Klient, Poradnik, True)
    End Function

    ''' <summary>
    ''' The parameterless view uses the filter 0=1, which matches no row. With no As clause, the
    ''' function's declared return type is Object.
    ''' </summary>
    Public Shared Function DejPrazdneBonusy()
        Return New vcolBonusy
    End Function


    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class


Public Class vcolBonusy
    Inherits ViewBasedCollection(Of clsBonus, Integer)

    Friend Sub New(Klient As sys.clsKlient, Poradnik As clsPoradnik, Vsechny As Boolean)
        ' Example: with Vsechny False, the filter reads IDKlienti=…, then AND IDPoradniky=…, then
        ' AND (Hodnota IS NOT NULL); with True, the last part is omitted. IDTypyBonusu is passed
        ' as the second argument in both cases.
        MyBase.New("IDKlienti=" & clsSQLDatabase.NotNullFiltr(Klient.ID) & " AND IDPoradniky=" & clsSQLDatabase.NotNullFiltr(Poradnik.ID) &
                   If(Vsechny, "", " AND (Hodnota IS NOT NULL)"), "IDTypyBonusu")
    End Sub

    Friend Sub New()
        ' The condition 0=1 is false for every row, so this view is always empty.
        MyBase.New("0=1", "IDTypyBonusu")
    End Sub
End Class
