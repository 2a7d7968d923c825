' Maps rows of the AutomatickeSluzbyTypyOsob table to objects that pair an automatic service with
' a person type (clsTypOsoby), and offers a table collection and a view of the non-cancelled pairs
' for one service. GetLoadParams sets the table, connection and queries, and then calls
' UpravLoadParams, whose assignments replace the load type and initial query. The link properties
' keep only foreign keys in the row and resolve them through the shared TableBasedCollection of
' the target type on each read.
Imports cz.solrovan.common

Public Class clsAutomatickaSluzbaTypOsoby
    Inherits DataRowBasedObject


    ''' <summary>
    ''' This runs last in GetLoadParams, so it overrides the values set there. The shared load type
    ''' becomes SmallStatic, and the initial load fetches every row instead of none.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' The base call comes first so that the SmallStatic type and the full initial query set
        ' below are the final values.
        MyBase.UpravLoadParams(LoadParams)

        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM AutomatickeSluzbyTypyOsob WHERE 1=1"
    End Sub
    ''' <summary>
    ''' GetLoadParams is the function's own return variable: it is filled here and then handed ByRef
    ''' to UpravLoadParams, and its state after that call is what the method returns.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams

        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM AutomatickeSluzbyTypyOsob WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM AutomatickeSluzbyTypyOsob"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"

        GetLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
        GetLoadParams.ConnectionName = "Hotel"
        GetLoadParams.TableName = "AutomatickeSluzbyTypyOsob"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True

        GetLoadParams.CollectionName = "colAutomatickeSluzbyTypyOsob"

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
            ' Nothing comes back only when the indexer returns Nothing; any other value is looked
            ' up by Integer key in the shared collection.
            If Me("IDAutomatickeSluzby") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of clsAutomatickaSluzba, Integer).GetItem(Me("IDAutomatickeSluzby"))
        End Get
        Set(value As clsAutomatickaSluzba)
            ' Only the key is stored: Nothing is written as DBNull.Value, and any other value is
            ' written as its ID.
            If value Is Nothing Then
                Me("IDAutomatickeSluzby") = DBNull.Value
            Else
                Me("IDAutomatickeSluzby") = value.ID
            End If
        End Set
    End Property

    Public Property TypOsoby As clsTypOsoby
        Get
            If Me("IDTypyOsob") Is Nothing Then Return Nothing
            ' Person types are keyed by Short, unlike automatic services, which are keyed by
            ' Integer.
            Return cz.solrovan.common.TableBasedCollection(Of clsTypOsoby, Short).GetItem(Me("IDTypyOsob"))
        End Get
        Set(value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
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
            ' The Zmenil value is passed to GetItem as it is read, with a Short key.
            Return cz.solrovan.common.TableBasedCollection(Of sys.clsUzivatel, Short).GetItem(Me("Zmenil"))
        End Get
    End Property

    Public Property Zruseno As Nullable(Of DateTime)
        Get
            ' A boxed DateTime unboxes into the nullable and Nothing becomes an empty nullable,
            ' while a DBNull from the indexer throws InvalidCastException.
            Return DirectCast(Me("Zruseno"), Nullable(Of DateTime))
        End Get
        Set(value As Nullable(Of DateTime))
            ' MenimHodnotuPropertky decides whether the write goes ahead: a False result leaves
            ' the column as it was.
            If Not MenimHodnotuPropertky("Zruseno", value) Then Return
            Me("Zruseno") = value
        End Set
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

        ' For example, IDTypyOsob maps to {"TypOsoby"}, while an unlisted column such as Zmeneno
        ' maps to {"Zmeneno"}.
        Select Case ColumnName
            Case "IDAutomatickeSluzby" : Return {"AutomatickaSluzba"}
            Case "IDTypyOsob" : Return {"TypOsoby"}
            Case "IDUzivateleZrusil" : Return {"UzivatelZrusil"}
            Case Else : Return {ColumnName}
        End Select
    End Function


End Class

Public Class colAutomatickeSluzbyTypyOsob
    Inherits TableBasedCollection(Of clsAutomatickaSluzbaTypOsoby, Integer)

    ''' <summary>
    ''' A new filtered view is made per call, and passing Nothing fails with NullReferenceException
    ''' when the constructor reads the ID.
    ''' </summary>
    Public Shared Function DejTypyOsob(AutomatickaSluzba As clsAutomatickaSluzba) As vcolAutomatickeSluzbyTypyOsob
        Return New vcolAutomatickeSluzbyTypyOsob(AutomatickaSluzba)
    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class

Public Class vcolAutomatickeSluzbyTypyOsob
    Inherits ViewBasedCollection(Of clsAutomatickaSluzbaTypOsoby, Integer)

    Friend Sub New(AutomatickaSluzba As clsAutomatickaSluzba)
        ' Rows with a non-null Zruseno are excluded, and the service ID is inserted through
        ' clsSQLDatabase.NotNullFiltr.
        MyBase.New("IDAutomatickeSluzby=" & clsSQLDatabase.NotNullFiltr(AutomatickaSluzba.ID) & " AND Zruseno IS NULL", "ID")
    End Sub
End Class
