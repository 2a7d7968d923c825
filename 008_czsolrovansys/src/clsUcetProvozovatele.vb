' Wraps one row of UctyProvozovatele, an account with a name and an organization that its bank
' statements belong to. GetLoadParams sets the table and query settings and passes them to
' UpravLoadParams, which switches the shared collection to the static load type. Nazev and
' Organizace are limited to 50 characters, a bound published through DelkyRetezcu, and both appear
' in ValidaceNeprazdneVlastnosti. Ucet and Zmenil are resolved through the shared keyed
' collections, and Vypisy obtains this account's statements from colUcetVypisy.
Imports cz.solrovan.common

Public Class clsUcetProvozovatele

    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)

        ' Replaces the load type set in GetLoadParams. The command below
        ' repeats the value already set there.
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM UctyProvozovatele WHERE 1=1"

    End Sub

    Public ReadOnly Property Vypisy As vcolUcetVypisy
        Get
            ' Each read calls DejVypisy with this account, so it asks colUcetVypisy again rather
            ' than caching a result here.
            Return colUcetVypisy.DejVypisy(Me)
        End Get
    End Property

    Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
        ' Names the two text properties, both limited to 50 characters by the setters below.
        Return {"Nazev", "Organizace"}
    End Function

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' A row not yet saved has no usable name, so a resource text is shown instead of
            ' Nazev.
            If IsNew Then Return Roos.GRS(4523)
            Return Nazev
        End Get
    End Property

    ''' <summary>
    ''' Lengths matching the Left calls in the Nazev and Organizace setters; the one shared instance
    ''' is available through MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property Organizace As Integer
            Get
                Return 50
            End Get
        End Property
    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu()

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim Params As New DataRowBasedObject.LoadParams
        Params.LoadCommandForAllMembers = "SELECT * FROM UctyProvozovatele WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UctyProvozovatele"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        Params.ConnectionName = "System"
        Params.TableName = "UctyProvozovatele"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colUctyProvozovatele"
        ' Called last, so the load type set in UpravLoadParams replaces the one above.
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Short
        Get
            ' Short key, which is why colUctyProvozovatele is declared with Short as its key type.
            Return CShort(Me("ID"))
        End Get
    End Property

    Public Property Ucet As clsUcet
        Get
            If Me("IDUcty") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUcet, Integer).GetItem(CInt(Me("IDUcty")))
        End Get
        Set(ByVal value As clsUcet)
            If value Is Nothing Then
                Me("IDUcty") = DBNull.Value
            Else
                Me("IDUcty") = value.ID
            End If
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return CStr(Me("Nazev"))
        End Get
        Set(ByVal value As String)
            ' A False result from the change check leaves the column as it is; otherwise the value
            ' is cut to 50 characters.
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Nazev") = value
        End Set
    End Property

    Public Property Organizace As String
        Get
            Return CStr(Me("Organizace"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("Organizace", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Organizace") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Only IDUcty is renamed, to its object property Ucet; every other column keeps its own
        ' name.
        Select Case ColumnName
            Case "IDUcty"
                Return {"Ucet"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

End Class
