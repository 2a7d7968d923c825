Imports cz.solrovan.common
Public Class clsZprava
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Load settings for the Zpravy table on the "System" connection. HasColumnZmenil and
    ''' HasColumnZmeneno are False, and no Zmenil or Zmeneno property exists. UpravLoadParams is
    ''' called after every assignment, so it has the final word on each value.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim parametry As New LoadParams()
        ' The WHERE 1=1 clause lets every row through and lets further conditions start with AND.
        parametry.LoadCommandForAllMembers = "SELECT * FROM Zpravy WHERE 1=1"
        ' TOP 0 fetches the columns of Zpravy without any rows.
        parametry.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Zpravy"
        parametry.PrimaryKeyNameForQuery = "ID"
        parametry.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        parametry.ConnectionName = "System"
        parametry.TableName = "Zpravy"
        parametry.HasValue = True
        parametry.HasColumnZmenil = False
        parametry.HasColumnZmeneno = False
        parametry.CollectionName = "colZpravy"
        UpravLoadParams(parametry)
        Return parametry
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Property DatumOd() As DateTime
        Get
            Return CType(Me("DatumOd"), DateTime)
        End Get
        Set(ByVal value As DateTime)
            ' A False result from MenimHodnotuPropertky skips the write, leaving DatumOd as
            ' stored.
            If Not MenimHodnotuPropertky("DatumOd", value) Then Exit Property
            Me("DatumOd") = value
        End Set
    End Property
    Public Property DatumPr() As Nullable(Of Date)
        Get
            ' Nullable, so the row can hold no DatumPr date. DatumOd above is a plain DateTime
            ' that expects a value.
            Return CType(Me("DatumPr"), Nullable(Of Date))
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("DatumPr", value) Then Exit Property
            Me("DatumPr") = value
        End Set
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            ' Integer key, while all four linked terminal and user IDs are Shorts. colZpravy uses
            ' Integer to match.
            Return CType(Me("ID"), Integer)
        End Get
    End Property
    ''' <summary>
    ''' The Od and Pr pairs of terminal and user properties all follow one pattern, each over its
    ''' own column: read the Short ID and look it up in the shared collection, or write DBNull for
    ''' Nothing.
    ''' </summary>
    <PopisParametru(3787)>
    Public Property TerminalOd() As clsTerminal
        Get
            ' Reads IDTerminalyOd. A Nothing column returns Nothing before any lookup.
            If Me("IDTerminalyOd") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsTerminal, Short).GetItem(CType(Me("IDTerminalyOd"), Short))
            End If
        End Get
        Set(ByVal value As clsTerminal)
            ' Writing Nothing stores DBNull in IDTerminalyOd. Otherwise the terminal's ID is
            ' stored.
            If value Is Nothing Then
                Me("IDTerminalyOd") = DBNull.Value
            Else
                Me("IDTerminalyOd") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(3788)>
    Public Property TerminalPr() As clsTerminal
        Get
            ' Same as TerminalOd but over the IDTerminalyPr column.
            If Me("IDTerminalyPr") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsTerminal, Short).GetItem(CType(Me("IDTerminalyPr"), Short))
            End If
        End Get
        Set(ByVal value As clsTerminal)
            If value Is Nothing Then
                Me("IDTerminalyPr") = DBNull.Value
            Else
                Me("IDTerminalyPr") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(3785)>
    Public Property UzivatelOd() As clsUzivatel
        Get
            ' Looks up the user in IDUzivateleOd through the shared clsUzivatel collection keyed
            ' by Short.
            If Me("IDUzivateleOd") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CType(Me("IDUzivateleOd"), Short))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleOd") = DBNull.Value
            Else
                Me("IDUzivateleOd") = value.ID
            End If
        End Set
    End Property
    <PopisParametru(3786)>
    Public Property UzivatelPr() As clsUzivatel
        Get
            ' Reads IDUzivatelePr, returning Nothing when it is Nothing.
            If Me("IDUzivatelePr") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CType(Me("IDUzivatelePr"), Short))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            ' Nothing clears IDUzivatelePr to DBNull.
            If value Is Nothing Then
                Me("IDUzivatelePr") = DBNull.Value
            Else
                Me("IDUzivatelePr") = value.ID
            End If
        End Set
    End Property
    Public Property Odpoved() As Boolean
        Get
            Return CType(Me("Odpoved"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ' A False result from MenimHodnotuPropertky exits without touching Odpoved.
            If Not MenimHodnotuPropertky("Odpoved", value) Then Exit Property
            Me("Odpoved") = value
        End Set
    End Property
    Public Property Zprava() As String
        Get
            Return CType(Me("Zprava"), String)
        End Get
        Set(ByVal value As String)
            ' The text is written as given, with no length cut, unlike Nazev in clsTabulka.
            If Not MenimHodnotuPropertky("Zprava", value) Then Exit Property
            Me("Zprava") = value
        End Set
    End Property
    ''' <summary>
    ''' Maps the four foreign-key columns to their properties, e.g. IDTerminalyPr to TerminalPr and
    ''' IDUzivateleOd to UzivatelOd. Any other column, such as Zprava, keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDTerminalyOd"
                Return New String() {"TerminalOd"}
            Case "IDTerminalyPr"
                Return New String() {"TerminalPr"}
            Case "IDUzivateleOd"
                Return New String() {"UzivatelOd"}
            Case "IDUzivatelePr"
                Return New String() {"UzivatelPr"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
''' <summary>
''' Collection of clsZprava rows from a DataTable, keyed by Integer like clsZprava.ID.
''' </summary>
Public Class colZpravy
    Inherits TableBasedCollection(Of clsZprava, Integer)
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
