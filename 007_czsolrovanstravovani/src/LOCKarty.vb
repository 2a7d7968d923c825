' Wraps rows of the LOCKarty table as card objects and keeps them in a shared DataTable, sorted by
' ID, behind the colLOCKarty collection. clsLOCKarta sets out through GetLoadParams how the table
' is loaded. It exposes the row's columns as read-only properties and resolves its client and
' company through their own shared collections. colLOCKarty looks up a card by chip or card number
' in the shared table first. On a miss it asks StravovaniDB, merges the returned rows into the
' shared table with UpdateSharedTable, and then returns the item through GetItem.
Imports System.Data.SqlClient
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsLOCKarta
    Inherits DataRowBasedObject


    ''' <summary>
    ''' GetLoadParams calls this last, so these values win. The load type is unchanged, but the
    ''' initial load becomes a full read of LOCKarty instead of the empty TOP 0 query.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCKarty"
    End Sub

    'nemá a nepoužívá se textový osamocený název

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' Instance property over one shared DelkyRetezcu, so every card hands out the same object.
    ''' </summary>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' Maximum string lengths for card fields: 20 for the card number and 70 for the chip number.
    ''' The Friend constructor keeps instance creation inside this assembly.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property CisloKarty() As Integer
            Get
                Return 20
            End Get
        End Property

        Public ReadOnly Property CisloCipu() As Integer
            Get
                Return 70
            End Get
        End Property
    End Class

    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        ' With GetLoadParams works on the function's own return variable, so the block fills the
        ' value that is returned. UpravLoadParams takes it ByRef, so its changes stay in it.
        With GetLoadParams

            .LoadCommandForAllMembers = "SELECT * FROM LOCKarty WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCKarty"
            .PrimaryKeyNameForQuery = "ID"

            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

            'pokud je objekt ve sdílené kolekci s hodnotou null, testuje se před vyvoláním metody .Load
            .ConnectionName = "Local"
            .TableName = "LOCKarty"
            .HasValue = True
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCKarty"
            UpravLoadParams(GetLoadParams)

        End With
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()
    End Sub

    '####################################
    '  Vlastní metody a vlastnosti třídy

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the IDLOCKlienti column yields Nothing; otherwise looks up the client
    ''' by ID in colLOCKlienti.
    ''' </summary>
    Public ReadOnly Property LOCKlient() As clsLOCKlient
        Get
            If Me("IDLOCKlienti") Is Nothing Then Return Nothing
            Return colLOCKlienti.GetItem(CInt(Me("IDLOCKlienti")))
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as LOCKlient, resolved against colFirmy.
    ''' </summary>
    Public ReadOnly Property Firma() As clsFirma
        Get
            If Me("IDFirmy") Is Nothing Then Return Nothing
            Return colFirmy.GetItem(CInt(Me("IDFirmy")))
        End Get
    End Property

    Public ReadOnly Property CisloKarty As String
        Get
            Return CStr(Me("CisloKarty"))
        End Get
    End Property

    Public ReadOnly Property CisloCipu As String
        Get
            Return CStr(Me("CisloCipu"))
        End Get
    End Property

    Public ReadOnly Property JePlatna As Boolean
        Get
            Return CBool(Me("JePlatna"))
        End Get
    End Property

    ''' <summary>
    ''' Maps a foreign key column to the property that exposes it, for example IDFirmy to Firma. Any
    ''' other column name comes back as a one-element array holding itself.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCKlienti"
                Return {"LOCKlient"}
            Case "IDFirmy"
                Return {"Firma"}
            Case Else
                Return {ColumnName}
        End Select
    End Function
End Class

Public Class colLOCKarty
    Inherits TableBasedCollection(Of clsLOCKarta, Integer)

    ''' <summary>
    ''' Single collection over SharedDataTable, returned by DejKarty.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colLOCKarty(SharedDataTable)

    ''' <summary>
    ''' VB runs the mMyCollection initializer before this body, so the sort by ID is set after the
    ''' shared collection already exists.
    ''' </summary>
    Shared Sub New()
        SharedDataTable.DefaultView.Sort = "ID"
    End Sub

    Public Shared Function DejKarty() As colLOCKarty
        Return mMyCollection
    End Function

    Public Shared Function DejKartuDleCislaCipu(CisloCipu As String) As clsLOCKarta

        ' Searches only the rows already in the shared table. If several rows share the chip
        ' number, the first returned row is used.
        Dim Rada() As DataRow = SharedDataTable.Select(
            "CisloCipu=" & clsSQLDatabase.NotNullFiltr(CisloCipu))

        If Rada.Length > 0 Then Return GetItem(CInt(Rada(0)("ID")))

        ' On a cache miss the database is asked, and any rows found are merged into the shared
        ' table with UpdateSharedTable before GetItem resolves the ID.
        Dim DT As DataTable = StravovaniDB.DejKartuPodleCislaCipu(CisloCipu)

        If DT.Rows.Count > 0 Then
            'nová karta je vzata z databáze
            UpdateSharedTable(DT)
            Return GetItem(CInt(DT.Rows(0)("ID")))
        End If
        ' Reached when neither the shared table nor the database has the chip number.
        Return Nothing
    End Function

    ''' <summary>
    ''' Goes straight to the database; the shared table is not consulted.
    ''' </summary>
    Public Shared Function JeKartaPrirazenaKObjednavce(IDKarty As Integer) As Boolean
        Return StravovaniDB.JeKartaPrirazenaKObjednavce(IDKarty)
    End Function

    Public Shared Function DejKartuDleCislaKarty(CisloKarty As String) As clsLOCKarta

        ' Spaces are removed from the number for the cached search, so "1234 5678" is searched as
        ' "12345678". The database call below receives the number as given.
        Dim Rada() As DataRow = SharedDataTable.Select(
            " CisloKarty = " & clsSQLDatabase.NotNullFiltr(CisloKarty.Replace(" ", "")))

        If Rada.Length > 0 Then Return GetItem(CInt(Rada(0)("ID")))

        Dim DTKarta As DataTable = StravovaniDB.DejKartuPodleCislaKarty(CisloKarty)

        If DTKarta.Rows.Count > 0 Then
            UpdateSharedTable(DTKarta)
            ' A card is returned only when the database gives exactly one row. With two or more
            ' rows, they are still merged into the shared table, but the result is Nothing.
            If DTKarta.Rows.Count = 1 Then Return GetItem(CInt(DTKarta.Rows(0)("ID")))
        End If

        Return Nothing

    End Function

    Public Sub New(DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
