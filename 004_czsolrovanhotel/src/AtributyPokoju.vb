' Maps rows of the AtributyPokoju table onto clsAtributPokoje objects, and exposes the room,
' attribute type and cancelling user as objects looked up by their stored IDs in the shared
' collections. GetLoadParams fills in the loading defaults and then lets UpravLoadParams override
' them, so the whole table is read at the first load. colAtributyPokoju is the table-based
' collection for these objects. Its two shared functions return vcolAtributyPokoju views of one
' room: one includes cancelled rows and one leaves them out.
Imports cz.solrovan.common

Public Class clsAtributPokoje
    Inherits DataRowBasedObject

  ''' <summary>
  ''' GetLoadParams calls this last, so these two settings replace its LargeOnDemandUpdateIfPossible
  ''' type and its TOP 0 initial load, and every row is read at the first load.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM AtributyPokoju"
  End Sub

    ''' <summary>
    ''' Creates a new command on each read; executing it calls ZrusMe on this object, with no
    ''' can-execute condition.
    ''' </summary>
    Public ReadOnly Property SmazMeCommand As System.Windows.Input.ICommand
        Get
            Return New clsGenericCommand(Sub() ZrusMe())
        End Get
    End Property

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim P As New LoadParams

        ' Column 'AtributyPokoju.ID'
        P.LoadCommandForAllMembers = "SELECT * FROM AtributyPokoju WHERE 1=1"
        P.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM AtributyPokoju"
        P.PrimaryKeyNameForQuery = "ID"
        P.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        P.ConnectionName = "Hotel"
        P.TableName = "AtributyPokoju"
        P.HasValue = True
        P.HasColumnZmenil = True
        P.HasColumnZmeneno = True
        P.CollectionName = "colAtributyPokoju"

        UpravLoadParams(P)

        Return P
    End Function

    ''' <summary>
    ''' Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

  Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Pokoj As clsPokoj
        Get
            ' A missing room ID reads as Nothing; otherwise IDPokoje is resolved through
            ' colPokoje.GetItem on each read.
            If Me("IDPokoje") Is Nothing Then Return Nothing
            Return colPokoje.GetItem(CInt(Me("IDPokoje")))
        End Get
        Set(value As clsPokoj)
            ' Clearing the room writes DBNull.Value; a set room writes only its ID.
            If value Is Nothing Then
                Me("IDPokoje") = DBNull.Value
            Else
                Me("IDPokoje") = value.ID
            End If
        End Set
    End Property

    Public Property TypAtributu As clsTypAtributu
        Get
            If Me("IDTypyAtributu") Is Nothing Then Return Nothing
            ' Type IDs are converted with CShort, so they must fit a 16-bit value, unlike room IDs
            ' read with CInt.
            Return colTypyAtributu.GetItem(CShort(Me("IDTypyAtributu")))
        End Get
        Set(value As clsTypAtributu)
            If value Is Nothing Then
                Me("IDTypyAtributu") = DBNull.Value
            Else
                Me("IDTypyAtributu") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)>
    Public Property UzivatelZrusil As sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return sys.colUzivatele.GetItem(CShort(Me("IDUzivateleZrusil")))
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

  Public Property Konec As Date
        Get
            Return CDate(Me("Konec"))
        End Get
        Set(value As Date)
            ' When MenimHodnotuPropertky returns False the column is left untouched; the same
            ' guard precedes each writable date property here.
            If Not MenimHodnotuPropertky("Konec", value) Then Exit Property
            Me("Konec") = value
        End Set
    End Property

  Public Property Zacatek As Date
        Get
            Return CDate(Me("Zacatek"))
        End Get
        Set(value As Date)
            If Not MenimHodnotuPropertky("Zacatek", value) Then Exit Property
            Me("Zacatek") = value
        End Set
    End Property

  Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

  <PopisParametru(102)>
  Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            ' Reads the Zmenil column directly as a 16-bit user ID for sys.colUzivatele.GetItem,
            ' with no Nothing check.
            Return sys.colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

  Public Property Zruseno As Date?
        Get
            Dim result = Me("Zruseno")
            If result Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(result, Date?)
            End If
        End Get
        Set(value As Date?)
            ' The guard runs before the null test, so clearing the cancellation date passes
            ' through MenimHodnotuPropertky like any other change; Nothing is then stored as
            ' Nothing, not DBNull.Value.
            If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property
            If value Is Nothing Then
                Me("Zruseno") = Nothing
            Else
                Me("Zruseno") = value
            End If
        End Set
    End Property

  ''' <summary>
  ''' Returns the property names that correspond to a column. The three foreign-key columns map to
  ''' the object properties built from them, and every other column keeps its own name, which
  ''' matches the scalar properties above.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

    Select Case ColumnName
      Case "IDPokoje"
        Return {"Pokoj"}
      Case "IDTypyAtributu"
        Return {"TypAtributu"}
      Case "IDUzivateleZrusil"
        Return {"UzivatelZrusil"}
      Case Else
        Return {ColumnName}
    End Select
  End Function

End Class

Public Class vcolAtributyPokoju
    Inherits ViewBasedCollection(Of clsAtributPokoje, Integer)

    Public Sub New(ByVal RowFilter As String, ByVal Sort As String)
        MyBase.New(RowFilter, Sort)
    End Sub
End Class

Public Class colAtributyPokoju : Inherits TableBasedCollection(Of clsAtributPokoje, Integer)

  Public Shared Function DejAtributyPokoje(Pokoj As clsPokoj) As vcolAtributyPokoju
    ' A Nothing room yields Nothing, not an empty view. This view keeps cancelled attributes and
    ' sorts by ID.
    If Pokoj Is Nothing Then Return Nothing
    Dim ret As New vcolAtributyPokoju("IDPokoje=" & clsSQLDatabase.NotNull(Pokoj.ID), "ID")
    Return ret
  End Function

  Public Shared Function DejAtributyIDPokoje(IDPokoj As Integer) As vcolAtributyPokoju
    ' Uses the same room filter as DejAtributyPokoje plus Zruseno IS NULL, so only attributes
    ' without a cancellation date are listed.
    Dim ret As New vcolAtributyPokoju("IDPokoje=" & clsSQLDatabase.NotNull(IDPokoj) & " AND Zruseno IS NULL", "ID")
    Return ret
  End Function

  Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
