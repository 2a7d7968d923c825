Imports cz.solrovan.common
Public Class clsUpdaterDotaz
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Load settings for the UpdaterDotazy table on the "System" connection. HasColumnZmenil and
    ''' HasColumnZmeneno are False, and the class exposes no Zmenil or Zmeneno property.
    ''' UpravLoadParams gets the finished object last, so its changes win.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim parametry As New LoadParams()
        ' WHERE 1=1 selects every row and leaves room for conditions joined with AND.
        parametry.LoadCommandForAllMembers = "SELECT * FROM UpdaterDotazy WHERE 1=1"
        ' Returns only the column layout of UpdaterDotazy, with no rows.
        parametry.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UpdaterDotazy"
        parametry.PrimaryKeyNameForQuery = "ID"
        parametry.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        parametry.ConnectionName = "System"
        parametry.TableName = "UpdaterDotazy"
        parametry.HasValue = True
        parametry.HasColumnZmenil = False
        parametry.HasColumnZmeneno = False
        parametry.CollectionName = "colUpdaterDotazy"
        UpravLoadParams(parametry)
        Return parametry
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Property Dotaz() As String
        Get
            Return CType(Me("Dotaz"), String)
        End Get
        Set(ByVal value As String)
            ' A False result from MenimHodnotuPropertky leaves Dotaz as it was and skips the
            ' write.
            If Not MenimHodnotuPropertky("Dotaz", value) Then Exit Property
            Me("Dotaz") = value
        End Set
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            ' The key is an Integer, unlike the Short keys of the linked Pripojeni and Terminal
            ' objects. colUpdaterDotazy is declared with Integer to match.
            Return CType(Me("ID"), Integer)
        End Get
    End Property
    Public Property Pripojeni() As clsPripojeni
        Get
            ' Looks up the connection by its Short ID in the shared clsPripojeni collection. A
            ' Nothing column gives Nothing.
            If Me("IDPripojeni") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsPripojeni, Short).GetItem(CType(Me("IDPripojeni"), Short))
            End If
        End Get
        Set(ByVal value As clsPripojeni)
            If value Is Nothing Then
                Me("IDPripojeni") = DBNull.Value
            Else
                Me("IDPripojeni") = value.ID
            End If
        End Set
    End Property
    Public Property Terminal() As clsTerminal
        Get
            ' Same lookup pattern for the terminal, reading the IDTerminaly column and the
            ' clsTerminal collection keyed by Short.
            If Me("IDTerminaly") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsTerminal, Short).GetItem(CType(Me("IDTerminaly"), Short))
            End If
        End Get
        Set(ByVal value As clsTerminal)
            ' Nothing clears the link by writing DBNull. Otherwise the terminal's ID is stored,
            ' and the getter turns it back into the object.
            If value Is Nothing Then
                Me("IDTerminaly") = DBNull.Value
            Else
                Me("IDTerminaly") = value.ID
            End If
        End Set
    End Property
    Public Property Provedeno() As Nullable(Of Date)
        Get
            ' Nullable, so a row can carry no Provedeno date at all.
            Return CType(Me("Provedeno"), Nullable(Of Date))
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("Provedeno", value) Then Exit Property
            Me("Provedeno") = value
        End Set
    End Property
    Public Property Vytvoreno() As Date
        Get
            Return CType(Me("Vytvoreno"), Date)
        End Get
        Set(ByVal value As Date)
            ' Vytvoreno is a plain Date, so unlike Provedeno it always expects a value.
            If Not MenimHodnotuPropertky("Vytvoreno", value) Then Exit Property
            Me("Vytvoreno") = value
        End Set
    End Property
    ''' <summary>
    ''' Translates foreign-key columns to their object properties: IDPripojeni to Pripojeni and
    ''' IDTerminaly to Terminal. Every other column name, e.g. Dotaz, passes through unchanged.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPripojeni"
                Return New String() {"Pripojeni"}
            Case "IDTerminaly"
                Return New String() {"Terminal"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
''' <summary>
''' Collection of clsUpdaterDotaz rows from a DataTable, keyed by Integer like clsUpdaterDotaz.ID.
''' </summary>
Public Class colUpdaterDotazy
    Inherits TableBasedCollection(Of clsUpdaterDotaz, Integer)
    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
