' Maps rows of the AutomatickeSluzby table onto clsAutomatickaSluzba objects, with typed access to
' the columns and lookups of related types and users through the shared collections. GetLoadParams
' fills in defaults, and UpravLoadParams then narrows the initial load to rows without a
' cancellation date. Cancelling a service and saving its linked person types and blocks are handed
' to HotelDB, and only for objects that are no longer new. The linked views are likewise returned
' only for saved objects. Moving the accommodation type away from Odhlasen resets the pricing
' limits through OnPropertyChanged, and validation requires a name and a service type.
Imports cz.solrovan.common
Imports Database
Imports cz.solrovan.sys
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class clsAutomatickaSluzba : Inherits DataRowBasedObject

    ''' <summary>
    ''' Maximum text lengths of the string columns, shared by all objects through MaximalniDelka.
    ''' Nazev matches the truncation in the Nazev setter, and IDkTypyUbytovani is 1 because the type
    ''' is stored as a single character.
    ''' </summary>
    Public Class DelkyRetezcu
        ''' <summary>
        ''' Friend, so code outside this assembly cannot create instances; the class itself keeps
        ''' one in mDelky.
        ''' </summary>
        Friend Sub New()

        End Sub

        Public ReadOnly Property Nazev As Integer
            Get
                Return 50
            End Get
        End Property

        Public ReadOnly Property IDkTypyUbytovani As Integer
            Get
                Return 1
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Nastaví počáteční SQL příkaz, takže nebude třeba načítat každý záznam zvlášť. NESMÍ být prázdný, jinak by se zkolabovala databáze.
    '''  Načítám jen nezrušené, protože pak se do kolekce nikdy nepřidá a nebude na ně třeba narážet.
    ''' </summary>
    ''' <param name="LoadParams"></param>
    ''' <remarks></remarks>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
    ' The base settings are applied first so that the two lines below override them.
    MyBase.UpravLoadParams(LoadParams)

    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM AutomatickeSluzby WHERE Zruseno IS NULL"
  End Sub

    Public ReadOnly Property DejTypyOsob As vcolAutomatickeSluzbyTypyOsob
        Get
            If Not Me.IsNew Then
                ' A Static local in an instance property is kept per object. The view is built on
                ' the first read after the object stops being new and is reused afterwards. New
                ' objects get Nothing and build nothing.
                Static _TypyOsob As vcolAutomatickeSluzbyTypyOsob = colAutomatickeSluzbyTypyOsob.DejTypyOsob(Me)
                Return _TypyOsob
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DejPovoleneBloky As vcolAutomatickeSluzbyBloky
        Get
            If Not Me.IsNew Then
                ' Uses the same per-object caching as DejTypyOsob: the block view is created once,
                ' on the first read of a saved object.
                Static _PovoleneBloky As vcolAutomatickeSluzbyBloky = colAutomatickeSluzbyBloky.DejBlokyKAutomatickeSluzby(Me)
                Return _PovoleneBloky
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property KdyVkladat As ReadOnlyCollection(Of clsPopisEnumu(Of TypyUbytovani))
        Get
            ' Built once per object from the full list of accommodation types, keeping only
            ' Odhlasen, Rezervace and Ubytovani as choices, in their order in DejKolekci.
            Static _KdyVkladat As ReadOnlyCollection(Of clsPopisEnumu(Of TypyUbytovani)) = colTypyUbytovani.DejKolekci.Where(Function(f) {TypyUbytovani.Odhlasen, TypyUbytovani.Rezervace, TypyUbytovani.Ubytovani}.Contains(f.ID)).ToList.AsReadOnly
            Return _KdyVkladat
        End Get
    End Property

    Public Overrides Sub ZrusMe()
        ' An unsaved object has no database row to cancel, so the call is ignored for it; saved
        ' objects are cancelled by HotelDB.
        If Not IsNew Then
            HotelDB.ZrusAutomatickouSluzbu(Me)
        End If
    End Sub

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' Unsaved objects show resource text 4065 instead of their name.
            If Me.IsNew Then Return Roos.GRS(4065)
            Return Me.Nazev
        End Get
    End Property

    ''' <summary>
    ''' The ID string is passed unchanged to HotelDB; on an unsaved object the call does nothing and
    ''' raises no error.
    ''' </summary>
    Public Sub UlozTypyOsobyProSluzbu(IDs As String)
        If Not IsNew Then HotelDB.UlozTypyOsobProAutomatickeSluzby(Me, IDs)
    End Sub

    ''' <summary>
    ''' Follows the same rule as UlozTypyOsobyProSluzbu, for the allowed blocks.
    ''' </summary>
    Public Sub UlozBlokyProSluzbu(IDs As String)
        If Not IsNew Then HotelDB.UlozBlokyProAutomatickeSluzby(Me, IDs)
    End Sub

    ''' <summary>
    ''' Vrací názvy vlastností, které nesmí být Nothing a ani prázdný text (u textových sloupců)
    ''' </summary>
    ''' <remarks></remarks>
  Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
    ' Only Nazev must be neither Nothing nor empty text; the service type is checked separately in
    ' Validace.
    Return {"Nazev"}
  End Function

  ''' <summary>
  ''' Tato procedura alespoň základně zkontroluje hodnotu zadanou uživatelem.
  ''' </summary>
  ''' <param name="PropertyName">Název vlastnosti</param>
  ''' <returns>Chybová hláška, pokud vše korektní, tak String.Empty</returns>
  ''' <remarks>Nekontroluje hodnoty jako Nothing, které se ošetřují v podmínce "NotEmpty" nebo v nastavení DataBindingu (viz. definice uživatelského prostředí)</remarks>
  Protected Overrides Function Validace(PropertyName As String) As String
    ' Only TypUbytovaciSluzby has its own check, returning message 4069 when it is unset. Any
    ' other property name, or a set type, yields an empty string, which means valid.
    Select Case PropertyName
      Case "TypUbytovaciSluzby"
        If Me.TypUbytovaciSluzby Is Nothing Then Return Roos.GRS(4069)
    End Select
    Return ""
  End Function

  Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
    ' The base notification runs first, and the dependent values are adjusted after it.
    MyBase.OnPropertyChanged(PropertyName)
    Select Case PropertyName
      Case "IDkTypyUbytovani"
        ' The day limit, amount limit and percentage apply only to Odhlasen. Choosing any other
        ' type sets DleCeniku to True and clears all three through their own setters. For example,
        ' switching from Odhlasen with MaximalniDni 3 to Ubytovani leaves MaximalniDni Nothing.
        If Me.IDkTypyUbytovani <> TypyUbytovani.Odhlasen Then
          Me.DleCeniku = True
          Me.MaximalniDni = Nothing
          Me.MaximalniCastka = Nothing
          Me.ProcentZCastky = Nothing
        End If
    End Select
  End Sub

    Public ReadOnly Property ZrusMeCommand As System.Windows.Input.ICommand
        Get
            ' The command can execute only for saved objects; Me and "IsNew" name the object and
            ' property that this condition depends on.
            Return New clsGenericCommand(Function() Not IsNew, Sub() ZrusMe(), Me, "IsNew")
        End Get
    End Property

  ''' <summary>
  ''' One shared instance serves every object, since all the lengths are constants.
  ''' </summary>
  Private Shared ReadOnly mDelky As New DelkyRetezcu()
  Public ReadOnly Property MaximalniDelka As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

  Protected Overrides Function GetLoadParams() As LoadParams
    Dim P As New LoadParams

    ' Column 'AutomatickeSluzby.ID'
    P.LoadCommandForAllMembers = "SELECT * FROM AutomatickeSluzby WHERE 1=1"
    P.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM AutomatickeSluzby"
    P.PrimaryKeyNameForQuery = "ID"
    P.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    P.ConnectionName = "Hotel"
    P.TableName = "AutomatickeSluzby"
    P.HasValue = True

    P.HasColumnZmenil = True
    P.HasColumnZmeneno = True
    P.CollectionName = "colAutomatickeSluzby"

    ' Must stay last so that LargeOnDemandUpdateIfPossible and the filtered initial load replace the defaults
    ' above.
    UpravLoadParams(P)

    Return P
  End Function

  ''' <summary>
  ''' Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
  ''' </summary>
  ''' <remarks></remarks>
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
  Public Sub New()

  End Sub

    Public Property DleCeniku As Boolean
        Get
            Return CBool(Me("DleCeniku"))
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("DleCeniku", value) Then Exit Property
            Me("DleCeniku") = value
        End Set
    End Property

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property kTypyUbytovani As ReadOnlyCollection(Of clsPopisEnumu(Of TypyUbytovani))
        Get
            ' Returns the full list of accommodation types with descriptions, unlike KdyVkladat,
            ' which offers only three of them.
            Return colTypyUbytovani.DejKolekci
        End Get
    End Property

    Public ReadOnly Property TypyUbytovaniPopis As String
        Get
            ' SingleOrDefault finds the description of the stored type. With no match the text is
            ' empty, and two entries with the same ID would throw.
            Dim p = kTypyUbytovani.SingleOrDefault(Function(f) f.ID = IDkTypyUbytovani)
            If p IsNot Nothing Then Return p.Popis
            Return ""
        End Get
    End Property

    Public Property IDkTypyUbytovani As TypyUbytovani
        Get
            ' The type is stored as a single character whose code is the enum value. For example,
            ' 2 is written as Chr(2) and read back by Asc as 2. CByte throws an OverflowException
            ' for values above 255.
            Return CByte(Asc(Me("IDkTypyUbytovani")))
        End Get
        Set(value As TypyUbytovani)
            ' Writes straight to the column, without the MenimHodnotuPropertky guard used by the
            ' scalar setters.
            Me("IDkTypyUbytovani") = Chr(CByte(value))
        End Set
    End Property

    Public Property TypUbytovaciSluzby As clsTypUbytovaciSluzby
        Get
            If Me("IDTypyUbytovacichSluzeb") Is Nothing Then Return Nothing
            ' Service type IDs are read as 16-bit values; an unset column yields Nothing, which
            ' Validace reports.
            Return colTypyUbytovacichSluzeb.GetItem(CShort(Me("IDTypyUbytovacichSluzeb")))
        End Get
        Set(value As clsTypUbytovaciSluzby)
            If value Is Nothing Then
                Me("IDTypyUbytovacichSluzeb") = DBNull.Value
            Else
                Me("IDTypyUbytovacichSluzeb") = value.ID
            End If
        End Set
    End Property

    Public Property UzivatelZrusil As sys.clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return sys.colUzivatele.GetItem(CShort(Me("IDUzivateleZrusil")))
        End Get
        Set(value As sys.clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property MaximalniCastka As Decimal?
        Get
            ' Each nullable getter returns Nothing for an unset column and otherwise unboxes the
            ' stored value to the nullable type. Each nullable setter stores Nothing for Nothing,
            ' after the MenimHodnotuPropertky guard.
            Dim result = Me("MaximalniCastka")
            If result Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(result, Decimal?)
            End If
        End Get
        Set(value As Decimal?)
            If Not MenimHodnotuPropertky("MaximalniCastka", value) Then Exit Property
            If value Is Nothing Then
                Me("MaximalniCastka") = Nothing
            Else
                Me("MaximalniCastka") = value
            End If
        End Set
    End Property

    Public Property MaximalniDni As Integer?
        Get
            Dim result = Me("MaximalniDni")
            If result Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(result, Integer?)
            End If
        End Get
        Set(value As Integer?)
            If Not MenimHodnotuPropertky("MaximalniDni", value) Then Exit Property
            If value Is Nothing Then
                Me("MaximalniDni") = Nothing
            Else
                Me("MaximalniDni") = value
            End If
        End Set
    End Property

    Public Property Nazev As String
        Get
            Return CStr(Me("Nazev"))
        End Get
        Set(value As String)
            ' The guard sees the untruncated text; the stored value is then cut to 50 characters,
            ' the limit in DelkyRetezcu.Nazev. A 60-character name therefore keeps its first 50
            ' characters.
            If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property
            If value IsNot Nothing Then value = Left(value, 50)
            Me("Nazev") = value
        End Set
    End Property

    Public Property NevkladatMladsimNez As Short?
        Get
            Dim result = Me("NevkladatMladsimNez")
            If result Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(result, Short?)
            End If
        End Get
        Set(value As Short?)
            If Not MenimHodnotuPropertky("NevkladatMladsimNez", value) Then Exit Property
            If value Is Nothing Then
                Me("NevkladatMladsimNez") = Nothing
            Else
                Me("NevkladatMladsimNez") = value
            End If
        End Set
    End Property

    Public Property NevkladatStarsimNez As Short?
        Get
            Dim result = Me("NevkladatStarsimNez")
            If result Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(result, Short?)
            End If
        End Get
        Set(value As Short?)
            If Not MenimHodnotuPropertky("NevkladatStarsimNez", value) Then Exit Property
            If value Is Nothing Then
                Me("NevkladatStarsimNez") = Nothing
            Else
                Me("NevkladatStarsimNez") = value
            End If
        End Set
    End Property

    Public Property PouzeProTypOsoby As Boolean
        Get
            Return CBool(Me("PouzeProTypOsoby"))
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("PouzeProTypOsoby", value) Then Exit Property
            Me("PouzeProTypOsoby") = value
        End Set
    End Property

    Public Property ProcentZCastky As Integer?
        Get
            Dim result = Me("ProcentZCastky")
            If result Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(result, Integer?)
            End If
        End Get
        Set(value As Integer?)
            If Not MenimHodnotuPropertky("ProcentZCastky", value) Then Exit Property
            If value Is Nothing Then
                Me("ProcentZCastky") = Nothing
            Else
                Me("ProcentZCastky") = value
            End If
        End Set
    End Property

    Public Property UpravitPriZmene As Boolean
        Get
            Return CBool(Me("UpravitPriZmene"))
        End Get
        Set(value As Boolean)
            If Not MenimHodnotuPropertky("UpravitPriZmene", value) Then Exit Property
            Me("UpravitPriZmene") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As DateTime
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            ' Reads the Zmenil column directly as a 16-bit user ID, with no Nothing check.
            Return sys.colUzivatele.GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            Dim result = Me("Zruseno")
            If result Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(result, Date?)
            End If
        End Get
        Set(value As Date?)
            If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property
            If value Is Nothing Then
                Me("Zruseno") = Nothing
            Else
                Me("Zruseno") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' IDkTypyUbytovani maps to itself and to TypyUbytovaniPopis, so the derived description is
    ''' listed together with the stored type. Foreign-key columns map to their object properties,
    ''' and other columns keep their own names.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

        Select Case ColumnName
            Case "IDkTypyUbytovani"
                Return {"IDkTypyUbytovani", "TypyUbytovaniPopis"}
            Case "IDTypyUbytovacichSluzeb"
                Return {"TypUbytovaciSluzby"}
            Case "IDUzivateleZrusil"
                Return {"UzivatelZrusil"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

End Class
