' Represents one payment request as a data row: each property reads or writes a column of that
' row, and the ID columns are resolved to related objects through the shared TableBasedCollection
' lookups. GetLoadParams sets the table, connection and queries for loading, then passes them to
' UpravLoadParams, which narrows the initial load to open requests. Scalar setters write only when
' MenimHodnotuPropertky returns True. TranslateColumnNameToProperty maps key column names back to
' the properties that expose them. Cancellation and bulk settlement are passed to SystemDB, and
' the colPozadavkyNaUhrady.RusitPozadavkyNaUhrady flag chooses how a request is cancelled.
Imports System.ComponentModel
Imports cz.solrovan.common

Public Class clsPozadavekNaUhradu
    Inherits DataRowBasedObject


    ''' <summary>
    ''' GetLoadParams calls this last, so the values set here replace its own. The initial load
    ''' becomes only requests with neither Zpracovano nor Zruseno set, instead of the empty TOP 0
    ''' query. LoadParams is a structure (GetLoadParams fills it without New), so it must be passed
    ''' ByRef for the changes to reach the caller.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)

        With LoadParams
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
            .LoadCommandForInitialLoad = "SELECT * FROM PozadavkyNaUhrady WHERE Zpracovano IS NULL AND Zruseno IS NULL"
        End With
    End Sub


    Public Overrides ReadOnly Property ToStringP As String
        Get
            Dim K As clsKlient = Klient
            ' With no client the name part is empty, so the result starts with " | " and then the
            ' formatted amount.
            Return If(K Is Nothing, String.Empty, K.CeleJmeno) & " | " & CastkaFormatovana
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            ' Puts a localized text from Roos.GRS and ": " in front of the ToStringP text.
            Return Roos.GRS(4428, ": ") & ToStringP
        End Get
    End Property

    Public ReadOnly Property CastkaFormatovana As String
        Get
            ' A Static local in an instance property exists once per request object, so each
            ' object creates its converter on the first read and reuses it afterwards.
            Static Konverter As New ConvMoney
            Return Konverter.Convert(Castka)
        End Get
    End Property


    Public Overrides Sub ZrusMe()
        ' When cancelling is allowed, the base class cancels the row. Otherwise SystemDB handles
        ' the request through its own routine. In both cases Zruseno is notified afterwards so
        ' that bound views read the new date.
        If colPozadavkyNaUhrady.RusitPozadavkyNaUhrady Then
            MyBase.ZrusMe()
        Else
            SystemDB.ZrusPozadavekNaUhraduSoZakazomRusit(Me)
        End If
        OnPropertyChanged("Zruseno")
    End Sub

    ''' <summary>
    ''' Lets outside code raise the HasChanged notification for this object.
    ''' </summary>
    Public Sub OnHasChanged()
        OnPropertyChanged("HasChanged")
    End Sub
    ''' <summary>
    ''' Uhradí pohledávky, pro které existují nulové požadavky na úhradu.
    ''' </summary>
    Public Shared Sub UhradPohledavkyDleNulovychPozadavkuNaUhrady()
        SystemDB.UhradPohledavkyDleNulovychPozadavkuNaUhrady()
    End Sub

    ''' <summary>
    ''' Holds the maximum string lengths, read through MaximalniDelka. Popis returns 50, the same
    ''' limit the Popis setter cuts to. The constructor is Friend, and mDelky is the one shared
    ''' instance.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()

        End Sub

        Public ReadOnly Property Popis As Integer
            Get
                Return 50
            End Get
        End Property

    End Class

    Private Shared ReadOnly mDelky As New DelkyRetezcu

    ''' <summary>
    ''' The TOP 0 initial query returns the table's columns but no rows. The Integer key is looked
    ''' up by the ID column.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As DataRowBasedObject.LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM PozadavkyNaUhrady WHERE 1=1"
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PozadavkyNaUhrady"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "PozadavkyNaUhrady"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colPozadavkyNaUhrady"
        UpravLoadParams(LP)
        Return LP
    End Function

    ''' <summary>
    ''' The Obsolete attribute makes the compiler warn at direct use. Only the collection should
    ''' create instances.
    ''' </summary>
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property Castka As Decimal
        Get
            Return CDec(Me("Castka"))
        End Get
        Set(ByVal value As Decimal)
            ' The row is written only when MenimHodnotuPropertky returns True. Every scalar setter
            ' below uses this same gate.
            If MenimHodnotuPropertky("Castka", value) Then
                Me("Castka") = value
            End If
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property Klient As clsKlient
        Get
            If Me("IDKlienti") Is Nothing Then
                Return Nothing
            Else
                ' Each key is converted to the key type of its target collection: Integer here,
                ' Guid for claims, and Short for account types and users.
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlienti")))
            End If
        End Get
        Set(ByVal value As clsKlient)
            ' Nothing stores DBNull to clear the key. Unlike the scalar setters, this setter
            ' writes without calling MenimHodnotuPropertky.
            If value Is Nothing Then
                Me("IDKlienti") = DBNull.Value
            Else
                Me("IDKlienti") = value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property Pohledavka As clsPohledavka
        Get
            If Me("IDPohledavky") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsPohledavka, Guid).GetItem(CType(Me("IDPohledavky"), Guid))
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

    Public ReadOnly Property UcetVypisPrikaz As clsUcetVypis
        Get
            If Me("IDUcetVypisyPrikaz") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUcetVypis, Integer).GetItem(CInt(Me("IDUcetVypisyPrikaz")))
            End If
        End Get
    End Property

    Public Property UzivatelZrusil As clsUzivatel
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

    Public Property Inkasovat As Boolean
        Get
            Return CBool(Me("Inkasovat"))
        End Get
        Set(ByVal value As Boolean)
            If MenimHodnotuPropertky("Inkasovat", value) Then
                Me("Inkasovat") = value
            End If
        End Set
    End Property

    Public Property Popis As String
        Get
            Return CStr(Me("Popis"))
        End Get
        Set(ByVal value As String)
            If MenimHodnotuPropertky("Popis", value) Then
                ' The text is cut after the MenimHodnotuPropertky check, so the check sees the
                ' full value. For example, a 60-character text is stored as its first 50
                ' characters.
                If value IsNot Nothing Then value = Left(value, 50)
                Me("Popis") = value
            End If
        End Set
    End Property

    Public Property TerminSplatnosti As Date?
        Get
            Return CType(Me("TerminSplatnosti"), Date?)
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("TerminSplatnosti", value) Then
                Me("TerminSplatnosti") = value
            End If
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
            ' Unlike the other lookups, Zmenil has no null check, so the Zmenil column must hold a
            ' user ID.
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public ReadOnly Property Zpracovano As Date?
        Get
            Return CType(Me("Zpracovano"), Date?)
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(ByVal value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then
                Me("Zruseno") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Key columns map to the object property that exposes them, for example "IDKlienti" to
    ''' {"Klient"}. Any other column maps to itself, for example "Castka" to {"Castka"}.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDPohledavky"
                Return New String() {"Pohledavka"}
            Case "IDTypyKont"
                Return New String() {"TypKonta"}
            Case "IDUcetVypisyPrikaz"
                Return New String() {"UcetVypisPrikaz"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
