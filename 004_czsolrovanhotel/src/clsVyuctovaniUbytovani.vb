' Models one accommodation billing period, a row of the VyuctovaniUbytovani table, and exposes its
' columns as read-only properties, resolving foreign keys through the shared table collections.
' Cancelling goes through ZrusMeCommand: CanExecute requires a saved, uncancelled entry and the
' permission, Execute refuses entries whose receivable has an invoice and asks for confirmation,
' and ZrusMe hands the work to HotelDB. NavazujeNaPredchozi reads the parent stay's view of
' uncancelled billings and subscribes to it, so a change in that view re-raises the property.
' GetLoadParams builds the table settings, and UpravLoadParams then adjusts them.
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Windows.Input
Imports System.ComponentModel

Public Class clsVyuctovaniUbytovani
    Inherits cz.solrovan.common.DataRowBasedObject

    ''' <summary>
    ''' Forces the small timestamp-checked shared load and an initial query that matches no row, so
    ''' the first load only brings the table's columns.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM VyuctovaniUbytovani WHERE 0=1"
    End Sub

    Public Overrides Sub ZrusMe()
        ' An unsaved entry has no ID in the table, so it is skipped; otherwise the filter names
        ' this row by ID under the alias VU.
        If Not IsNew Then HotelDB.ZrusVyuctovaniUbytovani("VU.ID=" & ID)
    End Sub

    Public ReadOnly Property ZrusMeCommand As ICommand
        Get
            ' A new command object is built on each read; the property names passed, IsNew and
            ' Zruseno, are the ones ZrusMe_CanExecute reads from this object.
            Return New clsGenericCommand(AddressOf ZrusMe_CanExecute, AddressOf ZrusMe_Execute, Me, "IsNew", "Zruseno")
        End Get
    End Property

    Private Function ZrusMe_CanExecute() As Boolean
        ' And, unlike AndAlso, evaluates all three operands, so the permission is read even for a
        ' new or cancelled entry.
        Return Not Zruseno.HasValue And Not IsNew And clsOpravneni.Hotel.ZrusitVyuctovani
    End Function

    Private Sub ZrusMe_Execute()
        ' An entry whose receivable already has an invoice document cannot be cancelled. One with
        ' no receivable has no invoice.
        If Pohledavka IsNot Nothing AndAlso Pohledavka.DokladFaktura IsNot Nothing Then
            ' The error path returns without calling ZrusMe.
            clsJadroISKAM.GetJadro().ErrorDialog(Roos.GRS(5188), False, 5000)
        Else
            ' ZrusMe runs only when the user answers Yes.
            If clsJadroISKAM.GetJadro().YesNoDialog(Roos.GRS(3945)) Then ZrusMe()
        End If
    End Sub

    Public Sub ZmenCastkuVyuctovani(CastkaHotove As Decimal, CastkaFaktura As Decimal)
        ' Passes this entry with both amounts to HotelDB.
        HotelDB.ZmenCastkuVyuctovaniUbytovani(Me, CastkaHotove, CastkaFaktura)
    End Sub

    ''' <summary>
    ''' True when this entry begins on the stay's first day, or when another uncancelled entry of
    ''' the same stay ends on the day this one starts; it expects at most one such entry, because
    ''' SingleOrDefault throws on more.
    ''' </summary>
    Public ReadOnly Property NavazujeNaPredchozi As Boolean
        Get
            If Zacatek = Ubytovani.Zacatek Then Return True
            ' A Static local in an instance property lives for each object, so the handler is
            ' attached once and the view captured on the first read is reused afterwards.
            Static vccVyuctovani As vcolVyuctovaniUbytovani = Nothing
            If vccVyuctovani Is Nothing Then
                vccVyuctovani = Ubytovani.VyuctovaniUbytovani
                AddHandler vccVyuctovani.CollectionChanged, AddressOf VyuctovaniUbytovani_CollectionChanged
            End If
            Return Not vccVyuctovani.SingleOrDefault(Function(x) x.Konec = Zacatek) Is Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP As String
        Get
            Dim Temp = ""
            Dim Temp2 = ""
            If Ubytovani.Klient IsNot Nothing Then
                Temp = Ubytovani.Klient.ToStringP
                Temp2 = " | "
            End If
            ' With a client this gives the client's text, " | ", then start " - " end in short
            ' date form; without a client only the date range.
            Return Temp & Temp2 & Zacatek.ToShortDateString & " - " & Konec.ToShortDateString
        End Get
    End Property

    Private Sub VyuctovaniUbytovani_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' The stay's billings changed, so whether some entry ends on this one's start may have
        ' changed too.
        OnPropertyChanged("NavazujeNaPredchozi")
    End Sub

    Public Enum MesicVyuctovani
        Predchazejici
        Aktualni
        Nasledujici
        Dalsi
    End Enum

    Private Shared vccMesiceVyuctovani As ReadOnlyCollection(Of clsPopisEnumu(Of MesicVyuctovani))
    ''' <summary>
    ''' Built on the first call and cached in the shared field; it lists only three of the four enum
    ''' values, so Dalsi is never offered.
    ''' </summary>
    Public Shared Function MesiceVyuctovani() As ReadOnlyCollection(Of clsPopisEnumu(Of MesicVyuctovani))
        If vccMesiceVyuctovani Is Nothing Then
            Dim Temp As New List(Of clsPopisEnumu(Of MesicVyuctovani))
            Temp.Add(New clsPopisEnumu(Of MesicVyuctovani)(MesicVyuctovani.Predchazejici, Roos.GRS(4416)))
            Temp.Add(New clsPopisEnumu(Of MesicVyuctovani)(MesicVyuctovani.Aktualni, Roos.GRS(4026)))
            Temp.Add(New clsPopisEnumu(Of MesicVyuctovani)(MesicVyuctovani.Nasledujici, Roos.GRS(4027)))
            vccMesiceVyuctovani = Temp.AsReadOnly
        End If
        Return vccMesiceVyuctovani
    End Function

    ''' <summary>
    ''' Fills the settings field by field, then passes them ByRef to UpravLoadParams so its changes
    ''' are part of the returned value.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        Dim LoadParams As DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM VyuctovaniUbytovani WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM VyuctovaniUbytovani"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.ConnectionName = "Hotel"
        LoadParams.TableName = "VyuctovaniUbytovani"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = True
        LoadParams.HasColumnZmeneno = True
        LoadParams.CollectionName = "colVyuctovaniUbytovani"
        ' This runs last, so the override wins: LargeOnDemandUpdateIfPossible and TOP 0 set above end up as SmallWithTimestampNoUpdates
        ' and WHERE 0=1.
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    ''' <summary>
    ''' Kept public for the collection's use; instances are obtained through the collection's
    ''' GetItem.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()

    End Sub

    Public ReadOnly Property Castka As Decimal
        Get
            Return Me.Item("Castka")
        End Get
    End Property

    Public ReadOnly Property ID As Int32
        Get
            Return Me.Item("ID")
        End Get
    End Property

    Public ReadOnly Property Pohledavka As cz.solrovan.sys.clsPohledavka
        Get
            ' An empty key gives Nothing; otherwise the receivable is looked up by its Guid key in
            ' the shared collection.
            If Me.Item("IDPohledavky") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsPohledavka, System.Guid).GetItem(Me.Item("IDPohledavky"))
        End Get
    End Property

    Public ReadOnly Property Ubytovani As cz.solrovan.hotel.clsUbytovani
        Get
            If Me.Item("IDUbytovani") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.hotel.clsUbytovani, System.Int32).GetItem(Me.Item("IDUbytovani"))
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(1430)> _
    Public ReadOnly Property UzivatelZrusil As cz.solrovan.sys.clsUzivatel
        Get
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, System.Int16).GetItem(Me.Item("IDUzivateleZrusil"))
        End Get
    End Property

    Public ReadOnly Property Konec As System.DateTime
        Get
            Return Me.Item("Konec")
        End Get
    End Property

    Public ReadOnly Property Zacatek As System.DateTime
        Get
            Return Me.Item("Zacatek")
        End Get
    End Property

    Public ReadOnly Property Zmeneno As System.DateTime
        Get
            Return Me.Item("Zmeneno")
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(102)> _
    Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
        Get
            Return cz.solrovan.common.TableBasedCollection(Of cz.solrovan.sys.clsUzivatel, System.Int16).GetItem(Me.Item("Zmenil"))
        End Get
    End Property

    Public ReadOnly Property Zruseno As System.Nullable(Of System.DateTime)
        Get
            ' A value here means the entry is cancelled; ZrusMe_CanExecute uses HasValue to block
            ' a second cancel.
            Return Me.Item("Zruseno")
        End Get
    End Property

    ''' <summary>
    ''' Key columns map to the object properties built on them, so a change to IDPohledavky notifies
    ''' Pohledavka; other columns map to the property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDPohledavky" : Return {"Pohledavka"}
            Case "IDUbytovani" : Return {"Ubytovani"}
            Case "IDUzivateleZrusil" : Return {"UzivatelZrusil"}
            Case Else : Return {ColumnName}
        End Select
    End Function

End Class

Public Class colVyuctovaniUbytovani
    Inherits cz.solrovan.common.TableBasedCollection(Of clsVyuctovaniUbytovani, Integer)

    Friend Sub New(Where As String)
        MyBase.New(Where)
    End Sub

    ''' <summary>
    ''' Looks the stay up by its ID and returns the stay's own view, the same one
    ''' VyuctovaniUbytovani2 reaches from the object.
    ''' </summary>
    Public Shared Function VyuctovaniUbytovani(Ubytovani As Integer) As vcolVyuctovaniUbytovani
        Return cz.solrovan.common.TableBasedCollection(Of clsUbytovani, Integer).GetItem(Ubytovani).VyuctovaniUbytovani
    End Function

    Public Shared Function VyuctovaniUbytovani2(Ubytovani As clsUbytovani) As vcolVyuctovaniUbytovani
        Return Ubytovani.VyuctovaniUbytovani
    End Function

    Public Sub New(DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class

Public Class vcolVyuctovaniUbytovani
    Inherits ViewBasedCollection(Of clsVyuctovaniUbytovani, Integer)

    ''' <summary>
    ''' The stay's billings that are not cancelled, loaded from the database first.
    ''' </summary>
    Friend Sub New(ByVal Ubytovani As clsUbytovani)
        ' The view keeps only this stay's uncancelled entries and orders them by Zacatek.
        MyBase.New("IDUbytovani=" & clsSQLDatabase.NotNullFiltr(Ubytovani.ID) & " AND Zruseno IS NULL", "Zacatek")
        ' Runs after the view is set up and refreshes the shared table for this stay's rows.
        colVyuctovaniUbytovani.UpdateSharedTable("IDUbytovani=" & clsSQLDatabase.NotNull(Ubytovani.ID))
    End Sub

    Public Sub ZrusVsechnyVyuctovani()
        ' ZrusMe runs once for each entry, over a copy of the view. It does nothing for an unsaved
        ' entry and marks a billing cancelled only when its receivable is reversed, so an entry
        ' may stay in the view.
        For Each Vyuctovani In Me.ToList
            Vyuctovani.ZrusMe()
        Next
    End Sub
End Class
