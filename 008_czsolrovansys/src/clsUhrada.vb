' Wraps one row of the Uhrady table as read-only properties, resolving linked records from their
' shared collections and building display text from them. Deletion goes through colUhrady, which
' removes the record in the database via SystemDB and then marks the matching shared row as
' deleted.
Imports cz.solrovan.common
Public Class clsUhrada
    Inherits DataRowBasedObject

    Public Overrides Function ToString() As String
        ' Joins the linked record's description, the amount with two decimals and the client name
        ' with " | "; e.g. an amount of 1234.5 appears as 1234.50.
        Return Pohledavka.PopisPohledavky.Popis & " | " & Castka.ToString("0.00") & " | " & Klient.CeleJmeno
    End Function
    Public Overrides ReadOnly Property ToStringP() As String
        Get
            Return ToString()
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP() As String
        Get
            ' Prefixes ToStringP with the text that Roos.GRS returns for key 3679 and ": ".
            Return Roos.GRS(3679, ": ") & ToStringP()
        End Get
    End Property

    Public ReadOnly Property Klient() As clsKlient
        Get
            ' Has no column of its own; the client is reached through Pohledavka, so it depends on
            ' that link resolving.
            Return Pohledavka.Klient
        End Get
    End Property
    Public Sub SmazMe()
        colUhrady.SmazUhradu(Me)
    End Sub

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim MyLoadParams As New DataRowBasedObject.LoadParams
        MyLoadParams.LoadCommandForAllMembers = "SELECT * FROM Uhrady WHERE 1=1"
        MyLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Uhrady"
        MyLoadParams.PrimaryKeyNameForQuery = "ID"
        ' Unlike UcetVypisy, rows here use the LargeOnDemandUpdateIfPossible load type.
        MyLoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        MyLoadParams.ConnectionName = "System"
        MyLoadParams.TableName = "Uhrady"
        MyLoadParams.HasValue = True
        MyLoadParams.HasColumnZmenil = True
        MyLoadParams.HasColumnZmeneno = True
        MyLoadParams.CollectionName = "colUhrady"
        UpravLoadParams(MyLoadParams)
        Return MyLoadParams
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub
    Public ReadOnly Property Castka() As Decimal
        Get
            Return Me("Castka")
        End Get
    End Property
    Public ReadOnly Property Datum() As Date
        Get
            Return Me("Datum")
        End Get
    End Property
    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property
    Public ReadOnly Property Pohledavka() As clsPohledavka
        Get
            If Me("IDPohledavky") Is Nothing Then Return Nothing
            ' Keyed by Guid, unlike the Short keys used for TypKonta and Zmenil.
            Return colPohledavky.GetItem(CType(Me("IDPohledavky"), Guid))
        End Get
    End Property
    Public ReadOnly Property TypKonta() As clsTypKonta
        Get
            If Me("IDTypyKont") Is Nothing Then Return Nothing
            Return colTypyKont.GetItem(CShort(Me("IDTypyKont")))
        End Get
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPohledavky" : Return {"Pohledavka"}
            Case "IDTypyKont" : Return {"TypKonta"}
            Case Else : Return {ColumnName}
        End Select
    End Function

End Class
Public Class colUhrady
    Inherits TableBasedCollection(Of clsUhrada, Integer)
    Public Shared Sub SmazUhradu(Uhrada As clsUhrada)
        SystemDB.SmazUhradu(Uhrada)
        ' The database delete runs first. Delete then marks the shared row as deleted rather than
        ' taking it out of the table, as colUcetVypisy.RemoveFromShared does.
        SharedDataTable.Rows.Find(Uhrada.ID).Delete()
    End Sub
    Public Sub New(Where As String)
        MyBase.New(Where)
    End Sub
    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
