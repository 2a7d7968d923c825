' Wraps one row of the OmezeniOdberu table on the Stravovani connection as clsOmezeniOdberu, and
' keeps such rows in colOmezeniOdberu. Each property reads or writes a column through the base
' class's indexer. Key columns are resolved to objects through the shared TableBasedCollection
' lookups. colOmezeniOdberu also offers VypoctiOmezeniOdberu, which fills the table through
' StravovaniDB and reports any failure into the given task log instead of throwing.
Imports cz.solrovan.common
Imports System.Data
Imports System.ComponentModel
Imports cz.solrovan.sys

Public Class clsOmezeniOdberu
    Inherits cz.solrovan.common.DataRowBasedObject


    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim ret As cz.solrovan.common.DataRowBasedObject.LoadParams
        ret.LoadCommandForAllMembers = "SELECT * FROM OmezeniOdberu WHERE 1=1"
        ' TOP 0 returns the column layout of OmezeniOdberu without any rows.
        ret.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM OmezeniOdberu"
        ret.PrimaryKeyNameForQuery = "ID"
        ret.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        ret.ConnectionName = "Stravovani"
        ret.TableName = "OmezeniOdberu"
        ret.HasValue = True
        ret.HasColumnZmenil = True
        ret.HasColumnZmeneno = True
        ret.CollectionName = "colOmezeniOdberu"

        ' UpravLoadParams gets the defaults last, so an override can replace any of them; this
        ' class does not override it.
        Call UpravLoadParams(ret)

        Return ret
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            ID = CType(Me("ID"), Integer)
        End Get
    End Property

    <PopisParametru(147)> _
    Public Property Klient() As cz.solrovan.sys.clsKlient
        Get
            ' A Nothing from the indexer yields no client. Otherwise the key is cast to Integer,
            ' the key type of the client collection, and looked up there.
            If Me("IDKlienti") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsKlient, Integer).GetItem(CType(Me("IDKlienti"), Integer))

        End Get
        Set(ByVal Value As cz.solrovan.sys.clsKlient)
            If Value Is Nothing Then
                Me("IDKlienti") = DBNull.Value
            Else
                Me("IDKlienti") = Value.ID
            End If
        End Set
    End Property

    <PopisParametru(3268)> _
    Public Property Omezeni() As cz.solrovan.stravovani.clsOmezeni
        Get
            ' Same pattern as Klient, but the clsOmezeni collection is keyed by Short, so the cast
            ' must stay Short.
            If Me("IDOmezeni") Is Nothing Then Return Nothing Else Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.stravovani.clsOmezeni, Short).GetItem(CType(Me("IDOmezeni"), Short))
        End Get
        Set(ByVal Value As cz.solrovan.stravovani.clsOmezeni)
            If Value Is Nothing Then
                Me("IDOmezeni") = DBNull.Value
            Else
                Me("IDOmezeni") = Value.ID
            End If
        End Set
    End Property

    Public Property Narok() As Integer
        Get
            Narok = CType(Me("Narok"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ' When MenimHodnotuPropertky returns False, the setter leaves the column untouched.
            If Not MenimHodnotuPropertky("Narok", Value) Then Exit Property
            Me("Narok") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Zmeneno = CType(Me("Zmeneno"), Date)
        End Get
    End Property

    <PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As cz.solrovan.sys.clsUzivatel
        Get
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, Short).GetItem(CType(Me("Zmenil"), Short))
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        ' Maps a column to the property names that expose it: IDKlienti gives Klient, IDOmezeni
        ' gives Omezeni, and any other column, such as Narok, maps to itself.
        Select Case ColumnName
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDOmezeni"
                Return New String() {"Omezeni"}

            Case Else
                Return New String() {ColumnName} 'default!
        End Select

    End Function

End Class

Public Class colOmezeniOdberu
    Inherits TableBasedCollection(Of clsOmezeniOdberu, Integer)

    ''' <summary>
    ''' Runs the fill for the log ID Log.UlohaLogy.ID. Any exception is absorbed here, so the caller
    ''' learns of a failure only through Log.
    ''' </summary>
    Public Shared Sub VypoctiOmezeniOdberu(ByVal Log As cz.solrovan.sys.clsUlohaProvedena)
        Try
            StravovaniDB.NaplnTabulkuOmezeniOdberu(Log.UlohaLogy.ID)
        Catch ex As Exception
            ' Status rises by one per failure. The message and a stack trace then go into the log,
            ' using the inner exception's trace when there is one and the outer one otherwise.
            Log.Status += 1
            Call Log.VlozZaznam("Nastala výjimka v úloze: " & vbNewLine)
            Call Log.VlozZaznam(If(ex.InnerException IsNot Nothing, ex.InnerException.StackTrace, ex.StackTrace))
        End Try
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
