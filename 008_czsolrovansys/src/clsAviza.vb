' Wraps one row of the Aviza table as a clsAvizo and exposes its columns as typed properties, with
' foreign keys resolved to the linked order, documents and user through the shared
' TableBasedCollection lookups. GetLoadParams describes how the table is loaded and saved, and
' calls UpravLoadParams last so the class-specific settings win. Rozdel and StornujMe hand their
' work to SystemDB and act only on rows that are no longer new. colAviza wraps DataTables returned
' by SystemDB queries into typed collections.
Imports cz.solrovan.common

Public Class clsAvizo
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs at the end of GetLoadParams, so anything set here overrides it; here it sets the same
    ''' load type GetLoadParams already chose.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        End With
    End Sub

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' Reads Objednavka once into a local so the lookup is not repeated; an avizo without
            ' an order displays as an empty string, otherwise as the order's Cislo.
            Dim Obj As clsObjednavka = Objednavka
            If Obj Is Nothing Then Return String.Empty
            Return Obj.Cislo
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a new avizo, which has no stored row yet; otherwise passes this avizo
    ''' and Castka to SystemDB.RozdelAvizo and returns the clsAvizo it gives back.
    ''' </summary>
    Public Function Rozdel(ByVal Castka As Decimal) As clsAvizo
        If IsNew Then Return Nothing

        Return SystemDB.RozdelAvizo(Me, Castka)
    End Function

    ''' <summary>
    ''' Does nothing for a new avizo; otherwise all of the work is done by SystemDB.StornujAvizo.
    ''' </summary>
    Public Sub StornujMe()
        If IsNew Then Exit Sub

        SystemDB.StornujAvizo(Me)
    End Sub

    Protected Overrides Function GetLoadParams() As LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Aviza WHERE 1=1"
            ' The initial load returns only the column layout (TOP 0), while WHERE 1=1 in the full
            ' command leaves it open to further AND conditions.
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Aviza"
            .PrimaryKeyNameForQuery = "ID"

            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "System"
            .TableName = "Aviza"

            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True

            .CollectionName = "colAviza"
            UpravLoadParams(GetLoadParams)

        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public Property Castka As Decimal
        Get
            Return CDec(Me("Castka"))
        End Get
        Set(ByVal value As Decimal)
            ' The column is written only when MenimHodnotuPropertky returns True for the new
            ' value; otherwise the row is left as it was.
            If MenimHodnotuPropertky("Castka", value) Then Me("Castka") = value
        End Set
    End Property

    Public Property Datum As Date
        Get
            Return CDate(Me("Datum"))
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Datum", value) Then Me("Datum") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property DokladKonecny As clsDoklad
        Get
            ' A set document is stored as its ID and resolved again here through the shared
            ' clsDoklad collection, e.g. a stored 42 gives GetItem(42); assigning Nothing writes
            ' DBNull.Value.
            If Me("IDDokladyKonecny") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsDoklad, Integer).GetItem(CInt(Me("IDDokladyKonecny")))
        End Get
        Set(ByVal value As clsDoklad)
            If value Is Nothing Then
                Me("IDDokladyKonecny") = DBNull.Value
            Else
                Me("IDDokladyKonecny") = value.ID
            End If
        End Set
    End Property

    Public Property DokladNaPlatbu As clsDoklad
        Get
            If Me("IDDokladyNaPlatbu") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsDoklad, Integer).GetItem(CInt(Me("IDDokladyNaPlatbu")))
        End Get
        Set(ByVal value As clsDoklad)
            If value Is Nothing Then
                Me("IDDokladyNaPlatbu") = DBNull.Value
            Else
                Me("IDDokladyNaPlatbu") = value.ID
            End If
        End Set
    End Property

    Public Property Objednavka As clsObjednavka
        Get
            If Me("IDObjednavky") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsObjednavka, Integer).GetItem(CInt(Me("IDObjednavky")))
        End Get
        Set(ByVal value As clsObjednavka)
            If value Is Nothing Then
                Me("IDObjednavky") = DBNull.Value
            Else
                Me("IDObjednavky") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelVlozil As clsUzivatel
        Get
            If Me("IDUzivateleVlozil") Is Nothing Then Return Nothing
            ' User keys are Short, so the column goes through CShort before the lookup, unlike the
            ' Integer keys of documents and orders.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleVlozil")))
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleVlozil") = DBNull.Value
            Else
                Me("IDUzivateleVlozil") = value.ID
            End If
        End Set
    End Property

    Public Property Vlozeno As Date
        Get
            Return CDate(Me("Vlozeno"))
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Vlozeno", value) Then Me("Vlozeno") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date?
        Get
            ' Handed back as a nullable Date without CDate, unlike Vlozeno and Datum.
            Return Me("Zmeneno")
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Maps each foreign key column to the property exposing the referenced object, e.g.
        ' IDObjednavky is reported as Objednavka; any other column keeps its own name.
        Select Case ColumnName
            Case "IDDokladyKonecny"
                Return {"DokladKonecny"}
            Case "IDDokladyNaPlatbu"
                Return {"DokladNaPlatbu"}
            Case "IDObjednavky"
                Return {"Objednavka"}
            Case "IDUzivateleVlozil"
                Return {"UzivatelVlozil"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

End Class

Public Class colAviza
    Inherits TableBasedCollection(Of clsAvizo, Integer)

    Public Shared Function DejAvizaDokladu(ByVal Doklad As clsDoklad) As colAviza
        ' Each factory wraps the DataTable from the matching SystemDB query in a new colAviza, so
        ' every call yields a separate collection.
        Return New colAviza(SystemDB.DejAvizaDokladu(Doklad))
    End Function

    Public Shared Function DejAviza(ByVal DatumDo As Date) As colAviza
        Return New colAviza(SystemDB.DejAviza(DatumDo))
    End Function

    Public Shared Function DejAviza(ByVal Objednavka As clsObjednavka) As colAviza
        Return New colAviza(SystemDB.DejAviza(Objednavka))
    End Function

    Public Shared Function DejNepouzitaAviza(ByVal Objednavka As clsObjednavka) As colAviza
        Return New colAviza(SystemDB.DejNepouzitaAviza(Objednavka))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
