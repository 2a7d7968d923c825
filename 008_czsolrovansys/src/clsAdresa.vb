''' <summary>
''' Adresa. Vztah validace fázuje s PSC. PSC lze dohledat jen ze strany Části obce. Bohužel se to z neznámého důvodu nemrsklo na PSC, ale naopak. Když je tedy nezadané PSC, je možné ho doplnit podle adresy. 
''' </summary>
Public Class clsAdresa
    Inherits common.DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        ' Loads as a small shared collection with timestamps. The initial-load command set here
        ' replaces the TOP 0 query built in GetLoadParams, and both commands return no rows.
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates 'protože client potřebuje znát colAdresy, aby si z toho napnul adresy Zaměstanců i Pracujících (i Aktivit, ale pokud tam zarovnám jiné trvalé a přechodné, tak to sem taky vhodím, jinak se to k tomu postupně nabalí)
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Adresy WHERE 0=1"
    End Sub

    Public Overrides ReadOnly Property HasChanged() As Boolean
        Get
            ' A new address counts as changed only once Ulice is filled in or CastObce is set. For
            ' example, a new object with an empty Ulice and CastObce Nothing reports False even
            ' when the base reports True. Rows that are not new use the base result unchanged.
            Return MyBase.HasChanged AndAlso (Not Me.IsNew OrElse Me.Ulice <> "" OrElse Me.CastObce IsNot Nothing)
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            Dim vystup = Me.Ulice
            ' Ulice alone is returned when it is empty, when there is no part or when the part's
            ' text is empty. Otherwise Ulice "Main 5" and part text "North" give "Main 5, North".
            If vystup = "" OrElse Me.CastObce Is Nothing OrElse Me.CastObce.ToStringP = "" Then
            Else
                vystup &= ", " & Me.CastObce.ToStringP
            End If
            Return vystup
        End Get
    End Property

    Public ReadOnly Property Obec() As clsObec
        Get
            ' Obec has no column of its own and is read through CastObce, so it is Nothing
            ' whenever CastObce is Nothing.
            If Me.CastObce Is Nothing Then
                Return Nothing
            Else
                Return Me.CastObce.Obec
            End If
        End Get
    End Property

    Public Shared Sub VlozitNovouAdresu(ByVal Obec As String, ByVal CastObce As String, ByVal PSC As String, ByVal Stat As clsStat)
        ' Forwards to SystemDB.VlozitNovouAdresu and drops the clsPSC it returns.
        ' VlozitNovouAdresu2 makes the same call but passes that result back to the caller.
        SystemDB.VlozitNovouAdresu(Obec, CastObce, PSC, Stat)
    End Sub

    Public Shared Function VlozitNovouAdresu2(ByVal Obec As String, ByVal CastObce As String, ByVal PSC As String, ByVal Stat As clsStat) As clsPSC
        Return SystemDB.VlozitNovouAdresu(Obec, CastObce, PSC, Stat)
    End Function

    ''' <summary>
    ''' Pokud je Část obce změněna, ohlásí i změnu Obce.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        Select Case PropertyName
            Case "CastObce"
                ' Obec is derived from CastObce, so listeners of Obec are notified as well. The
                ' nested call with "Obec" matches no Case, so it goes no further.
                OnPropertyChanged("Obec")
        End Select
    End Sub
    ''' <summary>
    ''' Holds the maximum string length for each column. The Friend constructor keeps creation
    ''' inside this assembly, and the one shared mDelky instance serves every address through
    ''' MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Ulice() As Integer
            Get
                Return 100
            End Get
        End Property
    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        ' Builds the load settings for the Adresy table on the System connection, keyed by ID and
        ' with the Zmenil and Zmeneno columns, then lets UpravLoadParams overwrite values before
        ' returning them.
        Dim LoadParams As New common.DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Adresy WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Adresy"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "System"
        LoadParams.TableName = "Adresy"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colAdresy"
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


    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    Public Overloads Property CastObce() As clsCastObce
        Get
            ' The stored IDCastiObce is resolved to an object through the shared colCastiObce
            ' collection.
            If Me("IDCastiObce") Is Nothing Then Return Nothing Else Return colCastiObce.GetItem(Me("IDCastiObce"))
        End Get
        Set(ByVal Value As clsCastObce)
            ' Stores the part's ID, or DBNull.Value when given Nothing, so the row keeps only the
            ' key.
            If Value Is Nothing Then Me("IDCastiObce") = DBNull.Value Else Me("IDCastiObce") = Value.ID
        End Set
    End Property

    Public Overloads Property PSC() As clsPSC
        Get
            ' The IDPSC key is resolved through colPSC, and the setter below stores the ID or
            ' DBNull.Value in the same way.
            If Me("IDPSC") Is Nothing Then Return Nothing Else Return colPSC.GetItem(Me("IDPSC"))
        End Get
        Set(ByVal Value As clsPSC)
            If Value Is Nothing Then Me("IDPSC") = DBNull.Value Else Me("IDPSC") = Value.ID
        End Set
    End Property

    Public Overloads Property Ulice() As String
        Get
            Return Me("Ulice")
        End Get
        Set(ByVal Value As String)
            ' MenimHodnotuPropertky gates the write: when it returns False, the row is left
            ' untouched and no truncation happens.
            If Not MenimHodnotuPropertky("Ulice", Value) Then Exit Property
            ' Cuts the value to 100 characters, the same limit DelkyRetezcu.Ulice reports, so a
            ' 150-character street keeps its first 100.
            If Not Value Is Nothing Then Value = Left(Value, 100)
            Me("Ulice") = Value
        End Set
    End Property

    Public Overloads Property Zamek() As Boolean
        Get
            Return Me("Zamek")
        End Get
        Set(ByVal Value As Boolean)
            If Not MenimHodnotuPropertky("Zamek", Value) Then Exit Property
            Me("Zamek") = Value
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


    ''' <summary>
    ''' Vrací názvy property objektu, ze kterých se dá plnit buňka na gridě.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Key columns map to the property that exposes the resolved object, so "IDPSC" gives
        ' {"PSC"}. Any other name, such as "Ulice", maps to itself.
        Select Case ColumnName
            Case "IDCastiObce" : Return New String() {"CastObce"}
            Case "IDPSC" : Return New String() {"PSC"}
            Case Else : Return New String() {ColumnName}
        End Select
    End Function
End Class
