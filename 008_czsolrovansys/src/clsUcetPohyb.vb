' Wraps one row of the UcetPohyby table as a bank account movement: typed properties read and
' write the row's columns, and foreign-key columns are resolved to related objects through the
' shared collections. GetLoadParams builds the table, key and query settings, then hands them to
' UpravLoadParams, so the values set there are the ones that take effect. Text setters cut values
' to the lengths published by DelkyRetezcu, and the type columns are stored as single characters
' that map to enum values. SaveMe derives the credit/debit type from the amount before saving and
' then notifies the owning statement when that statement is a payment order.
Imports System.Collections.ObjectModel
Imports cz.solrovan.common

Public Class clsUcetPohyb

    Inherits DataRowBasedObject

    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' Needs UcetVypis and its UcetProvozovatele to be set. The amount format has a single
            ' literal space for grouping, so 1234.5 shows as 1 234 plus the culture's decimal
            ' separator and 50, while 1234567 shows as 1234 567 because the extra digits go to the
            ' leftmost placeholder.
            Return UcetVypis.UcetProvozovatele.Nazev & " | " & Castka.ToString("# ##0.00") & " " & clsParametr.Jadro.Mena.Hodnota & " | " & VarSymbol & " | " & Datum.ToShortDateString
        End Get
    End Property

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)

        ' The base settings are applied first, and the two assignments below then override them.
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ' Replaces the TOP 0 initial query set in GetLoadParams; both forms return the table's
        ' columns with no rows.
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM UcetPohyby WHERE 0=1"

    End Sub

    Public ReadOnly Property CeleCisloUctu As String
        Get
            ' Combines the dashed number with the bank code, e.g. CisloUctu 0000191234567890 and
            ' Banka 0800 give 000019-1234567890/0800.
            Return CisloUctuSPomlckou & "/" & Me.Banka
        End Get
    End Property

    Public ReadOnly Property CisloUctuSPomlckou As String
        Get
            ' Splits after the first six characters, so CisloUctu must have at least six
            ' characters or Substring throws; 0000191234567890 becomes 000019-1234567890.
            Return Me.CisloUctu.Substring(0, 6) & "-" & Me.CisloUctu.Substring(6)
        End Get
    End Property

    Public ReadOnly Property CisloUctuMultiCASH As String
        Get
            ' Same six-character split, with leading zeros removed from the first part and a space
            ' as the separator: 0000191234567890 becomes 19 1234567890. A first part made only of
            ' zeros becomes empty, leaving a leading space.
            Return Me.CisloUctu.Substring(0, 6).TrimStart("0"c) & " " & Me.CisloUctu.Substring(6)
        End Get
    End Property

    ''' <summary>
    ''' Publishes the column lengths that the setters below enforce with Left; the Friend
    ''' constructor keeps creation inside this assembly, and callers reach the one shared instance
    ''' through MaximalniDelka.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property CisloPohybu As Integer
            Get
                Return 10
            End Get
        End Property
        Public ReadOnly Property CisloUctu As Integer
            Get
                Return 16
            End Get
        End Property
        Public ReadOnly Property Banka As Integer
            Get
                Return 4
            End Get
        End Property
        Public ReadOnly Property IDkTypyPohybu As Integer
            Get
                ' One character, matching the single character that IDkTypyPohybu stores through
                ' Chr.
                Return 1
            End Get
        End Property
        Public ReadOnly Property VarSymbol As Integer
            Get
                Return 10
            End Get
        End Property
        Public ReadOnly Property SpecSymbol As Integer
            Get
                Return 10
            End Get
        End Property
        Public ReadOnly Property KonstSymbol As Integer
            Get
                Return 4
            End Get
        End Property
        Public ReadOnly Property JmenoKlienta As Integer
            Get
                Return 20
            End Get
        End Property
        Public ReadOnly Property IDTransakce As Integer
            Get
                Return 26
            End Get
        End Property
        Public ReadOnly Property Poznamka As Integer
            Get
                Return 240
            End Get
        End Property
        Public ReadOnly Property IDkTypyParovani As Integer
            Get
                Return 1
            End Get
        End Property
    End Class

    Public ReadOnly Property SmimEditovat As Boolean
        Get
            ' Both operands are always evaluated because And does not short-circuit. The result is
            ' True only for movements on a payment-order statement when the user holds the
            ' amount-change permission.
            Return Me.UcetVypis.IDkTypyVypisu = TypyVypisu.Prikaz And clsOpravneni.Banka.MenitCastkuVPrikazu
        End Get
    End Property

    Public Overrides Sub SaveMe()

        ' Derives the movement type from the sign before every save: 150.00 becomes Cr, while 0
        ' and -20.00 become Dt, so zero amounts count as debits.
        Me.IDkTypyPohybu = If(Castka > 0, TypyPohybu.Cr, TypyPohybu.Dt)
        MyBase.SaveMe()
        ' Runs after the base save, so the statement sees this item already stored. UcetVypis must
        ' be set, or this line throws.
        If Me.UcetVypis.IDkTypyVypisu = TypyVypisu.Prikaz Then
            Me.UcetVypis.ZmenaPolozekPrikazu()
        End If

    End Sub

    ''' <summary>
    ''' One instance shared by every movement, because the lengths are fixed.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu()

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim Params As New DataRowBasedObject.LoadParams
        ' Query used to load all members; the object-specific filters in colUcetPohyby are
        ' supplied separately as Where text.
        Params.LoadCommandForAllMembers = "SELECT * FROM UcetPohyby WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UcetPohyby"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        Params.ConnectionName = "System"
        Params.TableName = "UcetPohyby"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colUcetPohyby"
        ' Called last so this class can override any of the values above; clsUcetPohyb replaces
        ' the initial-load query there.
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property Banka As String
        Get
            Return CStr(Me("Banka"))
        End Get
        Set(ByVal value As String)
            ' The change check receives the untruncated value, and a False result leaves the
            ' column unchanged. Left then cuts the value to the column length, e.g. a 6-character
            ' bank code is stored as its first 4 characters, and shorter strings stay as they are.
            If Not MenimHodnotuPropertky("Banka", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 4)
            Me("Banka") = value
        End Set
    End Property

    Public Property Castka As Decimal
        Get
            Return CDec(Me("Castka"))
        End Get
        Set(ByVal value As Decimal)
            If Not MenimHodnotuPropertky("Castka", value) Then Exit Property
            Me("Castka") = value
        End Set
    End Property

    Public Property CisloPohybu As String
        Get
            Return CStr(Me("CisloPohybu"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("CisloPohybu", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 10)
            Me("CisloPohybu") = value
        End Set
    End Property

    Public Property CisloUctu As String
        Get
            Return CStr(Me("CisloUctu"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("CisloUctu", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 16)
            Me("CisloUctu") = value
        End Set
    End Property

    Public Property Datum As Date
        Get
            Return CDate(Me("Datum"))
        End Get
        Set(ByVal value As Date)
            If Not MenimHodnotuPropertky("Datum", value) Then Exit Property
            Me("Datum") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Avizo As clsAvizo
        Get
            ' Relation properties store only the key column and resolve the object through the
            ' shared collection's GetItem on every read, so no object reference is kept in this
            ' row.
            If Me("IDAviza") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsAvizo, Integer).GetItem(CInt(Me("IDAviza")))
        End Get
        Set(ByVal value As clsAvizo)
            If value Is Nothing Then
                ' Clearing a relation writes DBNull.Value rather than Nothing, so the column is
                ' stored as a database null.
                Me("IDAviza") = DBNull.Value
            Else
                Me("IDAviza") = value.ID
            End If
        End Set
    End Property

    Public Property Klient As clsKlient
        Get
            If Me("IDKlienti") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlienti")))
        End Get
        Set(ByVal value As clsKlient)
            If value Is Nothing Then
                Me("IDKlienti") = DBNull.Value
            Else
                Me("IDKlienti") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property kTypyParovani As ReadOnlyCollection(Of clsPopisEnumu(Of TypyParovani))
        Get
            Return colTypyParovani.DejKolekci
        End Get
    End Property

    Public ReadOnly Property TypyParovaniPopis As String
        Get
            ' SingleOrDefault returns Nothing when no description has this ID, which gives the
            ' empty string below, and it throws if two descriptions share the ID.
            Dim Popis As clsPopisEnumu(Of TypyParovani) = kTypyParovani.SingleOrDefault(Function(f) f.ID = IDkTypyParovani)
            If Popis IsNot Nothing Then Return Popis.Popis
            Return ""
        End Get
    End Property

    Public Property IDkTypyParovani As TypyParovani
        Get
            ' The column holds one character and the enum value is its character code, e.g. the N
            ' used by colUcetPohyby.DejNesparovanePohyby reads back as 78 through Asc, and the
            ' setter turns 78 back into N with Chr.
            Return CType(Asc(Me("IDkTypyParovani")), TypyParovani)
        End Get
        Set(ByVal value As TypyParovani)
            ' Unlike the text setters, this skips MenimHodnotuPropertky and writes the column
            ' directly.
            Me("IDkTypyParovani") = Chr(value)
        End Set
    End Property

    Public ReadOnly Property kTypyPohybu As ReadOnlyCollection(Of clsPopisEnumu(Of TypyPohybu))
        Get
            Return colTypyPohybu.DejKolekci
        End Get
    End Property

    Public ReadOnly Property TypyPohybuPopis As String
        Get
            Dim Popis As clsPopisEnumu(Of TypyPohybu) = kTypyPohybu.SingleOrDefault(Function(f) f.ID = IDkTypyPohybu)
            If Popis IsNot Nothing Then Return Popis.Popis
            Return ""
        End Get
    End Property

    Public Property IDkTypyPohybu As TypyPohybu
        Get
            ' Same character-code mapping as IDkTypyParovani; SaveMe sets this value from the sign
            ' of Castka.
            Return CType(Asc(Me("IDkTypyPohybu")), TypyPohybu)
        End Get
        Set(ByVal value As TypyPohybu)
            Me("IDkTypyPohybu") = Chr(value)
        End Set
    End Property

    Public Property Platba As clsPlatba
        Get
            If Me("IDPlatby") Is Nothing Then Return Nothing
            ' Payments are keyed by Guid rather than Integer, so the stored value is cast and the
            ' Guid-keyed collection is used.
            Return TableBasedCollection(Of clsPlatba, Guid).GetItem(CType(Me("IDPlatby"), Guid))
        End Get
        Set(ByVal value As clsPlatba)
            If value Is Nothing Then
                Me("IDPlatby") = DBNull.Value
            Else
                Me("IDPlatby") = value.ID
            End If
        End Set
    End Property

    Public Property IDTransakce As String
        Get
            Return CStr(Me("IDTransakce"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("IDTransakce", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 26)
            Me("IDTransakce") = value
        End Set
    End Property

    Public Property UcetVypis As clsUcetVypis
        Get
            If Me("IDUcetVypisy") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUcetVypis, Integer).GetItem(CInt(Me("IDUcetVypisy")))
        End Get
        Set(ByVal value As clsUcetVypis)
            If value Is Nothing Then
                Me("IDUcetVypisy") = DBNull.Value
            Else
                Me("IDUcetVypisy") = value.ID
            End If
        End Set
    End Property

    Public Property JmenoKlienta As String
        Get
            Return CStr(Me("JmenoKlienta"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("JmenoKlienta", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 20)
            Me("JmenoKlienta") = value
        End Set
    End Property

    Public Property KonstSymbol As String
        Get
            Return CStr(Me("KonstSymbol"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("KonstSymbol", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 4)
            Me("KonstSymbol") = value
        End Set
    End Property

    Public Property Poznamka As String
        Get
            Return CStr(Me("Poznamka"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("Poznamka", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 240)
            Me("Poznamka") = value
        End Set
    End Property

    Public Property SpecSymbol As String
        Get
            Return CStr(Me("SpecSymbol"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("SpecSymbol", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 10)
            Me("SpecSymbol") = value
        End Set
    End Property

    Public Property VarSymbol As String
        Get
            Return CStr(Me("VarSymbol"))
        End Get
        Set(ByVal value As String)
            If Not MenimHodnotuPropertky("VarSymbol", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 10)
            Me("VarSymbol") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            ' Resolves the user through the Short-keyed user collection.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Returns the property names that depend on each column: key columns map to their object
        ' properties, the two type columns map to both the enum property and its description, and
        ' any other column maps to the property of the same name.
        Select Case ColumnName
            Case "IDAviza"
                Return {"Avizo"}
            Case "IDKlienti"
                Return {"Klient"}
            Case "IDkTypyParovani"
                Return {"IDkTypyParovani", "TypyParovaniPopis"}
            Case "IDkTypyPohybu"
                Return {"IDkTypyPohybu", "TypyPohybuPopis"}
            Case "IDPlatby"
                Return {"Platba"}
            Case "IDUcetVypisy"
                Return {"UcetVypis"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

End Class
