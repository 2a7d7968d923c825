' Maps one row of the KlicovaSlova table on the Stravovani connection to an object and supplies
' the Short-keyed collection that holds those objects. GetLoadParams gives the base class its
' queries, connection, key and table. The properties read and write columns through the base
' class's default indexer, and user IDs are resolved to clsUzivatel items from their shared
' collection. DelkyRetezcu publishes the same length limits that the string setters enforce.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsKlicoveSlovo
    Inherits DataRowBasedObject

    ''' <summary>
    ''' A new settings object is built on each call, and UpravLoadParams receives it last, so it
    ''' sees every value set above and may adjust them.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim loadParams As New LoadParams
        With loadParams
            ' WHERE 1=1 matches every row and lets further AND conditions be appended; TOP 0 on
            ' the next line yields the column layout with no rows.
            .LoadCommandForAllMembers = "SELECT * FROM KlicovaSlova WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM KlicovaSlova"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Stravovani"
            .TableName = "KlicovaSlova"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colKlicovaSlova"
        End With
        UpravLoadParams(loadParams)
        Return loadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Int16
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil As clsUzivatel
        Get
            ' An empty column gives Nothing; otherwise the Int16 key is looked up in the shared
            ' clsUzivatel collection.
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                ' Clearing the user stores DBNull.Value, so the column is written as SQL NULL.
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Poznamka As String
        Get
            Return CStr(Me("Poznamka"))
        End Get
        Set(ByVal value As String)
            ' When MenimHodnotuPropertky returns False, the setter leaves the column untouched;
            ' the check receives the value before truncation, and a 300-character note is then cut
            ' to its first 256.
            If Not Me.MenimHodnotuPropertky("Poznamka", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 256)
            Me("Poznamka") = value
        End Set
    End Property

    Public Property Slovo As String
        Get
            Return CStr(Me("Slovo"))
        End Get
        Set(ByVal value As String)
            If Not Me.MenimHodnotuPropertky("Slovo", value) Then Exit Property
            ' The cap of 32 equals DelkyRetezcu.Slovo, so a 40-character word keeps its first 32
            ' characters.
            If value IsNot Nothing Then value = Left(value, 32)
            Me("Slovo") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Int16).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            Return DirectCast(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            If Not Me.MenimHodnotuPropertky("Zruseno", value) Then Exit Property
            Me("Zruseno") = value
        End Set
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleZrusil" : Return New String() {NameOf(UzivatelZrusil)}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' The Friend constructor stops other assemblies from creating it, and MaximalniDelka returns
    ''' the single shared mDelky instance; keep these numbers equal to the Left limits in the
    ''' setters.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property Slovo As Integer = 32
        Public ReadOnly Property Poznamka As Integer = 256
    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu
End Class

Public Class colKlicovaSlova
    Inherits TableBasedCollection(Of clsKlicoveSlovo, Short)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
