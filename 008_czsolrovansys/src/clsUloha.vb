' Represents one task row from the Ulohy table on the System connection: a name, a cancel flag and
' audit columns read through the indexer, plus members kept only in memory. GetLoadParams builds
' the table settings and then passes them through UpravLoadParams. The initial-load command set
' there replaces the TOP 0 one, so the shared collection starts with every row whose Zruseno is 0.
' Instances are meant to come from the collection's GetItem, not from the constructor.
Imports cz.solrovan.common

Public Class clsUloha : Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        ' GetLoadParams calls this method last, so these two values override the defaults it has
        ' just set.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = _
            "SELECT * FROM Ulohy " & _
            "WHERE Zruseno=0 "
    End Sub
    ''' <summary>
    ''' Delegát uloey, která bude spuštěna v rámci clsUlohaProvedena v události ProvadimUlohu
    ''' </summary>
    Public Property Delegat As Action(Of clsUlohaProvedena)

    ''' <summary>
    ''' Příznak, že je úloha uživatelsky nedostupná
    ''' </summary>
    Public Property Skryta As Boolean

    ''' <summary>
    ''' A Static local inside an instance property is kept per object, so each task builds its
    ''' collection of runs once, on first read, bound to this task.
    ''' </summary>
    Public ReadOnly Property UlohyProvedene As vcolUlohyProvedene
        Get
            Static mUlohyProvedene As New vcolUlohyProvedene(Me)
            Return mUlohyProvedene
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP As String
        Get
            Return Nazev
        End Get
    End Property

    <PopisParametru(720)> _
    Public ReadOnly Property PrehledUloh() As clsPrehled
        Get
            ' Every task returns the same item, looked up by the fixed key -24 in the shared
            ' clsPrehled collection.
            Return TableBasedCollection(Of clsPrehled, Short).GetItem(-24)
        End Get
    End Property

#Region "Metainformace pro nastavení omezení polí"

    ''' <summary>
    ''' A single shared instance serves every task, since its values are constants.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' Funkce vracející metainformace o omezeních délek jednotlivých polí
    ''' </summary>
    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property
    End Class
#End Region

    Protected Overrides Function GetLoadParams() As LoadParams
        GetLoadParams = New LoadParams
        With GetLoadParams
            .LoadCommandForAllMembers = "SELECT * FROM Ulohy WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Ulohy"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .ConnectionName = "System"
            .TableName = "Ulohy"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colUlohy"
        End With
        ' This runs after the defaults so the override can replace them; here it swaps the empty
        ' TOP 0 initial load for all rows that are not cancelled.
        UpravLoadParams(GetLoadParams)
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property ID() As Short
        Get
            Return Me("ID")
        End Get
    End Property
    Public Property Nazev() As String
        Get
            Return Me("Nazev")
        End Get
        Set(ByVal value As String)
            ' When MenimHodnotuPropertky returns False, the row is left untouched.
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property
            ' Truncating keeps the stored name within the 50 characters that MaximalniDelka.Nazev
            ' reports; a 60-character name is saved as its first 50, and Nothing passes through
            ' unchanged.
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Nazev") = value
        End Set
    End Property
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' The Zmenil column holds a user key, which is converted to Short and resolved through
            ' the shared clsUzivatel collection.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property
    Public Property Zruseno() As Boolean
        Get
            Return Me("Zruseno")
        End Get
        Set(ByVal value As Boolean)
            If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property
            Me("Zruseno") = value
        End Set
    End Property

End Class
