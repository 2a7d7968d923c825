' Wraps one row of BookingPokojeKapacity, which pairs a clsKapacita with a booking room ID in
' IDBookingPokoje, together with ProvozBlok and the users in UzivatelZadal and UzivatelZrusil.
' GetLoadParams describes the table, and then UpravLoadParams overrides the load type and both
' queries, so the shared data holds only rows whose Zruseno is NULL. colBookingPokojeKapacity
' finds a pairing by asking HotelDB for its row ID and then resolving that ID through GetItem;
' clsBookingOmezeni uses this to reach the pairing for its own Kapacita. ZrusVsechnaParovani first
' changes the database through HotelDB and then refreshes the shared table.
Option Explicit On

Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsBookingPokojKapacita
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Called last in GetLoadParams, so these settings win: SmallStatic loading, with both queries
    ''' keeping only rows whose Zruseno is NULL.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM BookingPokojeKapacity WHERE Zruseno IS NULL"
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingPokojeKapacity WHERE Zruseno IS NULL"
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' Joins the capacity's Popis and the block's Nazev with a space; unlike
            ' clsBookingOmezeni, this has no separate case for a new record.
            Return Kapacita.Popis & " " & ProvozBlok.Nazev
        End Get
    End Property

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim Params As LoadParams
        ' Starts from a default value; the WHERE 1=1 and TOP 0 queries and LargeLoadWhenNeeded
        ' below are all replaced by UpravLoadParams, which receives Params ByRef.
        Params = Nothing
        Params.LoadCommandForAllMembers = "SELECT * FROM BookingPokojeKapacity WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM BookingPokojeKapacity"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
        Params.ConnectionName = "Hotel"
        Params.TableName = "BookingPokojeKapacity"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colBookingPokojeKapacity"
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

    Public Property IDBookingPokoje() As Integer
        Get
            Return CInt(Me("IDBookingPokoje"))
        End Get
        Set(ByVal value As Integer)
            ' Writes only when MenimHodnotuPropertky returns True for the new value.
            If MenimHodnotuPropertky("IDBookingPokoje", value) Then Me("IDBookingPokoje") = value
        End Set
    End Property

    Public Property Kapacita() As clsKapacita
        Get
            ' An empty IDKapacity gives Nothing; otherwise the Integer key goes to the shared
            ' clsKapacita collection.
            If Me("IDKapacity") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsKapacita, Integer).GetItem(CInt(Me("IDKapacity")))
            End If
        End Get
        Set(ByVal value As clsKapacita)
            If value Is Nothing Then
                Me("IDKapacity") = DBNull.Value
            Else
                Me("IDKapacity") = value.ID
            End If
        End Set
    End Property

    Public Property ProvozBlok() As clsProvoz
        Get
            If Me("IDProvozyBlok") Is Nothing Then
                Return Nothing
            Else
                ' IDProvozyBlok is a Short key into the shared clsProvoz collection.
                Return TableBasedCollection(Of clsProvoz, Short).GetItem(CShort(Me("IDProvozyBlok")))
            End If
        End Get
        Set(ByVal value As clsProvoz)
            If value Is Nothing Then
                Me("IDProvozyBlok") = DBNull.Value
            Else
                Me("IDProvozyBlok") = value.ID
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
            ' Assigning Nothing clears the key by storing DBNull.Value; otherwise the user's ID is
            ' written.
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
            ' Rows with a date here are left out by both load queries.
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Maps each foreign-key column to the property built on it, so change notices carry property
    ''' names; any other column maps to itself.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKapacity"
                Return New String() {"Kapacita"}
            Case "IDProvozyBlok"
                Return New String() {"ProvozBlok"}
            Case "IDUzivateleZadal"
                Return New String() {"UzivatelZadal"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
End Class


Public Class colBookingPokojeKapacity
    Inherits TableBasedCollection(Of clsBookingPokojKapacita, Integer)

    ''' <summary>
    ''' Collection over SharedDataTable, created once on first use of the class.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colBookingPokojeKapacity(SharedDataTable)

    Public Shared Function DejVsechny() As colBookingPokojeKapacity
        ' Returns the collection HotelDB.DejBookingPokojeKapacity builds, not the shared instance.
        Return HotelDB.DejBookingPokojeKapacity()
    End Function

    Public Shared Function DejBookingPokojKapacita(ByVal Kapacita As clsKapacita) As clsBookingPokojKapacita
        Dim IDBookingPokoj As Integer?
        ' HotelDB returns the pairing row's ID or Nothing; only a found ID is passed to GetItem,
        ' so a missing pairing yields Nothing.
        IDBookingPokoj = HotelDB.DejBookingPokojKapacita(Kapacita)

        If IDBookingPokoj IsNot Nothing Then
            Return GetItem(CInt(IDBookingPokoj))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Performs the same two-step lookup, but starts from the integer IDBookingPokoj instead of a
    ''' capacity.
    ''' </summary>
    Public Shared Function DejBookingPokojKapacita(ByVal IDBookingPokoj As Integer) As clsBookingPokojKapacita
        Dim IDBookingPokoj2 As Integer?
        IDBookingPokoj2 = HotelDB.DejBookingPokojKapacita(IDBookingPokoj)

        If IDBookingPokoj2 IsNot Nothing Then
            Return GetItem(CInt(IDBookingPokoj2))
        Else
            Return Nothing
        End If
    End Function

    Public Shared Sub ZrusVsechnaParovani()
        ' The database call runs first and UpdateSharedTable second, so the shared table is
        ' refreshed after the change.
        HotelDB.ZrusVsechnaParovaniBookingPokoje()
        colBookingPokojeKapacity.UpdateSharedTable()
    End Sub

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub

End Class
