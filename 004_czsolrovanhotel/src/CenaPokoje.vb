' Maps rows of the CenyPokoju table to clsCenaPokoje objects, each a room price for one price
' group and person type from its Zacatek on, and offers shared lookups through colCenyPokoju and
' filtered views through vcolCenyPokoju. GetLoadParams builds the load settings and then lets
' UpravLoadParams override them, so the shared table is filled in advance with rows whose Zruseno
' is null. Lookups select from that shared table and turn the matching ID back into an object with
' GetItem. Bulk saving, copying and history changes are passed straight to HotelDB.
Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsCenaPokoje
    Inherits DataRowBasedObject
    Public Re


    ''' <summary>
    ''' Runs last in GetLoadParams, so its values replace the defaults set there: the shared
    ''' collection is loaded in advance with every row lacking a Zruseno value, instead of starting
    ''' from the empty TOP 0 query.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM CenyPokoju WHERE Zruseno IS NULL"
    End Sub

  Public ReadOnly Property CenyLuzek As colCenyLuzek
    Get
      ' An object that is still new gets Nothing rather than a lookup; a saved row gets its bed
      ' prices from colCenyLuzek by passing this object.
      If IsNew Then Return Nothing
      Return colCenyLuzek.DejCenyLuzekNaPokoji(Me)
    End Get
  End Property

    Protected Overrides Function GetLoadParams() As LoadParams
        ' Fills the defaults for table CenyPokoju on connection Hotel with key column ID, then
        ' hands them to UpravLoadParams; calling it any earlier would let these defaults overwrite
        ' its load type and initial query.
        Dim Params As LoadParams = Nothing
        Params.LoadCommandForAllMembers = "SELECT * FROM CenyPokoju WHERE 1=1"
        Params.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM CenyPokoju"
        Params.PrimaryKeyNameForQuery = "ID"
        Params.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        Params.ConnectionName = "Hotel"
        Params.TableName = "CenyPokoju"
        Params.HasValue = True
        Params.HasColumnZmenil = True
        Params.HasColumnZmeneno = True
        Params.CollectionName = "colCenyPokoju"
        UpravLoadParams(Params)
        Return Params
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub

    Public ReadOnly Property ID As Integer
        Get
            Return CInt(Me("ID"))
        End Get
    End Property

    Public Property CenovaSkupina As clsCenovaSkupina
        Get
            ' A null column gives Nothing; otherwise the price group is fetched from its shared
            ' collection by a Short key. Assigning Nothing writes DBNull instead of an ID, and the
            ' same pattern serves TypOsoby and both user properties.
            If Me("IDCenoveSkupiny") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsCenovaSkupina, Short).GetItem(CShort(Me("IDCenoveSkupiny")))
        End Get
        Set(value As clsCenovaSkupina)
            If value Is Nothing Then
                Me("IDCenoveSkupiny") = DBNull.Value
            Else
                Me("IDCenoveSkupiny") = value.ID
            End If
        End Set
    End Property

    Public Property TypOsoby As clsTypOsoby
        Get
            If Me("IDTypyOsob") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsTypOsoby, Short).GetItem(CShort(Me("IDTypyOsob")))
        End Get
        Set(value As clsTypOsoby)
            If value Is Nothing Then
                Me("IDTypyOsob") = DBNull.Value
            Else
                Me("IDTypyOsob") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(596)>
    Public Property UzivatelZadal As clsUzivatel
        Get
            If Me("IDUzivateleZadal") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZadal")))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZadal") = DBNull.Value
            Else
                Me("IDUzivateleZadal") = value.ID
            End If
        End Set
    End Property

    <PopisParametru(1430)>
    Public Property UzivatelZrusil As clsUzivatel
        Get
            If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("IDUzivateleZrusil")))
        End Get
        Set(value As clsUzivatel)
            If value Is Nothing Then
                Me("IDUzivateleZrusil") = DBNull.Value
            Else
                Me("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property

    Public Property Zacatek As Date
        Get
            Return CDate(Me("Zacatek"))
        End Get
        Set(value As Date)
            ' The column is written only when MenimHodnotuPropertky returns True for this name and
            ' value, whereas the foreign-key setters above write directly.
            If MenimHodnotuPropertky("Zacatek", value) Then Me("Zacatek") = value
        End Set
    End Property

    Public Property Zadano As Date
        Get
            Return CDate(Me("Zadano"))
        End Get
        Set(value As Date)
            If MenimHodnotuPropertky("Zadano", value) Then Me("Zadano") = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only, like Zmenil; GetLoadParams marks both columns through HasColumnZmeneno and
    ''' HasColumnZmenil.
    ''' </summary>
    Public ReadOnly Property Zmeneno As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    Public Property Zruseno As Date?
        Get
            ' Null while the price is in force; once set, the row no longer passes the initial
            ' load, DejCenuPokoje or the filters of the vcolCenyPokoju views.
            Return CType(Me("Zruseno"), Date?)
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
        End Set
    End Property

    ''' <summary>
    ''' Maps each foreign-key column to the property that exposes it, so IDTypyOsob gives
    ''' {"TypOsoby"}; any other column, such as Zacatek, gives a one-element array with its own
    ''' name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDCenoveSkupiny"
                Return New String() {"CenovaSkupina"}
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

''' <summary>
''' Kolekce cen pokojů
''' </summary>
Public Class colCenyPokoju
    Inherits TableBasedCollection(Of clsCenaPokoje, Integer)

    Public Shared Function DejCenyPokoje(CenovaSkupina As clsCenovaSkupina, Datum As Date) As vcolCenyPokoju
        Return New vcolCenyPokoju(CenovaSkupina, Datum)
    End Function

    ''' <summary>
    ''' Vrátí platnou cenu pokoje podle typu osoby, cenové skupiny a datumu
    ''' </summary>
    Public Shared Function DejCenuPokoje(CenovaSkupina As clsCenovaSkupina, TypOsoby As clsTypOsoby, Datum As Date) As clsCenaPokoje
        ' Keeps rows for the group and person type that started on or before Datum and are not
        ' cancelled, newest start first, so the first row is the price in force: with starts on
        ' day 1 and day 10 and Datum on day 5, only day 1 qualifies. Both arguments must be
        ' non-null because their ID is read.
        Dim Rows As DataRow() = SharedDataTable.Select("IDCenoveSkupiny=" & clsSQLDatabase.NotNullFiltr(CenovaSkupina.ID) &
                         " AND IDTypyOsob=" & clsSQLDatabase.NotNullFiltr(TypOsoby.ID) &
                         " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) &
                         " AND Zruseno IS NULL", "Zacatek DESC")
        ' No price started by Datum, or none for this pair, gives Nothing.
        If Rows.Length = 0 Then Return Nothing
        Return GetItem(Rows(0)("ID"))
    End Function

  ''' <summary>
  ''' Vrátí platnou cenu pokoje podle typu osoby, cenové skupiny a datumu
  ''' </summary>
  ''' <param name="Tabulka">Tabulka, ve které se má hledat, musí obsahovat sloupce IDCenoveSkupiny a IDTypyOsob</param>
  Public Shared Function DejCenuPokoje2(CenovaSkupina As clsCenovaSkupina, TypOsoby As clsTypOsoby, Tabulka As DataTable) As clsCenaPokoje
    ' Unlike DejCenuPokoje there is no date, Zruseno or ordering condition, so the first matching
    ' row in the caller's table wins, and the table also needs an ID column for the GetItem call.
    Dim Rows As DataRow() = Tabulka.Select("IDCenoveSkupiny=" & clsSQLDatabase.NotNullFiltr(CenovaSkupina.ID) &
                     " AND IDTypyOsob=" & clsSQLDatabase.NotNullFiltr(TypOsoby.ID))
    If Rows.Length = 0 Then Return Nothing
    Return GetItem(Rows(0)("ID"))
  End Function

  Public Shared Function DejPrazdnyPohledCenyPokoje() As vcolCenyPokoju
    ' The view's filter is 0=1, so it matches no row and starts empty.
    Return New vcolCenyPokoju
  End Function

  Public Shared Sub HromadneUlozeni(NaplneniTabulkyZmeny As String, Datum As Date)
    ' Passes the change-table fill text and the date to HotelDB unchanged.
    HotelDB.HromadneUlozeniZmenCeniku(NaplneniTabulkyZmeny, Datum)
  End Sub

  Public Shared Function DejCenuPokojeHistorie(CenovaSkupina As Int32, IDTypyOsob As Int32) As vcolCenyPokoju
    ' Returns every non-cancelled price of the group and person type, superseded ones included,
    ' latest start first; the service history view sorts oldest first.
    Return New vcolCenyPokoju(CenovaSkupina, IDTypyOsob)
  End Function

  Public Shared Sub OdstranZHistorie(CenaPokoje As clsCenaPokoje)
    HotelDB.OdstranZHistorie(CenaPokoje)
  End Sub

  Public Shared Sub ZkopirovatZRadku(Odkud As clsCenovaSkupina, Kam As clsCenovaSkupina)
    HotelDB.ZkopirovatZRadku(Odkud, Kam)
  End Sub

  ''' <summary>
  ''' Rooms go through ZkopirovatZeSloupceCenPokoju and services through ZkopirovatZeSloupceCenSluzeb. Both take
  ''' clsTypOsoby, so the method name, not the argument type, separates them.
  ''' </summary>
  Public Shared Sub ZkopirovatZeSloupce(Odkud As clsTypOsoby, Kam As clsTypOsoby)
    HotelDB.ZkopirovatZeSloupceCenPokoju(Odkud, Kam)
  End Sub

  Public Shared Function DejTabulkuAktualnichCenPokojuKDatu(Datum As Date) As DataTable
    Return HotelDB.DejTabulkuAktualnichCenPokojuData(Datum)
  End Function

  Public Shared Function DejNasledujiciZmenuUCenPokoju(Datum As Date, Optional VybraneCenoveSkupiny As String = Nothing, Optional VybraneTypyOsob As String = Nothing) As Date?
    ' The optional selection strings default to Nothing and reach HotelDB as given; the result is
    ' a nullable Date.
    Return HotelDB.DejNasledujiciZmenuUCenPokoju(Datum, VybraneCenoveSkupiny, VybraneTypyOsob)
  End Function

  Public Shared Function DejPredchazejiciZmenuUCenPokoju(Datum As Date, Optional VybraneCenoveSkupiny As String = Nothing, Optional VybraneTypyOsob As String = Nothing) As Date?
    Return HotelDB.DejPredchazejiciZmenuUCenPokoju(Datum, VybraneCenoveSkupiny, VybraneTypyOsob)
  End Function

  Public Shared Sub KopirovatVCase(Datum As Date, DatumZ As Date, VybraneCenoveSkupiny As String, VybraneTypyOsob As String, Optional DatumDo As Date? = Nothing)
    ' DatumDo is optional and reaches HotelDB as Nothing when omitted.
    HotelDB.KopirovaniCenPokojuVCase(Datum, DatumZ, VybraneCenoveSkupiny, VybraneTypyOsob, DatumDo)
  End Sub

  Public Sub New(ByVal DT As DataTable)
    ' Wraps a table the caller already has, as the base collection's DataTable constructor.
    MyBase.New(DT)
  End Sub
End Class


''' <summary>
''' Kolekce cen pokojů pro jednu cenovou skupinu a jeden typ osoby (pohled)
''' </summary>
Public Class vcolCenyPokoju
    Inherits ViewBasedCollection(Of clsCenaPokoje, Integer)
    Public Sub New(CenovaSkupina As clsCenovaSkupina, Datum As Date)
        ' Filters by price group only, so the view spans every person type and keeps every
        ' non-cancelled price that started by Datum, superseded ones included, oldest start first.
        MyBase.New("IDCenoveSkupiny=" & clsSQLDatabase.NotNullFiltr(CenovaSkupina.ID) &
                          " AND Zacatek<=" & clsSQLDatabase.NotNullFiltr(Datum) &
                          " AND Zruseno IS NULL", "Zacatek")
    End Sub

    Public Sub New(IDCenoveSkupiny As Int32, IDTypyOsob As Int32)
        ' The integer IDs are joined into the filter as plain numbers, without NotNullFiltr, and
        ' the newest start comes first.
        MyBase.New("IDCenoveSkupiny=" & IDCenoveSkupiny & " AND IDTypyOsob=" & IDTypyOsob & " AND Zruseno IS NULL", "Zacatek DESC")
    End Sub

    Friend Sub New()
        ' 0=1 is never true, giving an empty view; being Friend, code outside the assembly reaches
        ' it through DejPrazdnyPohledCenyPokoje.
        MyBase.New("0=1", "Zacatek")
    End Sub
End Class
