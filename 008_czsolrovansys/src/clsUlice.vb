''' <summary>
''' Represents one street as a row of the Ulice table, with an optional code and a name capped at 50
''' characters, linked to a city part through IDCastiObce. GetLoadParams sets up the table and its
''' audit columns. The setters change the row, and TranslateColumnNameToProperty maps the
''' foreign-key column to the CastObce property. colUlice.DejUlice queries the System database for
''' the streets of one city part and wraps the resulting DataTable.
''' </summary>
Public Class clsUlice
    Inherits common.DataRowBasedObject

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' The street name is used as the text shown for this item.
            Return Nazev
        End Get
    End Property

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LP As New common.DataRowBasedObject.LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM Ulice WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Ulice"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "Ulice"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colUlice"
        UpravLoadParams(LP)
        Return LP
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property CastObce() As clsCastObce
        Get
            ' A missing IDCastiObce gives Nothing. Setting Nothing stores DBNull. Unlike Kod and
            ' Nazev, this setter writes the column without calling MenimHodnotuPropertky.
            If Me("IDCastiObce") Is Nothing Then
                Return Nothing
            Else
                Return common.TableBasedCollection(Of clsCastObce, Integer).GetItem(CInt(Me("IDCastiObce")))
            End If
        End Get
        Set(ByVal value As clsCastObce)
            If value Is Nothing Then
                Me("IDCastiObce") = DBNull.Value
            Else
                Me("IDCastiObce") = value.ID
            End If
        End Set
    End Property

    Public Property Kod() As Integer?
        Get
            Return CType(Me("Kod"), Integer?)
        End Get
        Set(ByVal value As Integer?)
            ' Kod may be null; the value is written only when MenimHodnotuPropertky accepts the
            ' change.
            If MenimHodnotuPropertky("Kod", value) Then
                Me("Kod") = value
            End If
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return CStr(Me("Nazev"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("Nazev", value) Then
                ' Names are cut to 50 characters, the same limit DelkyRetezcu.Nazev reports.
                If value IsNot Nothing Then value = Left(value, 50)
                Me("Nazev") = value
            End If
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <common.PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return common.TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Changes to IDCastiObce are reported as changes to CastObce; every other column keeps its own
    ''' name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDCastiObce"
                Return New String() {"CastObce"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' The maximum name length, shared by all streets through mDelky.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Nazev() As Integer
            Get
                Return 50
            End Get
        End Property
    End Class

End Class

Public Class colUlice
    Inherits common.TableBasedCollection(Of clsUlice, Integer)

    ''' <summary>
    ''' Fetches full rows of the streets for one city part and wraps the table. CastObce must not be
    ''' Nothing, since its ID is read to build the query.
    ''' </summary>
    Public Shared Function DejUlice(ByVal CastObce As clsCastObce) As colUlice
        Return New colUlice(common.clsSQLDatabase.GetDatabase("System").SQL("SELECT * FROM Ulice WHERE IDCastiObce=" & common.clsSQLDatabase.NotNull(CastObce.ID)))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
