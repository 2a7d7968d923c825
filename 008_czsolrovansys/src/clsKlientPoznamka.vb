' Wraps one row of the KlientiPoznamky table as a client note and exposes its columns as typed
' properties. GetLoadParams builds the load settings for the shared cache of these rows and then
' passes them to UpravLoadParams, so any value set there replaces the one set before it. Foreign
' keys are turned into objects by looking them up in the shared clsKlient and clsUzivatel
' collections. The note type is kept in the row as one character and converted to and from the
' TypyPoznamek enum.
Imports cz.solrovan.common

''' <summary>
''' Objekt pro jednotlivé poznámky klientů
''' </summary>
''' <remarks></remarks>
Public Class clsKlientPoznamka
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs last in GetLoadParams, so this initial-load query replaces the TOP 0 one set there;
    ''' both return the table's columns with no rows.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        'Tady se nastavují asi nejčastější modifikované parmetry natěnou kolekci, aby si subclassy mohly jednoduše změnit co potřebují
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM KlientiPoznamky WHERE 0=1"
    End Sub


    Private Shared ReadOnly mDelky As DelkyRetezcu = New DelkyRetezcu

    ''' <summary>
    ''' Builds a fresh LoadParams on every call; UpravLoadParams must stay the final step, or the
    ''' values it changes would be overwritten.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As New DataRowBasedObject.LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM KlientiPoznamky WHERE 1=1"                 'Tohle je pro konkrétní načtení vypadá to takhle spustí se to a vyfiltruje to na konkrétní libovolný klíč
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM KlientiPoznamky" ' JOINY nejsou nutné
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallWithTimestampNoUpdates
        LP.ConnectionName = "System"
        LP.TableName = "KlientiPoznamky"                                                        'tady nemusíš uvádět ze se to tyká rodičovský tablky, nebo complete name

        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colKlientiPoznamky"

        UpravLoadParams(LP)

        Return LP
    End Function


    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reports the maximum string length per column. IDkTypyPoznamek is 1 because the note type is
    ''' stored as a single character; the shared mDelky instance serves every note.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()

        End Sub

        Public ReadOnly Property IDkTypyPoznamek As Integer
            Get
                Return 1
            End Get
        End Property
    End Class

    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property
    Public ReadOnly Property ID As Integer
        Get
            Return Me("ID")
        End Get
    End Property
    ''' <summary>
    ''' The getter returns Nothing when IDKlienti is Nothing and otherwise fetches the client by
    ''' integer key from the shared clsKlient collection. The setter writes DBNull.Value for Nothing
    ''' and the client's ID otherwise.
    ''' </summary>
    Public Property Klient As clsKlient
        Get
            If Me("IDKlienti") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsKlient, Integer).GetItem(CInt(Me("IDKlienti")))
            End If

        End Get
        Set(ByVal Value As clsKlient)
            If Value Is Nothing Then
                Me("IDKlienti") = DBNull.Value
            Else
                Me("IDKlienti") = Value.ID
            End If
        End Set
    End Property

    Public ReadOnly Property kTypyPoznamek As System.Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of TypyPoznamek))
        Get
            Return colTypyPoznamek.DejKolekci
        End Get
    End Property

    ''' <summary>
    ''' Looks up the current type in the enum description list. It returns an empty string when no
    ''' entry matches, and SingleOrDefault throws if more than one entry has that ID.
    ''' </summary>
    Public ReadOnly Property TypyPoznamekPopis As String
        Get
            Dim r As clsPopisEnumu(Of TypyPoznamek) = Nothing

            r = kTypyPoznamek.SingleOrDefault(Function(f) f.ID = Me.IDkTypyPoznamek)

            If Not r Is Nothing Then
                Return r.Popis
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' The column holds one character. The setter stores Chr of the enum value and the getter
    ''' returns Asc of it, so a value of 65 is written as "A" and read back as 65.
    ''' </summary>
    Public Property IDkTypyPoznamek As TypyPoznamek
        Get
            Return Asc(Me("IDkTypyPoznamek"))
        End Get
        Set(ByVal Value As TypyPoznamek)
            Me("IDkTypyPoznamek") = Chr(Value)
        End Set
    End Property
    ''' <summary>
    ''' Uses the same null handling as Klient, but users are keyed by Short, so the stored ID goes
    ''' through CShort before the lookup.
    ''' </summary>
    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then
                Return Nothing
            Else
                Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
            End If

        End Get
        Set(ByVal Value As clsUzivatel)
            If Value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = Value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' When MenimHodnotuPropertky returns False, the setter leaves the row unchanged; Vlozeno and
    ''' Zruseno use the same guard.
    ''' </summary>
    Public Property Poznamka As String
        Get
            Return Me("Poznamka")
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("Poznamka", Value) Then Exit Property

            Me("Poznamka") = Value

        End Set
    End Property
    Public Property Vlozeno As Date
        Get
            Return Me("Vlozeno")
        End Get
        Set(ByVal Value As Date)
            If Not MenimHodnotuPropertky("Vlozeno", Value) Then Exit Property

            Me("Vlozeno") = Value

        End Set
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
    ''' Nothing in the row maps to an empty Nullable(Of Date). The setter boxes the value first, so
    ''' an empty Nullable is tested against Nothing as an object.
    ''' </summary>
    Public Property Zruseno As Nullable(Of Date)
        Get
            Dim Pomocna As Object = Me("Zruseno")

            Return If(Pomocna Is Nothing, Nothing, CType(Pomocna, Nullable(Of Date)))
        End Get
        Set(ByVal Value As Nullable(Of Date))
            If Not MenimHodnotuPropertky("Zruseno", Value) Then Exit Property

            Dim Pomocna As Object = Value

            Me("Zruseno") = If(Pomocna Is Nothing, Nothing, CType(Pomocna, Nullable(Of Date)))

        End Set
    End Property

    ''' <summary>
    ''' Maps a column to the properties built on it. IDkTypyPoznamek also lists TypyPoznamekPopis
    ''' because that description is derived from the type; any other column keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDKlienti"
                Return New String() {"Klient"}
            Case "IDkTypyPoznamek"
                Return New String() {"IDkTypyPoznamek", "TypyPoznamekPopis"}
            Case "IDUzivateleZrusil"
                Return New String() {"UzivatelZrusil"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

End Class
