' Represents one read-only entry from the UlohyLogy table on the System connection, exposing its
' message and audit columns. Its shared collection starts empty because the initial query stays
' TOP 0, and rows are loaded on demand. Hlavicka and Paticka are plain fields outside the row that
' raise PropertyChanged when set. SaveMe is blocked at compile time, so new entries go through
' clsUlohaProvedena.VlozZaznam instead.
Imports cz.solrovan.common

Public Class clsUlohaLogy : Inherits DataRowBasedObject

    Private mHlavicka As String
    Private mPaticka As String

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' This keeps the initial load empty, so no log rows are read until they are asked for.
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UlohyLogy WHERE 1=1"
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

    Property Hlavicka() As String
        Get
            Return mHlavicka
        End Get
        Set(ByVal value As String)
            ' The value is held only in this object, not in the table row.
            mHlavicka = value
            OnPropertyChanged(NameOf(Hlavicka))
        End Set
    End Property

    Property Paticka As String
        Get
            Return mPaticka
        End Get
        Set(value As String)
            mPaticka = value
            OnPropertyChanged(NameOf(Paticka))
        End Set
    End Property

    ''' <summary>
    ''' With the error flag set, any call to SaveMe fails to compile, and the empty body stores
    ''' nothing.
    ''' </summary>
    <Obsolete("záznam nelze editovat, pro vložení nového záznamu do logu použij clsUlohaProvedena.VlozZaznam", True)> _
    Public Overrides Sub SaveMe()
    End Sub

    Protected Overrides Function GetLoadParams() As LoadParams
        GetLoadParams = New LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM UlohyLogy WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UlohyLogy"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "System"
            .TableName = "UlohyLogy"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colUlohyLogy"
        End With
        UpravLoadParams(GetLoadParams)
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Log keys are Integer, unlike the Short keys used for tasks and users.
    ''' </summary>
    Public ReadOnly Property ID() As Integer
        Get
            Return Me("ID")
        End Get
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The stored user key is converted to Short and resolved in the shared clsUzivatel
            ' collection.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    Public ReadOnly Property Zprava() As String
        Get
            Return Me("Zprava")
        End Get
    End Property

End Class
