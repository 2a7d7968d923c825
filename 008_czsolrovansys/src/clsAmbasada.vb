''' <summary>
''' Maps one row of the Ambasady table on the System connection to typed properties, which are read
''' and written through the base row indexer. GetLoadParams assembles the load settings and then
''' passes them to UpravLoadParams, which replaces the TOP 0 initial query with one that returns
''' every row. Both methods set the static no-update load type. The setters for Nazev and Adresa
''' pass the value through MenimHodnotuPropertky and then cut it to 1000 characters, the limits
''' DelkyRetezcu reports. Stat is kept as the IDStaty key and resolved through colStaty.
''' </summary>
Public Class clsAmbasada
    Inherits common.DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
        ' Overrides the TOP 0 command set in GetLoadParams, so the initial load fetches all
        ' embassies instead of none.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Ambasady WHERE 1=1"
    End Sub
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A new, unsaved item shows the text from common.Roos.GRS(5357) instead of its Nazev.
            If Me.IsNew() Then Return common.Roos.GRS(5357)
            Return Me.Nazev
        End Get
    End Property

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Nazev() As Integer
            Get
                Return 1000
            End Get
        End Property

        Public ReadOnly Property Adresa() As Integer
            Get
                Return 1000
            End Get
        End Property
    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        ' Describes the table, key, connection and change-tracking columns, and registers the
        ' items under colAmbasady before UpravLoadParams adjusts them.
        Dim LoadParams As New common.DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Ambasady WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Ambasady"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStaticNoUpdate
        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "Ambasady"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colAmbasady"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Overloads Property Adresa() As String
        Get
            Return Me("Adresa")
        End Get
        Set(ByVal Value As String)
            ' When MenimHodnotuPropertky returns False, the column stays unchanged. Otherwise any
            ' text longer than 1000 characters keeps only its first 1000.
            If Not MenimHodnotuPropertky("Adresa", Value) Then Exit Property
            If Not Value Is Nothing Then Value = Left(Value, 1000)
            Me("Adresa") = Value
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public Overloads Property Stat() As clsStat
        Get
            ' IDStaty is resolved through colStaty. The setter stores the state's ID, or
            ' DBNull.Value when given Nothing.
            If Me("IDStaty") Is Nothing Then Return Nothing Else Return colStaty.GetItem(Me("IDStaty"))
        End Get
        Set(ByVal Value As clsStat)
            If Value Is Nothing Then Me("IDStaty") = DBNull.Value Else Me("IDStaty") = Value.ID
        End Set
    End Property

    Public Overloads Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("Nazev", Value) Then Exit Property
            If Not Value Is Nothing Then Value = Left(Value, 1000)
            Me("Nazev") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property

    <common.PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The user who last changed the row is looked up in colUzivatele by the Zmenil column.
            Return colUzivatele.GetItem(Me("Zmenil"))
        End Get
    End Property

    Public Overloads Property Zobrazit() As Boolean
        Get
            Return Me("Zobrazit")
        End Get
        Set(ByVal Value As Boolean)
            If Not MenimHodnotuPropertky("Zobrazit", Value) Then Exit Property
            Me("Zobrazit") = Value
        End Set
    End Property

    ''' <summary>
    ''' Vrací názvy property objektu, ze kterých se dá plnit buňka na gridě.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Maps the grid column IDStaty to the Stat property, which shows the resolved state. Any
        ' other column name, such as Nazev, maps to itself.
        Select Case ColumnName
            Case "IDStaty" : Return New String() {"Stat"}
            Case Else : Return New String() {ColumnName}
        End Select
    End Function
End Class
