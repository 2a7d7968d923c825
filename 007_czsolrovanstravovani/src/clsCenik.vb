' Provides the price-list record (table Ceniky) and the collection that holds all of them.
' GetLoadParams fills in the connection, table, key, collection name and queries, then passes them
' to UpravLoadParams, which replaces the load type and the initial query. Each property reads or
' writes one column of the object's row through Me(column), and the string setters cut values to
' the lengths that DelkyRetezcu reports. Validace rejects an empty abbreviation or name. colCeniky
' wraps the shared DataTable, sorted by Zkratka, in one instance that DejCeniky returns.
Imports cz.solrovan.common

Public Class clsCenik
    Inherits DataRowBasedObject

    ''' <summary>
    ''' The shared collection starts with the price lists not cancelled (Zruseno is null), ordered
    ''' by name. The timer then merges changed rows, and an unknown ID is loaded on its own.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Ceniky WHERE Zruseno IS NULL ORDER BY Nazev"
    End Sub


    ''' <summary>
    ''' A new, unsaved object has no name yet, so it shows the text Roos.GRS(4895) gives; once
    ''' saved, it shows Nazev.
    ''' </summary>
    Public Overrides ReadOnly Property ToStringP As String
        Get
            If Me.IsNew Then
                Return Roos.GRS(4895)
            Else
                Return Me.Nazev
            End If
        End Get
    End Property


    ''' <summary>
    ''' Returns error text for the named property; Nothing and "" fail the same way. For example,
    ''' Nazev = "" returns Roos.GRS(4160). Any other property, or a filled one, falls through to the
    ''' base check.
    ''' </summary>
    Protected Overrides Function Validace(ByVal PropertyName As String) As String
        Select Case PropertyName
            Case "Zkratka"
                If Me.Zkratka Is Nothing OrElse Me.Zkratka = "" Then
                    Return Roos.GRS(4161)
                End If
            Case "Nazev"
                If Me.Nazev Is Nothing OrElse Me.Nazev = "" Then
                    Return Roos.GRS(4160)
                End If
        End Select
        Return MyBase.Validace(PropertyName)
    End Function


    ''' <summary>
    ''' One instance shared by all price lists. Its numbers (6, 64, 256) must stay equal to the Left
    ''' limits in the Zkratka, Nazev and Poznamka setters.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams

        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Ceniky WHERE 1=1"
        ' TOP 0 brings back the columns but no rows. The UpravLoadParams call below replaces this
        ' query.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Ceniky"

        LoadParams.PrimaryKeyNameForQuery = "ID"

        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.ConnectionName = "Stravovani"
        LoadParams.TableName = "Ceniky"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colCeniky"
        ' Called last so the load type and the non-cancelled query replace the defaults above.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    ''' <summary>
    ''' Kept public and parameterless so the collection can create objects. The Obsolete mark steers
    ''' other callers to the collection's GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    <PopisParametru(1430)> _
    Public Property UzivatelZrusil() As sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                ' User objects are keyed by Int16, so the stored ID goes through CShort before the
                ' lookup.
                Return TableBasedCollection(Of sys.clsUzivatel, Int16).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                ' Assigning Nothing writes DBNull, which clears the column and marks the price
                ' list as having no cancelling user.
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Nazev() As String
        Get
            Return CStr(Me("Nazev"))
        End Get
        Set(value As String)
            ' When MenimHodnotuPropertky returns False, the setter leaves without clipping or
            ' writing, so the column keeps its value.
            If Not Me.MenimHodnotuPropertky("Nazev", value) Then Exit Property
            ' Left clips to the column length; a 70-character name is stored as its first 64
            ' characters. Nothing skips the clip and is written as is.
            If value IsNot Nothing Then value = Left(value, 64)
            Me("Nazev") = value
        End Set
    End Property

    Public Property Poznamka() As String
        Get
            Return CStr(Me("Poznamka"))
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Poznamka", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 256)
            Me("Poznamka") = value
        End Set
    End Property

    Public Property Zkratka() As String
        Get
            Return CStr(Me("Zkratka"))
        End Get
        Set(value As String)
            If Not Me.MenimHodnotuPropertky("Zkratka", value) Then Exit Property
            ' The abbreviation keeps at most 6 characters, so "ABCDEFGH" is stored as "ABCDEF".
            If value IsNot Nothing Then value = Left(value, 6)
            Me("Zkratka") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As DateTime
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As sys.clsUzivatel
        Get
            Return TableBasedCollection(Of sys.clsUzivatel, Int16).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Nullable(Of DateTime)
        Get
            Return DirectCast(Me("Zruseno"), Nullable(Of DateTime))
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            If Not Me.MenimHodnotuPropertky("Zruseno", value) Then Exit Property
            ' Boxing to Object lets the nullable go into the row indexer; a Nullable with no value
            ' boxes to Nothing.
            Me("Zruseno") = DirectCast(value, Object)
        End Set
    End Property


    ''' <summary>
    ''' Returns the property names that expose a column. IDUzivateleZrusil maps to UzivatelZrusil,
    ''' and every other column maps to a property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
        End Select
        Return New String() {ColumnName}
    End Function

    ''' <summary>
    ''' The constructor is Friend, so only this assembly creates the object; callers reach the
    ''' limits through MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 6
            End Get
        End Property
        Public ReadOnly Property Nazev() As Integer
            Get
                Return 64
            End Get
        End Property
        Public ReadOnly Property Poznamka() As Integer
            Get
                Return 256
            End Get
        End Property
    End Class

End Class


Public Class colCeniky
    Inherits TableBasedCollection(Of clsCenik, Integer)

    Private Shared ReadOnly mMyCollection As colCeniky
    Shared Sub New()
        ' The sort is set on the shared table's DefaultView before the single collection is built
        ' over that table.
        TableBasedCollection(Of clsCenik, Integer).SharedDataTable.DefaultView.Sort = "Zkratka"
        mMyCollection = New colCeniky(TableBasedCollection(Of clsCenik, Integer).SharedDataTable)
    End Sub


    ''' <summary>
    ''' Every call returns the same shared instance made in the Shared constructor.
    ''' </summary>
    Public Shared Function DejCeniky() As colCeniky
        Return mMyCollection
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
