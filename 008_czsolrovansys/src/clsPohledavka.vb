' Represents one receivable row of the Pohledavky table. Scalar getters read columns through Item,
' and reference getters turn key columns into objects taken from shared collections such as
' colDoklady, colKlienti and colPohledavky, returning Nothing when the key is absent. Rows load on
' demand into the shared colPohledavky according to GetLoadParams, and
' TranslateColumnNameToProperty ties each key column to its reference property. Cancelling,
' changing amounts or dates, paying and converting to cash are not done by editing columns here
' but are delegated to SystemDB. Payments are exposed as a per-object colUhrady that is refreshed
' on each read and re-announced when the linked clsPohledavkaNeuhrazena changes.
Imports cz.solrovan.common
Imports System.Data.SqlTypes
Public Class clsPohledavka
    Inherits DataRowBasedObject
#Region "Propertky"
    Public ReadOnly Property CastkaFaktura As Decimal
        Get
            Return Me.Item("CastkaFaktura")
        End Get
    End Property
    Public ReadOnly Property CastkaHotove As Decimal
        Get
            Return Me.Item("CastkaHotove")
        End Get
    End Property
    Public ReadOnly Property DUZP As Date
        Get
            Return Me.Item("DUZP")
        End Get
    End Property
    Public ReadOnly Property ID As Guid
        Get
            Return CType(Me.Item("ID"), Guid)
        End Get
    End Property
#Region "Reference"
    ''' <summary>
    ''' Every reference getter in this region follows one pattern. If Item gives Nothing for the key
    ''' column, the result is Nothing. Otherwise the key goes to that collection's GetItem, so the
    ''' object comes from the shared collection and is not built from this row.
    ''' </summary>
    <PopisParametru(414)> Public ReadOnly Property DokladFaktura As clsDoklad
        Get
            If Item("IDDokladyFaktura") Is Nothing Then
                Return Nothing
            End If
            Return colDoklady.GetItem(Me.Item("IDDokladyFaktura"))
        End Get
    End Property

    <PopisParametru(416)> Public ReadOnly Property DokladHotove As clsDoklad
        Get
            If Item("IDDokladyHotove") Is Nothing Then
                Return Nothing
            End If
            Return colDoklady.GetItem(Me.Item("IDDokladyHotove"))
        End Get
    End Property

    Public ReadOnly Property Karta As clsKarta
        Get
            If Item("IDKarty") Is Nothing Then
                Return Nothing
            End If
            Return colKarty.GetItem(Me.Item("IDKarty"))
        End Get
    End Property

    Public ReadOnly Property Klient As clsKlient
        Get
            If Item("IDKlienti") Is Nothing Then
                Return Nothing
            End If
            Return colKlienti.GetItem(Me("IDKlienti"))
        End Get
    End Property

    ''' <summary>
    ''' Setting Nothing stores DBNull.Value in IDObjednavky, and any other order stores its ID. This
    ''' setter writes directly, without the MenimHodnotuPropertky check used by the date and flag
    ''' setters below.
    ''' </summary>
    Public Property Objednavka As clsObjednavka
        Get
            If Item("IDObjednavky") Is Nothing Then
                Return Nothing
            End If
            Return colObjednavky.GetItem(Me.Item("IDObjednavky"))
        End Get
        Set(value As clsObjednavka)
            If value Is Nothing Then
                Item("IDObjednavky") = DBNull.Value
            Else
                Item("IDObjednavky") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property PohledavkaDobr As clsPohledavka
        Get
            If Item("IDPohledavkyDobr") Is Nothing Then
                Return Nothing
            End If
            Return colPohledavky.GetItem(Me.Item("IDPohledavkyDobr"))
        End Get
    End Property
    Public Property PohledavkaSkrytaV As clsPohledavka
        Get
            If Item("IDPohledavkySkrytaV") Is Nothing Then
                Return Nothing
            End If
            Return colPohledavky.GetItem(Me.Item("IDPohledavkySkrytaV"))
        End Get
        Set(value As clsPohledavka)
            If value Is Nothing Then
                Item("IDPohledavkySkrytaV") = DBNull.Value
            Else
                Item("IDPohledavkySkrytaV") = value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' There is no key column for this link. The unpaid record is looked up by this receivable's
    ''' own ID, because both tables use the same Guid key.
    ''' </summary>
    Public ReadOnly Property PohledavkaNeuhrazena As clsPohledavkaNeuhrazena
        Get
            Return colPohledavkyNeuhrazene.GetItem(Me.ID)
        End Get
    End Property
    Public ReadOnly Property PopisPohledavky As clsPopisPohledavky
        Get
            If Item("IDPopisyPohledavek") Is Nothing Then
                Return Nothing
            End If
            Return colPopisyPohledavek.GetItem(Me.Item("IDPopisyPohledavek"))
        End Get
    End Property
    Public ReadOnly Property Provoz As clsProvoz
        Get
            If Item("IDProvozy") Is Nothing Then
                Return Nothing
            End If
            Return colProvozy.GetItem(Me.Item("IDProvozy"))
        End Get
    End Property
    Public ReadOnly Property Terminal As clsTerminal
        Get
            If Item("IDTerminaly") Is Nothing Then
                Return Nothing
            End If
            Return colTerminaly.GetItem(Me.Item("IDTerminaly"))
        End Get
    End Property
    Public ReadOnly Property Zdroj As clsZdroj
        Get
            If Item("IDZdroje") Is Nothing Then
                Return Nothing
            End If
            Return colZdroje.GetItem(Me.Item("IDZdroje"))
        End Get
    End Property
#End Region
    ''' <summary>
    ''' The column is written only when MenimHodnotuPropertky returns True for the new value.
    ''' Splatnost and Vlozeno use the same guard.
    ''' </summary>
    Public Property KartaRucne As Boolean?
        Get
            Return CType(Me.Item("KartaRucne"), Boolean?)
        End Get
        Set(value As Boolean?)
            If Me.MenimHodnotuPropertky("KartaRucne", value) Then
                Me.Item("KartaRucne") = value
            End If
        End Set
    End Property
    Public ReadOnly Property SazbaDPH As Byte?
        Get
            Return CType(Me.Item("SazbaDPH"), Byte?)
        End Get
    End Property
    Public ReadOnly Property SessID As Integer?
        Get
            Return CType(Me.Item("SessID"), Integer?)
        End Get
    End Property
    Public Property Splatnost As Date?
        Get
            Return CType(Me.Item("Splatnost"), Date?)
        End Get
        Set(value As Date?)
            If Me.MenimHodnotuPropertky("Splatnost", value) Then
                Me.Item("Splatnost") = value
            End If
        End Set
    End Property
    Public ReadOnly Property Uhrazeno As Date?
        Get
            Return CType(Me.Item("Uhrazeno"), Date?)
        End Get
    End Property
    Public Property Vlozeno As Date
        Get
            Return Me.Item("Vlozeno")
        End Get
        Set(value As Date)
            If Me.MenimHodnotuPropertky("Vlozeno", value) Then
                Me.Item("Vlozeno") = value
            End If
        End Set
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me.Item("Zmeneno")
        End Get
    End Property
    ''' <summary>
    ''' The Zmenil column holds a Short user key, which is converted with CShort before the lookup
    ''' in the clsUzivatel collection.
    ''' </summary>
    <PopisParametru(102)> Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me.Item("Zmenil")))
        End Get
    End Property
#End Region
#Region "ToString"
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' Joins the description, the cash amount and the client name with " | ", and inserts
            ' the invoice amount only when it is positive. For example, CastkaHotove 150 with
            ' CastkaFaktura 200.5 gives "Popis | 150.00 | 200.50 | Name", while CastkaFaktura 0
            ' drops the middle part.
            Return PopisPohledavky.Popis & " | " & _
                CastkaHotove.ToString("0.00") & " | " & _
                IIf(CastkaFaktura > 0, CastkaFaktura.ToString("0.00") & " | ", "") & _
                Klient.CeleJmeno
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            ' Prefixes ToStringP with the result of Roos.GRS.
            Return Roos.GRS(3680, ": ") & ToStringP
        End Get
    End Property
#End Region
#Region "interni"
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub
#End Region
#Region "Kolekce"
    Protected Overrides Function GetLoadParams() As LoadParams
        ' WHERE 1=1 always holds, so the full-load command returns every row and further
        ' conditions can be appended with AND. TOP 0 makes the initial load return the column
        ' layout with no rows. UpravLoadParams is called last, so it receives the fully filled
        ' values.
        Dim parametry As LoadParams
        parametry.LoadCommandForAllMembers = "SELECT * FROM Pohledavky WHERE 1=1"
        parametry.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Pohledavky"
        parametry.PrimaryKeyNameForQuery = "ID"
        parametry.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        parametry.ConnectionName = "System"
        parametry.TableName = "Pohledavky"
        parametry.HasValue = True
        parametry.HasColumnZmenil = True
        parametry.HasColumnZmeneno = True
        parametry.CollectionName = "colPohledavky"
        UpravLoadParams(parametry)
        Return parametry
    End Function
#End Region
#Region "Uhrady"
    Public ReadOnly Property Uhrady As colUhrady
        Get
            ' A Static local in an instance property is kept per object. Each receivable therefore
            ' builds its payment collection once, on first read, and later reads call UpdateMe on
            ' that same collection instead of querying anew.
            Static kolekceUhrad As colUhrady = Nothing
            If kolekceUhrad Is Nothing Then
                ' The query selects only this receivable's payments with the newest first. The
                ' DefaultView sort applies the same Datum descending order to the in-memory
                ' table's view.
                kolekceUhrad = New colUhrady("SELECT ID, Zmeneno, Datum FROM Uhrady WHERE IDPohledavky=" & clsSQLDatabase.NotNull(Me.ID) & " ORDER BY Datum DESC")
                DirectCast(kolekceUhrad, TableBasedCollection(Of clsUhrada, Integer).IHasDataTable).DataTable.DefaultView.Sort = "Datum DESC"
                ' The handler is attached only during that first build, and only if the unpaid
                ' record exists at that moment. Later reads do not attach it.
                If PohledavkaNeuhrazena IsNot Nothing Then
                    AddHandler PohledavkaNeuhrazena.PropertyChanged, AddressOf PHN_PropertyChanged
                End If
            Else
                kolekceUhrad.UpdateMe()
            End If
            Return kolekceUhrad
        End Get
    End Property
    ''' <summary>
    ''' Any property change on the linked unpaid record is raised as a change of Uhrady, so
    ''' listeners of this object learn that the payments may differ. Exceptions are logged instead
    ''' of being passed back to the raiser.
    ''' </summary>
    Private Sub PHN_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Try
            Me.OnPropertyChanged("Uhrady")
        Catch ex As Exception
            clsLogError.LogError(ex)
        End Try
    End Sub

#End Region
#Region "Zmena pohledavky"
    ''' <summary>
    ''' Unsaved receivables are ignored. Inside this method the parameters shadow the properties of
    ''' the same names, so Splatnost, DUZP, Zdroj, Provoz and Terminal are the passed values, not
    ''' the current ones.
    ''' </summary>
    Public Sub ZmenPohledavku(Splatnost As Date, DUZP As Date, Zdroj As clsZdroj, Provoz As clsProvoz, Terminal As clsTerminal)
        If Me.IsNew Then
            Exit Sub
        End If
        SystemDB.ZmenPohledavku(Me, Splatnost, DUZP, Zdroj, Provoz, Terminal)
    End Sub

#End Region
#Region "Storno"
    Public Sub StornujMe()
        SystemDB.StornujPohledavku(Me)
    End Sub
    ''' <summary>
    ''' Both shared methods pass only the ID of the log's UlohaLogy to the matching SystemDB
    ''' routine. No receivable instance is involved.
    ''' </summary>
    Public Shared Sub UhradSplatnePohledavky(Log As clsUlohaProvedena)
        SystemDB.UhradSplatnePohledavky(Log.UlohaLogy.ID)
    End Sub
    Public Shared Sub UhradNeSplatnePohledavky(Log As clsUlohaProvedena)
        SystemDB.UhradNesplatnePohledavky(Log.UlohaLogy.ID)
    End Sub
    Public Sub PrevestMeNaHotove()
        ' Conversion happens only for a saved receivable dated after the current closing date
        ' (any date while there is no closing), with a positive invoiced amount and no document
        ' issued yet. Otherwise it returns silently.
        If Me.IsNew OrElse (colUzaverky.AktualniUzaverka IsNot Nothing AndAlso Me.DUZP <= colUzaverky.AktualniUzaverka.Datum) OrElse Me.CastkaFaktura <= 0 OrElse Me.DokladFaktura IsNot Nothing OrElse Me.DokladHotove IsNot Nothing Then
            Exit Sub
        End If
        SystemDB.PrevestPohledavkuNaHotove(Me)
    End Sub
#End Region
#Region "Co do"
    ''' <summary>
    ''' Returns the clsPohledavka produced by SystemDB.ZmenCastkuPohledavky, which receives this
    ''' object together with both new amounts.
    ''' </summary>
    Public Function ZmenCastkuPohledavky(CastkaHotove As Decimal, CastkaFaktura As Decimal) As clsPohledavka
        Return SystemDB.ZmenCastkuPohledavky(Me, CastkaHotove, CastkaFaktura)
    End Function
#End Region
#Region "Metody"
    ''' <summary>
    ''' Each key column maps to the reference property it feeds, for example IDKlienti to Klient, so
    ''' the column can be matched to the property exposed for it. Every other column, for example
    ''' Splatnost, maps to itself. Each case returns a one-element array.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDDokladyFaktura"
                Return {"DokladFaktura"}
            Case "IDDokladyHotove"
                Return {"DokladHotove"}
            Case "IDKarty"
                Return {"Karta"}
            Case "IDKlienti"
                Return {"Klient"}
            Case "IDObjednavky"
                Return {"Objednavka"}
            Case "IDPohledavkyDobr"
                Return {"PohledavkaDobr"}
            Case "IDPohledavkySkrytaV"
                Return {"PohledavkaSkrytaV"}
            Case "IDPopisyPohledavek"
                Return {"PopisPohledavky"}
            Case "IDProvozy"
                Return {"Provoz"}
            Case "IDTerminaly"
                Return {"Terminal"}
            Case "IDZdroje"
                Return {"Zdroj"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

#End Region
End Class
