' Wraps one row of BookingRatesTypyOsob, which pairs a clsTypOsoby with a booking rate ID in
' IDBookingRate, together with the users in UzivatelZadal and UzivatelZrusil. Load parameters
' follow the same two steps as the other booking tables: GetLoadParams fills in the table, then
' UpravLoadParams sets SmallStatic loading and limits both queries to rows whose Zruseno is NULL.
' colBookingRatesTypyOsob resolves a pairing by asking HotelDB for a row ID and passing that ID to
' GetItem; clsBookingOmezeni.BookingRateTypOsoby uses the TypOsoby overload. ZrusVsechnaParovani
' changes the database first and refreshes the shared table afterwards.
Option Explicit On

Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsBookingRateTypOsoby
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Called last in GetLoadParams, so these values replace the defaults set there and hide rows
    ''' whose Zruseno is filled.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM BookingRatesTypyOsob WHERE Zruseno IS NULL"
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingRatesTypyOsob WHERE Zruseno IS NULL"
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' The text comes entirely from the paired person type's own ToStringP.
            Return TypOsoby.ToStringP
        End Get
    End Property

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim Params As LoadParams
        ' Starts from a default value; the queries and load type set below are replaced by
        ' UpravLoadParams before the return.
        Params = Nothing
        Params.LoadCommandForAllMembers = "SELECT * FROM BookingRatesTypyOsob WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM BookingRatesTypyOsob"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
        Params.ConnectionName = "Hotel"
        Params.TableName = "BookingRatesTypyOsob"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colBookingRatesTypyOsob"
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property IDBookingRate() As Integer
        Get
            Return CInt(Me("IDBookingRate"))
        End Get
        Set(ByVal value As Integer)
            ' Writes only when MenimHodnotuPropertky returns True for the new value.
            If MenimHodnotuPropertky("IDBookingRate", value) Then Me("IDBookingRate") = value
        End Set
    End Property

    Public Property TypOsoby() As clsTypOsoby
        Get
            ' An empty IDTypyOsob gives Nothing; otherwise the Short key is resolved through the
            ' shared clsTypOsoby collection.
            If Me("IDTypyOsob") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(CShort(Me("IDTypyOsob")))
            End If
        End Get
        Set(ByVal value As clsTypOsoby)
            If value Is Nothing Then
                ' Assigning Nothing clears the key by storing DBNull.Value.
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZadal() As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZrusil() As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If
        End Get
        Set(ByVal value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Zadano() As Date
        Get
            Return CDate(Me("Zadano"))
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Zadano", value) Then Me("Zadano") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Read without a null check, as a Short user key.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            ' Rows with a date here are excluded by both load queries.
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Maps foreign-key columns to the property names built on them, so change notices name
    ''' properties; any other column maps to itself.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDTypyOsob"
                Return New String() {"TypOsoby"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
End Class


Public Class colBookingRatesTypyOsob
    Inherits TableBasedCollection(Of clsBookingRateTypOsoby, Integer)

    ''' <summary>
    ''' Collection over SharedDataTable, created once on first use of the class.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colBookingRatesTypyOsob(SharedDataTable)

    Public Shared Function DejVsechny() As colBookingRatesTypyOsob
        ' Returns the collection built by HotelDB.DejBookingRatesTypyOsob, not the shared
        ' instance.
        Return HotelDB.DejBookingRatesTypyOsob()
    End Function

    Public Shared Function DejBookingRateTyposoby(ByVal TypOsoby As clsTypOsoby) As clsBookingRateTypOsoby
        Dim IDBookingRateTyposoby As Integer?
        ' HotelDB gives the pairing row's ID or Nothing; only a found ID reaches GetItem, so a
        ' missing pairing yields Nothing.
        IDBookingRateTyposoby = HotelDB.DejBookingRateTyposoby(TypOsoby)

        If IDBookingRateTyposoby IsNot Nothing Then
            Return GetItem(CInt(IDBookingRateTyposoby))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Performs the same two-step lookup, but starts from an IDBookingRate instead of a person
    ''' type.
    ''' </summary>
    Public Shared Function DejBookingRateTyposoby(ByVal IDBookingRate As Integer) As clsBookingRateTypOsoby
        Dim IDBookingRateTyposoby As Integer?
        IDBookingRateTyposoby = HotelDB.DejBookingRateTyposoby(IDBookingRate)

        If IDBookingRateTyposoby IsNot Nothing Then
            Return GetItem(CInt(IDBookingRateTyposoby))
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub ZrusVsechnaParovani()
        ' The database call comes first and UpdateSharedTable second, so the shared table is
        ' refreshed after the change.
        HotelDB.ZrusVsechnaParovaniBookingRates()
        colBookingRatesTypyOsob.UpdateSharedTable()
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
