Imports cz.solrovan.common

Public Class clsTabulka
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Holds the maximum stored lengths of text columns. Its Friend constructor means only code in
    ''' this assembly can create an instance.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
            'instance nemuze vzniknout mimo instanci clsTabulka
        End Sub
        Public ReadOnly Property Nazev() As Integer
            Get
                ' Matches the Left(value, 500) cut in the Nazev setter below, so a change to one
                ' must be made to the other.
                Return 500
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One shared instance serves every clsTabulka through MaximalniDelka, so no object is created
    ''' per row.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' Builds the load settings for the Tabulky table on the "System" connection. UpravLoadParams
    ''' receives the object after every value is set, so anything it changes overrides the defaults
    ''' assigned here.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim parametry As New LoadParams()
        ' The always-true WHERE 1=1 returns every row while still giving a WHERE clause that
        ' further conditions can follow with AND.
        parametry.LoadCommandForAllMembers = "SELECT * FROM Tabulky WHERE 1=1"
        ' TOP 0 returns the table's columns with no rows.
        parametry.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Tabulky"
        parametry.PrimaryKeyNameForQuery = "ID"
        parametry.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        parametry.ConnectionName = "System"
        parametry.TableName = "Tabulky"
        parametry.HasValue = True
        parametry.HasColumnZmenil = False
        parametry.HasColumnZmeneno = False
        parametry.CollectionName = "colTabulky"
        UpravLoadParams(parametry)
        Return parametry
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public ReadOnly Property ID() As Short
        Get
            ' The key is a Short, matching the Short key type of colTabulky.
            Return CType(Me("ID"), Short)
        End Get
    End Property
    Public Property Pripojeni() As clsPripojeni
        Get
            ' Resolves the stored IDPripojeni through the shared clsPripojeni collection keyed by
            ' Short. A Nothing column yields Nothing instead of a lookup.
            If Me("IDPripojeni") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsPripojeni, Short).GetItem(CType(Me("IDPripojeni"), Short))
            End If
        End Get
        Set(ByVal value As clsPripojeni)
            ' Clearing the link writes DBNull, so the column becomes a database NULL rather than
            ' holding Nothing.
            If value Is Nothing Then
                Me("IDPripojeni") = DBNull.Value
            Else
                Me("IDPripojeni") = value.ID
            End If
        End Set
    End Property
    Public Property Nazev() As String
        Get
            Return CType(Me("Nazev"), String)
        End Get
        Set(ByVal value As String)
            ' When MenimHodnotuPropertky returns False the setter exits and the row keeps its old
            ' text. It is given the untruncated value, because the cut happens on the next line.
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property
            ' Longer text is cut to 500 characters, e.g. a 620-character name is stored as its
            ' first 500. Nothing passes through unchanged.
            If value IsNot Nothing Then value = Left(value, 500)
            Me("Nazev") = value
        End Set
    End Property
    Public Property NazevROOS() As Integer
        Get
            Return CType(Me("NazevROOS"), Integer)
        End Get
        Set(ByVal value As Integer)
            If Not MenimHodnotuPropertky("NazevROOS", value) Then Exit Property
            Me("NazevROOS") = value
        End Set
    End Property
    Public Property Prehledy() As Boolean
        Get
            Return CType(Me("Prehledy"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("Prehledy", value) Then Exit Property
            Me("Prehledy") = value
        End Set
    End Property
    Public Property Vychozi() As Boolean
        Get
            Return CType(Me("Vychozi"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("Vychozi", value) Then Exit Property
            Me("Vychozi") = value
        End Set
    End Property
    ''' <summary>
    ''' Maps a column to the property that exposes it. IDPripojeni becomes Pripojeni, and any other
    ''' name, e.g. Nazev, maps to itself.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPripojeni"
                Return New String() {"Pripojeni"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
''' <summary>
''' Collection of clsTabulka rows built from a DataTable and keyed by Short, the same type as
''' clsTabulka.ID.
''' </summary>
Public Class colTabulky
    Inherits TableBasedCollection(Of clsTabulka, Short)
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
