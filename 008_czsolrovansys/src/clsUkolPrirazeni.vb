''' <summary>
''' Links one task to one user as a row of the UkolyPrirazeni table. Ukol and Uzivatel turn the
''' stored IDs into objects from the shared collections, and TranslateColumnNameToProperty reports
''' column changes under those property names. colUkolyPrirazeni selects the assignments of one
''' task. clsUkol reads it to list the assigned users.
''' </summary>
Public Class clsUkolPrirazeni
    Inherits common.DataRowBasedObject

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LP As New common.DataRowBasedObject.LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM UkolyPrirazeni WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UkolyPrirazeni"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "UkolyPrirazeni"
        LP.HasValue = True
        ' The table has no Zmenil or Zmeneno columns, so this class has no audit properties,
        ' unlike clsUkol.
        LP.HasColumnZmenil = False
        LP.HasColumnZmeneno = False
        LP.CollectionName = "colUkolyPrirazeni"
        UpravLoadParams(LP)
        Return LP
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property Ukol() As clsUkol
        Get
            ' A missing task ID gives Nothing; otherwise the task is looked up by Integer key in
            ' the shared task collection.
            If Me("IDUkoly") Is Nothing Then
                Return Nothing
            Else
                Return common.TableBasedCollection(Of clsUkol, Integer).GetItem(CInt(Me("IDUkoly")))
            End If
        End Get
    End Property

    Public ReadOnly Property Uzivatel() As clsUzivatel
        Get
            ' Users are keyed by Short, so the stored ID is converted with CShort before the
            ' lookup.
            If Me("IDUzivatele") Is Nothing Then
                Return Nothing
            Else
                Return common.TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivatele")))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Changes to the foreign-key columns are reported as changes to the matching object
    ''' properties.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUkoly"
                Return New String() {"Ukol"}
            Case "IDUzivatele"
                Return New String() {"Uzivatel"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class

Public Class colUkolyPrirazeni
    Inherits common.TableBasedCollection(Of clsUkolPrirazeni, Integer)

    Public Sub New(ByVal Ukol As clsUkol)
        ' Selects only the ID of each assignment row for the given task, whose ID is passed
        ' through NotNull into the query.
        MyBase.New("SELECT ID FROM UkolyPrirazeni WHERE IDUkoly=" & common.clsSQLDatabase.NotNull(Ukol.ID))
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
