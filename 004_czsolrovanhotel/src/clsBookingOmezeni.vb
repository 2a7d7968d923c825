' Wraps one row of the BookingOmezeni table as an object and exposes its columns as typed
' properties, resolving foreign keys into cached objects through TableBasedCollection.GetItem.
' GetLoadParams describes the table and then hands the parameters to UpravLoadParams, whose
' settings win, so the shared data holds only rows whose Zruseno is NULL. Plain-column setters
' pass through MenimHodnotuPropertky before writing, and TranslateColumnNameToProperty tells the
' base class which properties a changed column affects. BookingPokojKapacita and
' BookingRateTypOsoby reach the pairing tables through colBookingPokojeKapacity and
' colBookingRatesTypyOsob, and colBookingOmezeni builds collections from tables that HotelDB
' returns.
Option Explicit On

Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsBookingOmezeni
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs at the end of GetLoadParams, so these values replace the ones set there: the table is
    ''' loaded as SmallStatic, and both the first load and the full load read only rows whose
    ''' Zruseno is NULL.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM BookingOmezeni WHERE Zruseno IS NULL"
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingOmezeni WHERE Zruseno IS NULL"
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' A new record returns a fixed text from Roos.GRS and reads none of its dates or
            ' references.
            If IsNew Then Return Roos.GRS(5467)

            ' Produces the shape "<Zacatek>-<Konec> <Kapacita.Nazev>:<TypOsoby.Nazev>"; each date
            ' comes from Date.ToString and so uses the current culture's format.
            Return Zacatek.ToString & "-" & Konec.ToString & " " & Kapacita.Nazev & ":" & TypOsoby.Nazev

        End Get
    End Property

    ''' <summary>
    ''' Holds the maximum string lengths of columns and is shared through MaximalniDelka; the Friend
    ''' constructor limits creation to this assembly.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()

        End Sub
        Public ReadOnly Property VybraneDny() As Integer
            Get
                ' Matches the Left(value, 20) truncation in the VybraneDny setter.
                Return 20
            End Get
        End Property

        Public ReadOnly Property IDkBookingTypyOmezeni() As Integer
            Get
                ' One character, because IDkBookingTypyOmezeni is stored as the single character
                ' Chr produces.
                Return 1
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Finds the pairing row for this record's Kapacita through
    ''' colBookingPokojeKapacity.DejBookingPokojKapacita; returns Nothing when there is no Kapacita
    ''' or when the lookup finds no pairing.
    ''' </summary>
    Public Property BookingPokojKapacita() As clsBookingPokojKapacita
        Get
            If Not Kapacita Is Nothing Then
                Return colBookingPokojeKapacity.DejBookingPokojKapacita(Kapacita)
            End If
            Return Nothing
        End Get
        Set(ByVal value As clsBookingPokojKapacita)
            ' Only the pairing's Kapacita is stored, and the getter later finds the pairing again
            ' through that Kapacita.
            Kapacita = value.Kapacita
            ' Announces the change under this property's own name, because
            ' TranslateColumnNameToProperty maps IDKapacity only to Kapacita.
            OnPropertyChanged("BookingPokojKapacita")
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as BookingPokojKapacita, but is keyed by TypOsoby and resolved
    ''' through colBookingRatesTypyOsob.DejBookingRateTyposoby.
    ''' </summary>
    Public Property BookingRateTypOsoby() As clsBookingRateTypOsoby
        Get
            If Not TypOsoby Is Nothing Then
                Return colBookingRatesTypyOsob.DejBookingRateTyposoby(TypOsoby)
            End If
            Return Nothing
        End Get
        Set(ByVal value As clsBookingRateTypOsoby)
            TypOsoby = value.TypOsoby
            OnPropertyChanged("BookingRateTypOsoby")
        End Set
    End Property

    ''' <summary>
    ''' A single shared instance serves every object, because the lengths are constants.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu()

    Protected Overrides Function GetLoadParams() As LoadParams
        Dim Params As LoadParams
        ' Starts from a default value, so any field not set below keeps its default.
        Params = Nothing
        ' The WHERE 1=1 and TOP 0 queries and the LargeLoadWhenNeeded type are replaced by
        ' UpravLoadParams before the return; it takes Params ByRef, so its changes reach the
        ' returned value.
        Params.LoadCommandForAllMembers = "SELECT * FROM BookingOmezeni WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM BookingOmezeni"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadWhenNeeded
        Params.ConnectionName = "Hotel"
        Params.TableName = "BookingOmezeni"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colBookingOmezeni"
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property Hodnota() As Short
        Get
            Return CShort(Me("Hodnota"))
        End Get
        Set(ByVal value As Short)
            ' Writes the column only when MenimHodnotuPropertky returns True for the new value;
            ' the other plain-column setters use the same guard.
            If MenimHodnotuPropertky("Hodnota", value) Then Me("Hodnota") = value
        End Set
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Kapacita() As clsKapacita
        Get
            ' An empty IDKapacity yields Nothing; otherwise the Integer key is resolved through
            ' the shared clsKapacita collection.
            If Me("IDKapacity") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsKapacita, Integer).GetItem(CInt(Me("IDKapacity")))
            End If
        End Get
        Set(ByVal value As clsKapacita)
            If value Is Nothing Then
                ' Assigning Nothing clears the foreign key by storing DBNull.Value.
                Me("IDKapacity") = DBNull.Value
            Else
                Me("IDKapacity") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property kBookingTypyOmezeni() As ReadOnlyCollection(Of clsPopisEnumu(Of BookingTypyOmezeni))
        Get
            Return colBookingTypyOmezeni.DejKolekci
        End Get
    End Property

    Public ReadOnly Property BookingTypyOmezeniPopis() As String
        Get
            ' SingleOrDefault returns Nothing when no entry has this ID and throws when more than
            ' one entry does.
            Dim Polozka As clsPopisEnumu(Of BookingTypyOmezeni) = kBookingTypyOmezeni.SingleOrDefault(Function(f) f.ID = IDkBookingTypyOmezeni)
            If Polozka IsNot Nothing Then
                Return Polozka.Popis
            Else
                ' An unknown type gives an empty description rather than Nothing.
                Return ""
            End If
        End Get
    End Property

    Public Property IDkBookingTypyOmezeni() As BookingTypyOmezeni
        Get
            ' The enum's numeric value is kept as the single character with that code: for
            ' example, value 68 is stored by Chr as "D", and Asc reads "D" back as 68.
            Return CType(Asc(Me("IDkBookingTypyOmezeni")), BookingTypyOmezeni)
        End Get
        Set(ByVal value As BookingTypyOmezeni)
            Me("IDkBookingTypyOmezeni") = Chr(value)
        End Set
    End Property

    Public Property TypOsoby() As clsTypOsoby
        Get
            If Me("IDTypyOsob") Is Nothing Then
                Return Nothing
            Else
                ' IDTypyOsob is a Short key, unlike the Integer key of Kapacita.
                Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(CShort(Me("IDTypyOsob")))
            End If
        End Get
        Set(ByVal value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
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

    Public Property Konec() As Date
        Get
            Return CDate(Me("Konec"))
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Konec", value) Then Me("Konec") = value
        End Set
    End Property

    Public Property VybraneDny() As String
        Get
            Return CStr(Me("VybraneDny"))
        End Get
        Set(ByVal value As String)
            ' The change test sees the full value; a string of 25 characters then keeps only its
            ' first 20, and Nothing is written unchanged.
            If MenimHodnotuPropertky("VybraneDny", value) Then
                If value IsNot Nothing Then value = Left(value, 20)
                Me("VybraneDny") = value
            End If
        End Set
    End Property

    Public Property Zacatek() As Date
        Get
            Return CDate(Me("Zacatek"))
        End Get
        Set(ByVal value As Date)
            If MenimHodnotuPropertky("Zacatek", value) Then Me("Zacatek") = value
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
            ' Has no null check: the Zmenil column is read directly as a Short user key.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno() As Date?
        Get
            ' Nullable; rows that have a date here are left out by both load queries.
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Tells the base class which property names depend on a column, so a change to
    ''' IDkBookingTypyOmezeni also refreshes BookingTypyOmezeniPopis; a column that is not listed
    ''' maps to the property of the same name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKapacity"
                Return New String() {"Kapacita"}
            Case "IDkBookingTypyOmezeni"
                Return New String() {"IDkBookingTypyOmezeni", "BookingTypyOmezeniPopis"}
            Case "IDTypyOsob"
                Return New String() {"TypOsoby"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
End Class


Public Class colBookingOmezeni
    Inherits TableBasedCollection(Of clsBookingOmezeni, Integer)

    ''' <summary>
    ''' Collection over SharedDataTable, created once when the class is first used.
    ''' </summary>
    Private Shared ReadOnly mMyCollection As New colBookingOmezeni(SharedDataTable)

    ''' <summary>
    ''' Each call builds a new collection over the table HotelDB.DejBookingOmezeni returns, separate
    ''' from the shared one.
    ''' </summary>
    Public Shared Function DejOmezeni() As colBookingOmezeni
        Return New colBookingOmezeni(HotelDB.DejBookingOmezeni)
    End Function

    ''' <summary>
    ''' Does the same as DejOmezeni, but over the rows HotelDB.DejBookingOmezeniVObdobi returns for
    ''' DatumOd to DatumDo.
    ''' </summary>
    Public Shared Function DejOmezeniVObdobi(ByVal DatumOd As Date, ByVal DatumDo As Date) As colBookingOmezeni
        Return New colBookingOmezeni(HotelDB.DejBookingOmezeniVObdobi(DatumOd, DatumDo))
    End Function

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub


End Class
