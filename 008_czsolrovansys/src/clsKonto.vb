' Wraps one row of the Konta table, one account of a client for one account type, as read-only
' properties over its columns. UpravLoadParams runs at the end of GetLoadParams and replaces the
' empty initial-load query with one that selects the whole Konta table. The client and account
' type come from the shared clsKlient and clsTypKonta collections. ZvyraznitKonto combines the
' balance with the client's outstanding debt, and OnPropertyChanged re-raises it when Konto
' changes.
Imports System.ComponentModel
Imports cz.solrovan.common

''' <summary>
''' Objekt reprezetující jedno konto klienta ve vazbě na konkrétní KT
''' </summary>
''' <remarks></remarks>
Public Class clsKonto
    Inherits DataRowBasedObject

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        'Tady se nastavují asi nejčastější modifikované parmetry natěnou kolekci, aby si subclassy mohly jednoduše změnit co potřebují
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Konta"
    End Sub

    ''' <summary>
    ''' Načte a zobrazí historii daného konta
    ''' </summary>
    ''' <param name="DatumOd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DejHistoriiPodkonta(DatumOd As Date) As System.Data.DataTable
        ' Passes this account's ID and the start date to SystemDB and returns its table unchanged.
        Return SystemDB.DejHistoriiPodkonta(ID, DatumOd)
    End Function

    Public ReadOnly Property ZvyraznitKonto As Boolean
        Get
            ' Static makes this flag persist per object across calls, so the client's debt object
            ' is watched starting from the first read of this property on each account.
            Static SledujZmenu As Boolean = True

            If SledujZmenu Then
                Me.SledujPropertyChanged(Klient.CelkovyDluh, "NesplatnyDluh=>ZvyraznitKonto")
                SledujZmenu = False
            End If

            ' True only for account type ID 0 with a positive balance and a positive
            ' NesplatnyDluh: balance 150 with debt 20 gives True, and debt 0 gives False. AndAlso
            ' stops at the first false test.
            Return TypKonta.ID = 0 AndAlso Konto > 0 AndAlso Klient.CelkovyDluh.NesplatnyDluh > 0

        End Get
    End Property

    ''' <summary>
    ''' Calling the base first and then forwarding means a change of Konto also notifies listeners
    ''' of ZvyraznitKonto, which depends on Konto.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)

        Select Case PropertyName
            Case "Konto"
                OnPropertyChanged("ZvyraznitKonto")
        End Select
    End Sub

    Public Shared Sub OtevreniDialoguKonto(IDKlienta As Integer?)
        ' Passes the optional client ID, including Nothing, unchanged to the shared signaler.
        Call clsSystemSignaler.GetSignaler().OtevriDialogKonto(IDKlienta)
    End Sub

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As New DataRowBasedObject.LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM Konta WHERE 1=1"                 'Tohle je pro konkrétní načtení vypadá to takhle spustí se to a vyfiltruje to na konkrétní libovolný klíč
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Konta" ' JOINY nejsou nutné
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "Konta"                                                        'tady nemusíš uvádět ze se to tyká rodičovský tablky, nebo complete name
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colKonta"

        UpravLoadParams(LP)

        Return LP
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property
    Public ReadOnly Property Klient As clsKlient
        Get
            If Me("IDKlienti") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlienti")))
            End If
        End Get
    End Property
    Public ReadOnly Property TypKonta As clsTypKonta
        Get
            If Me("IDTypyKont") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsTypKonta, Short).GetItem(CShort(Me("IDTypyKont")))
            End If
        End Get
    End Property
    Public ReadOnly Property Konto As Decimal
        Get
            Return Me("Konto")
        End Get
    End Property
    Public ReadOnly Property SessID As Integer
        Get
            Return Me("SessID")
        End Get
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))

        End Get
    End Property

    ''' <summary>
    ''' Maps the foreign-key columns to the object properties built on them; every other column
    ''' keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDTypyKont"
                Return New String() {"TypKonta"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
