' Maps one row of the LOCPlatby table on the Local connection to a payment object and supplies its
' Guid-keyed collection. The properties read and write columns through the base class's default
' indexer. Client and card IDs are resolved to objects from their shared Integer-keyed
' collections. The payment method is stored as a single character and turned into the
' ZpusobyPlatby enum. ZpusobyPlatbyPopis looks that enum up in the description list from
' colZpusobyPlatby, and TranslateColumnNameToProperty reports a change of the method column under
' both the enum and its description.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsLOCPlatba
    Inherits DataRowBasedObject

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim loadParams As New LoadParams
        With loadParams
            ' WHERE 1=1 matches every row; TOP 0 below returns the column layout with no rows.
            .LoadCommandForAllMembers = "SELECT * FROM LOCPlatby WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCPlatby"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
            .ConnectionName = "Local"
            .TableName = "LOCPlatby"
            .HasValue = True
            ' This table has no Zmenil or Zmeneno columns, so both flags are off.
            .HasColumnZmenil = False
            .HasColumnZmeneno = False
            .CollectionName = "colLOCPlatby"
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

    Public ReadOnly Property ID As Guid
        Get
            Return DirectCast(Me("ID"), Guid)
        End Get
    End Property

    Public Property LOCKlient As clsLOCKlient
        Get
            ' Nothing from the indexer means no client; otherwise the Integer key is looked up in
            ' the shared clsLOCKlient collection, and the setter writes DBNull.Value to clear it.
            If Me("IDLOCKlienti") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsLOCKlient, Integer).GetItem(CInt(Me("IDLOCKlienti")))
            End If
        End Get
        Set(ByVal value As clsLOCKlient)
            If value Is Nothing Then
                Me("IDLOCKlienti") = DBNull.Value
            Else
                Me("IDLOCKlienti") = value.ID
            End If
        End Set
    End Property

    Public Property TypyKontID As Short?
        Get
            Return DirectCast(Me("TypyKontID"), Short?)
        End Get
        Set(ByVal value As Short?)
            Me("TypyKontID") = value
        End Set
    End Property

    Public Property LOCKarta As clsLOCKarta
        Get
            If Me("IDLOCKarty") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsLOCKarta, Integer).GetItem(CInt(Me("IDLOCKarty")))
            End If
        End Get
        Set(ByVal value As clsLOCKarta)
            If value Is Nothing Then
                Me("IDLOCKarty") = DBNull.Value
            Else
                Me("IDLOCKarty") = value.ID
            End If
        End Set
    End Property

    Public Property TypSluzby As String
        Get
            Return CStr(Me("TypSluzby"))
        End Get
        Set(ByVal value As String)
            ' These string setters write without a MenimHodnotuPropertky check; values are cut to
            ' 3, 5 and 50 characters to match DelkyRetezcu.
            If value IsNot Nothing Then value = Left(value, 3)
            Me("TypSluzby") = value
        End Set
    End Property

    Public Property Zkratka As String
        Get
            Return CStr(Me("Zkratka"))
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then value = Left(value, 5)
            Me("Zkratka") = value
        End Set
    End Property

    Public Property Popis As String
        Get
            Return CStr(Me("Popis"))
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Popis") = value
        End Set
    End Property

    Public Property Castka As Decimal
        Get
            Return CDec(Me("Castka"))
        End Get
        Set(ByVal value As Decimal)
            Me("Castka") = value
        End Set
    End Property
    ''' <summary>
    ''' This is a shared read-only list of payment-method descriptions, which ZpusobyPlatbyPopis
    ''' searches.
    ''' </summary>
    Public ReadOnly Property kZpusobyPlatby As System.Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of ZpusobyPlatby))
        Get
            Return colZpusobyPlatby.DejKolekci
        End Get
    End Property

    Public ReadOnly Property ZpusobyPlatbyPopis As String
        Get
            ' SingleOrDefault yields Nothing when no entry has this ID, and the property then
            ' returns an empty string; two entries with the same ID would make it throw.
            Dim novaPole As clsPopisEnumu(Of ZpusobyPlatby) = Me.kZpusobyPlatby.SingleOrDefault(Function(f) f.ID = Me.IDkZpusobyPlatby)
            If novaPole IsNot Nothing Then Return novaPole.Popis
            Return ""
        End Get
    End Property

    Public Property IDkZpusobyPlatby As ZpusobyPlatby
        Get
            ' The column holds one character: Asc gives its code, CByte narrows the code to a byte
            ' and CType makes the enum, so a stored Chr(65) reads back as 65; a code above 255
            ' makes CByte throw an OverflowException.
            Return CType(CByte(Asc(Me("IDkZpusobyPlatby"))), ZpusobyPlatby)
        End Get
        Set(ByVal value As ZpusobyPlatby)
            ' Chr turns the enum's numeric value into the single character that the getter decodes
            ' again.
            Me("IDkZpusobyPlatby") = Chr(value)
        End Set
    End Property

    Public Property KartaRucne As Boolean?
        Get
            Return DirectCast(Me("KartaRucne"), Boolean?)
        End Get
        Set(ByVal value As Boolean?)
            Me("KartaRucne") = value
        End Set
    End Property

    Public Property Vlozeno As Date
        Get
            Return CDate(Me("Vlozeno"))
        End Get
        Set(ByVal value As Date)
            Me("Vlozeno") = value
        End Set
    End Property

    Public Property Uhrazeno As Date
        Get
            Return CDate(Me("Uhrazeno"))
        End Get
        Set(ByVal value As Date)
            Me("Uhrazeno") = value
        End Set
    End Property

    Public Property JePreneseno As Boolean
        Get
            Return CBool(Me("JePreneseno"))
        End Get
        Set(ByVal value As Boolean)
            Me("JePreneseno") = value
        End Set
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCKlienti" : Return New String() {NameOf(LOCKlient)}
            Case "IDLOCKarty" : Return New String() {NameOf(LOCKarta)}
            ' Both names are returned because ZpusobyPlatbyPopis is derived from this column and
            ' changes with it.
            Case "IDkZpusobyPlatby" : Return {NameOf(IDkZpusobyPlatby), NameOf(ZpusobyPlatbyPopis)}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property TypSluzby As Integer = 3
        Public ReadOnly Property Zkratka As Integer = 5
        Public ReadOnly Property Popis As Integer = 50
        ''' <summary>
        ''' The length of one character matches the Chr encoding of IDkZpusobyPlatby.
        ''' </summary>
        Public ReadOnly Property IDkZpusobyPlatby As Integer = 1
    End Class
    Private Shared ReadOnly mDelky As New DelkyRetezcu
End Class

Public Class colLOCPlatby
    Inherits TableBasedCollection(Of clsLOCPlatba, Guid)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
