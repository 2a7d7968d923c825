' Represents one row of PohledavkyNeuhrazene, the unpaid state of a receivable: remaining debt,
' amount paid, due date and whether it is due. It shares its Guid ID with clsPohledavka, so this
' Pohledavka and clsPohledavka.PohledavkaNeuhrazena find each other through that single key. Rows
' load on demand into the shared colPohledavkyNeuhrazene according to GetLoadParams, and
' clsPohledavka.Uhrady listens to this object's PropertyChanged.
Imports cz.solrovan.common
Imports System.Data.SqlTypes
Public Class clsPohledavkaNeuhrazena
    Inherits DataRowBasedObject
#Region "Propertky"
    Public ReadOnly Property Pohledavka As clsPohledavka
        Get
            ' Me("ID") uses the default Item indexer. When it gives Nothing there is no receivable
            ' to find; otherwise the ID property is the key into colPohledavky.
            If Me("ID") Is Nothing Then
                Return Nothing
            End If
            Return colPohledavky.GetItem(Me.ID)
        End Get
    End Property

    Public ReadOnly Property Dluh As Decimal
        Get
            Return Me.Item("Dluh")
        End Get
    End Property

    Public ReadOnly Property ID As Guid
        Get
            Return CType(Me.Item("ID"), Guid)
        End Get
    End Property

    Public ReadOnly Property Klient As clsKlient
        Get
            If Item("IDKlienti") Is Nothing Then
                Return Nothing
            End If
            Return colKlienti.GetItem(Me.Item("IDKlienti"))
        End Get
    End Property

    Public ReadOnly Property JeSplatna As Boolean?
        Get
            Return CType(Me.Item("JeSplatna"), Boolean?)
        End Get
    End Property
    Public ReadOnly Property Splatnost As Date
        Get
            Return Me.Item("Splatnost")
        End Get
    End Property
    ''' <summary>
    ''' This is an amount, unlike clsPohledavka.Uhrazeno, which is a nullable date.
    ''' </summary>
    Public ReadOnly Property Uhrazeno As Decimal
        Get
            Return Me.Item("Uhrazeno")
        End Get
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me.Item("Zmeneno")
        End Get
    End Property
    Public ReadOnly Property ZmenenoProPohled As Date?
        Get
            Return CType(Me.Item("ZmenenoProPohled"), Date?)
        End Get
    End Property
    <PopisParametru(102)> Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property
#End Region
#Region "Kolekce"
    ''' <summary>
    ''' The settings match those of clsPohledavka apart from the table and collection names, so both
    ''' use the same load type and the System connection.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As LoadParams
        Dim parametry As LoadParams
        parametry.LoadCommandForAllMembers = "SELECT * FROM PohledavkyNeuhrazene WHERE 1=1"
        parametry.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PohledavkyNeuhrazene"
        parametry.PrimaryKeyNameForQuery = "ID"
        parametry.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        parametry.ConnectionName = "System"
        parametry.TableName = "PohledavkyNeuhrazene"
        parametry.HasValue = True
        parametry.HasColumnZmenil = True
        parametry.HasColumnZmeneno = True
        parametry.CollectionName = "colPohledavkyNeuhrazene"
        UpravLoadParams(parametry)
        Return parametry
    End Function
#End Region
#Region "Metody"
    ''' <summary>
    ''' Only IDKlienti is mapped, to Klient. ID stays as ID, even though Pohledavka is derived from
    ''' it.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKlienti"
                Return {"Klient"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

#End Region
#Region "Vnitrni"
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub
#End Region

End Class
