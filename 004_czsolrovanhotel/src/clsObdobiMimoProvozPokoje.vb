' Wraps one row of the ObdobiMimoProvozPokoju table on the "Hotel" connection as a period in which
' a room is out of service. Each property reads and writes a column through the base class
' indexer. Foreign-key columns are resolved to objects through colPokoje and colUzivatele.
' GetLoadParams fills in the load settings and then hands them to UpravLoadParams, whose values
' replace the earlier ones. TranslateColumnNameToProperty maps the ID columns back to the
' properties that expose them.
Imports cz.solrovan.common.DataRowBasedObject
Imports cz.solrovan.common
Imports cz.solrovan.sys
Public Class clsObdobiMimoProvozPokoje
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs as the last step of GetLoadParams, so the initial-load query set here wins. It loads
    ''' rows that are not cancelled and whose Zacatek is later than one year before the current
    ''' server time.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM ObdobiMimoProvozPokoju WHERE Zruseno IS NULL AND Zacatek > DATEADD(year, -1, GETDATE())"
    End Sub

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM ObdobiMimoProvozPokoju WHERE 1=1"
            ' TOP 0 would load only the table schema, but the call below replaces this query.
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM ObdobiMimoProvozPokoju"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "Hotel"

            .TableName = "ObdobiMimoProvozPokoju"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colObdobiMimoProvozPokoju"

            ' This must stay after every assignment above; otherwise the settings from
            ' UpravLoadParams would be overwritten again.
            UpravLoadParams(GetLoadParams)
        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public Property Pokoj As clsPokoj
        Get
            ' A Nothing column value is read as no room. The setter stores DBNull.Value for
            ' Nothing, so clearing the room writes a database null.
            If Me("IDPokoje") Is Nothing Then Return Nothing
            Return colPokoje.GetItem(Me("IDPokoje"))
        End Get
        Set(value As clsPokoj)
            ' Only the room's ID is stored. The object is looked up again in colPokoje on every
            ' read.
            If value Is Nothing Then
                Me("IDPokoje") = DBNull.Value
            Else
                Me("IDPokoje") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(596)> _
    Public Property UzivatelZadal As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
            Return colUzivatele.GetItem(Me("IDUzivateleZadal"))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return colUzivatele.GetItem(Me("IDUzivateleZrusil"))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Konec As Date
        Get
            Return Me("Konec")
        End Get
        Set(value As Date)
            ' The column is written only when MenimHodnotuPropertky returns True for the new
            ' value. The same guard is used by Zacatek, Zadano and Zruseno.
            If Me.MenimHodnotuPropertky("Konec", value) Then
                Me("Konec") = value
            End If
        End Set
    End Property

    Public Property Zacatek As Date
        Get
            Return Me("Zacatek")
        End Get
        Set(value As Date)
            If Me.MenimHodnotuPropertky("Zacatek", value) Then
                Me("Zacatek") = value
            End If
        End Set
    End Property

    Public Property Zadano As Date
        Get
            Return Me("Zadano")
        End Get
        Set(value As Date)
            If Me.MenimHodnotuPropertky("Zadano", value) Then
                Me("Zadano") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    ''' <summary>
    ''' Nullable, because a null Zruseno marks an active period. Every filter in this code that
    ''' selects periods requires Zruseno IS NULL.
    ''' </summary>
    Public Property Zruseno As Date?
        Get
            Return Me("Zruseno")
        End Get
        Set(value As Date?)
            If Me.MenimHodnotuPropertky("Zruseno", value) Then
                Me("Zruseno") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a one-element array, since New String(0) has upper bound 0. The three ID columns map
    ''' to their object properties, for example "IDPokoje" gives {"Pokoj"}. Any other column is
    ''' returned unchanged, for example "Konec" gives {"Konec"}.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPokoje"
                Return New String(0) {"Pokoj"}
            Case "IDUzivateleZadal"
                Return New String(0) {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return New String(0) {"UzivatelZrusil"}
            Case Else
                Return New String(0) {ColumnName}
        End Select
    End Function
End Class
