' Maps rows of the AutomatickeSluzbyBloky table to objects that link an automatic service to a
' ProvozBlok record, and offers a table collection and a filtered view over them. GetLoadParams
' fills in the load settings and then passes them to UpravLoadParams, which replaces the shared
' load type and the initial query. Each link property stores only the target's ID in the row and
' looks that ID up again through the shared TableBasedCollection on every read. The view is
' reached through colAutomatickeSluzbyBloky.DejBlokyKAutomatickeSluzby and keeps only rows whose
' Zruseno is null.
Imports cz.solrovan.common

''' <summary>
''' Vazba na parametry automatické služby, do kterých je povoleno vstoupit.
''' </summary>
Public Class clsAutomatickaSluzbaBlok
    Inherits DataRowBasedObject


    ''' <summary>
    ''' This runs at the end of GetLoadParams, so its values win. SmallStatic replaces
    ''' LargeLoadWhenNeeded, and the initial load reads every row instead of the TOP 0 query.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' The base adjustment runs first, so the two assignments below win over anything it sets
        ' for these fields.
        MyBase.UpravLoadParams(LoadParams)

        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM AutomatickeSluzbyBloky WHERE 1=1"
    End Sub
    ''' <summary>
    ''' The implicit return variable GetLoadParams is filled field by field, passed ByRef to
    ''' UpravLoadParams and returned as that call leaves it, so the load type and initial-load
    ''' command set here are replaced.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams

        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM AutomatickeSluzbyBloky WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM AutomatickeSluzbyBloky"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"

        GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
        GetLoadParams.ConnectionName = "Hotel"
        GetLoadParams.TableName = "AutomatickeSluzbyBloky"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True

        GetLoadParams.CollectionName = "colAutomatickeSluzbyBloky"

        UpravLoadParams(GetLoadParams)
    End Function

    ''' <summary>
    ''' Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()

    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property

    ''' <summary>
    ''' Automatická služba, na kterou vazba ukazuje.
    ''' </summary>
    Public Property AutomatickaSluzba As clsAutomatickaSluzba
        Get
            ' The result is Nothing only when the indexer yields Nothing; otherwise the stored ID
            ' goes to the static GetItem with an Integer key.
            If Me("IDAutomatickeSluzby") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of clsAutomatickaSluzba, Integer).GetItem(Me("IDAutomatickeSluzby"))
        End Get
        Set(value As clsAutomatickaSluzba)
            ' The row holds only the key: Nothing clears the column to DBNull.Value, and any other
            ' object stores its ID.
            If value Is Nothing Then
                Me("IDAutomatickeSluzby") = DBNull.Value
            Else
                Me("IDAutomatickeSluzby") = value.ID
            End If
        End Set
    End Property

    Public Property ProvozBlok As sys.clsProvoz
        Get
            If Me("IDProvozyBlok") Is Nothing Then Return Nothing
            ' This uses the same lookup as AutomatickaSluzba, but the key type is Int16.
            Return cz.solrovan.common.TableBasedCollection(Of sys.clsProvoz, Int16).GetItem(Me("IDProvozyBlok"))
        End Get
        Set(value As sys.clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyBlok") = DBNull.Value
            Else
                Me("IDProvozyBlok") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZrusil As sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(Me("IDUzivateleZrusil"))
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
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

    Public Property Zruseno As Nullable(Of DateTime)
        Get
            ' DirectCast gives Nothing when the indexer returns Nothing and a value when it
            ' returns a boxed DateTime; any other type, DBNull included, throws
            ' InvalidCastException.
            Return DirectCast(Me("Zruseno"), Nullable(Of DateTime))
        End Get
        Set(value As Nullable(Of DateTime))
            ' When MenimHodnotuPropertky returns False, the setter returns without writing the
            ' column.
            If Not MenimHodnotuPropertky("Zruseno", value) Then Return
            Me("Zruseno") = value
        End Set
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

        ' A column behind a link property is reported under that property's name, so IDProvozyBlok
        ' gives {"ProvozBlok"}; any other column, such as Zruseno, gives a one-element array
        ' holding its own name.
        Select Case ColumnName
            Case "IDAutomatickeSluzby" : Return {"AutomatickaSluzba"}
            Case "IDProvozyBlok" : Return {"ProvozBlok"}
            Case "IDUzivateleZrusil" : Return {"UzivatelZrusil"}
            Case Else : Return {ColumnName}
        End Select
    End Function


End Class

Public Class colAutomatickeSluzbyBloky
    Inherits TableBasedCollection(Of clsAutomatickaSluzbaBlok, Integer)

    ''' <summary>
    ''' Every call builds a new view and nothing is cached; a Nothing argument throws
    ''' NullReferenceException when the constructor reads its ID.
    ''' </summary>
    Public Shared Function DejBlokyKAutomatickeSluzby(AutomatickaSluzba As clsAutomatickaSluzba) As vcolAutomatickeSluzbyBloky
        Return New vcolAutomatickeSluzbyBloky(AutomatickaSluzba)
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

Public Class vcolAutomatickeSluzbyBloky
    Inherits ViewBasedCollection(Of clsAutomatickaSluzbaBlok, Integer)

    Friend Sub New(AutomatickaSluzba As clsAutomatickaSluzba)
        ' The filter keeps non-cancelled rows of the given service, and NotNullFiltr formats the
        ' ID. Because the constructor is Friend, code outside the assembly reaches it only through
        ' the shared factory.
        MyBase.New("IDAutomatickeSluzby=" & clsSQLDatabase.NotNullFiltr(AutomatickaSluzba.ID) & " AND Zruseno IS NULL", "ID")
    End Sub
End Class
