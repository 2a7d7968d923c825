' Represents computed prices stored in VypocteneCeny, each tied to a price list, product,
' operation, order type, restriction and source, and valid from PlatiOd until cancelled through
' Zruseno. Rows are loaded by GetLoadParams together with UpravLoadParams, and properties map
' columns to related objects from their shared collections. The collection's shared methods find
' the price in force on a date by filtering SharedDataTable or by querying StravovaniDB.
' Recalculation, history removal and print lookups are also delegated to StravovaniDB. The view
' class exposes either an empty view or one price history ordered newest first.
Option Explicit On
Option Infer On

Imports System.Collections.ObjectModel
Imports cz.solrovan.common
Imports cz.solrovan

Partial Public Class clsVypoctenaCena
	Inherits DataRowBasedObject

  ''' <summary>
  ''' A missing invoice amount counts as zero: cash 120 with a null CastkaFaktura gives 120, while
  ''' cash 120 with an invoice amount of 30 gives 150.
  ''' </summary>
  Public ReadOnly Property CenaCelkem() As Decimal
    Get
      Return CastkaHotove + CastkaFaktura.GetValueOrDefault()
    End Get
  End Property

#Region "'Load params'"

	''' <summary>
	''' Called last in GetLoadParams, so it overrides the SmallStatic type and the empty initial
	''' load. Only rows without a Zruseno value are loaded initially.
	''' </summary>
	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)

		LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
		LoadParams.LoadCommandForInitialLoad = "SELECT * FROM VypocteneCeny WHERE Zruseno IS NULL"

	End Sub

#End Region

#Region "DELKY RETEZCU"
  ''' <summary>
  ''' There is a single shared instance, returned by MaximalniDelka for every price. Its constructor
  ''' is Friend, so code outside the assembly cannot create another instance.
  ''' </summary>
  Private Shared ReadOnly mDelky As New DelkyRetezcu

  Public Class DelkyRetezcu

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' A length of one matches the IDkSazbyDPH property, which stores the enum as a single
    ''' character.
    ''' </summary>
    Public ReadOnly Property IDkSazbyDPH As Int32
      Get
        Return 1
      End Get
    End Property

  End Class

  Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

#End Region

	Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

		Dim c As New DataRowBasedObject.LoadParams

		c.LoadCommandForAllMembers = "SELECT * FROM VypocteneCeny WHERE 1=1"
		c.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM VypocteneCeny"
		c.PrimaryKeyNameForQuery = "ID"
		c.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
		c.ConnectionName = "Stravovani"
		c.TableName = "VypocteneCeny"
		c.HasValue = True
		c.HasColumnZmenil = True
		c.HasColumnZmeneno = True
		c.CollectionName = "colVypocteneCeny"

		Me.UpravLoadParams(c)
		Return c

	End Function

#Region "Konstruktor"

  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
Public Sub New()        'Tohle je tu proto, aby šla třída použít pro TableBasedCollection

  End Sub

#End Region

#Region "sloupce"

  Public Property CastkaFaktura() As Decimal?
    Get
      Return CType(Me("CastkaFaktura"), Decimal?)
    End Get
    Set(ByVal value As Decimal?)
      If Not Me.MenimHodnotuPropertky("CastkaFaktura", value) Then Return
      Me("CastkaFaktura") = value
    End Set
  End Property

  Public Property CastkaHotove() As Decimal
    Get
      Return CType(Me("CastkaHotove"), Decimal)
    End Get
    Set(ByVal value As Decimal)
      If Not Me.MenimHodnotuPropertky("CastkaHotove", value) Then Return
      Me("CastkaHotove") = value
    End Set
  End Property

  Public ReadOnly Property ID() As Int32
    Get
      Return CType(Me("ID"), Int32)
    End Get
  End Property


  <PopisParametru(3077)> Public Property Cenik() As clsCenik
    Get
      If Me("IDCeniky") Is Nothing Then Return Nothing   'pro double init
      Return colCeniky.GetItem(CType(Me("IDCeniky"), Int32))
    End Get
    Set(ByVal value As clsCenik)
      If value Is Nothing Then Me("IDCeniky") = DBNull.Value Else Me("IDCeniky") = value.ID
    End Set
  End Property

  ''' <summary>
  ''' The VAT-rate descriptions come from the shared sys.colSazbyDPH collection, so the result is
  ''' the same for every price.
  ''' </summary>
  Public ReadOnly Property kSazbyDPH() As ReadOnlyCollection(Of sys.clsPopisEnumu(Of sys.SazbyDPH))
    Get
      Return sys.colSazbyDPH.DejKolekci
    End Get
  End Property

  ''' <summary>
  ''' SingleOrDefault gives "" when no description matches the stored rate, but it throws if the
  ''' collection holds two entries with the same ID.
  ''' </summary>
  Public ReadOnly Property SazbyDPHPopis() As String
    Get
      Dim SD = (From c In kSazbyDPH Where c.ID = Me.IDkSazbyDPH).SingleOrDefault
      If SD Is Nothing Then Return ""
      Return SD.Popis
    End Get
  End Property

  ''' <summary>
  ''' The column holds one character, and the enum value is its character code: the getter applies
  ''' Asc to the stored string, and the setter stores Chr of the value. For example, an enum value
  ''' of 65 is written as "A" and read back as 65.
  ''' </summary>
  Public Property IDkSazbyDPH() As sys.SazbyDPH
    Get
      Return CType(Asc(CType(Me("IDkSazbyDPH"), String)), sys.SazbyDPH)
    End Get
    Set(ByVal value As sys.SazbyDPH)
      Me("IDkSazbyDPH") = Chr(value)
    End Set
  End Property

  <PopisParametru(3268)> Public Property Omezeni() As clsOmezeni
    Get
      If Me("IDOmezeni") Is Nothing Then Return Nothing   'pro double init
      Return colOmezeni.GetItem(CType(Me("IDOmezeni"), Int16))
    End Get
    Set(ByVal value As clsOmezeni)
      If value Is Nothing Then Me("IDOmezeni") = DBNull.Value Else Me("IDOmezeni") = value.ID
    End Set
  End Property

  <PopisParametru(2071)> Public Property Produkt() As clsProdukt
    Get
      If Me("IDProdukty") Is Nothing Then Return Nothing   'pro double init
      Return colProdukty.GetItem(CType(Me("IDProdukty"), Int32))
    End Get
    Set(ByVal value As clsProdukt)
      If value Is Nothing Then Me("IDProdukty") = DBNull.Value Else Me("IDProdukty") = value.ID
    End Set
  End Property

  <PopisParametru(23)> Public Property Provoz() As sys.clsProvoz
    Get
      If Me("IDProvozy") Is Nothing Then Return Nothing   'pro double init
      Return sys.colProvozy.GetItem(CType(Me("IDProvozy"), Int16))
    End Get
    Set(ByVal value As sys.clsProvoz)
      If value Is Nothing Then Me("IDProvozy") = DBNull.Value Else Me("IDProvozy") = value.ID
    End Set
  End Property

  <PopisParametru(4179)> Public Property TypObjednavekStravovani() As clsTypObjednavekStravovani
    Get
      If Me("IDTypyObjednavekStravovani") Is Nothing Then Return Nothing   'pro double init
      Return colTypyObjednavekStravovani.GetItem(CType(Me("IDTypyObjednavekStravovani"), Int16))
    End Get
    Set(ByVal value As clsTypObjednavekStravovani)
      If value Is Nothing Then Me("IDTypyObjednavekStravovani") = DBNull.Value Else Me("IDTypyObjednavekStravovani") = value.ID
    End Set
  End Property

  <PopisParametru(1430)> Public Property UzivatelZrusil() As sys.clsUzivatel
    Get
      If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing   'pro double init
      Return sys.colUzivatele.GetItem(CType(Me("IDUzivateleZrusil"), Int16))
    End Get
    Set(ByVal value As sys.clsUzivatel)
      If value Is Nothing Then Me("IDUzivateleZrusil") = DBNull.Value Else Me("IDUzivateleZrusil") = value.ID
    End Set
  End Property

  Public Property Zdroj() As sys.clsZdroj
    Get
      If Me("IDZdroje") Is Nothing Then Return Nothing   'pro double init
      Return sys.colZdroje.GetItem(CType(Me("IDZdroje"), Int16))
    End Get
    Set(ByVal value As sys.clsZdroj)
      If value Is Nothing Then Me("IDZdroje") = DBNull.Value Else Me("IDZdroje") = value.ID
    End Set
  End Property

  Public Property PlatiOd() As Date
    Get
      Return CType(Me("PlatiOd"), Date)
    End Get
    Set(ByVal value As Date)
      If Not Me.MenimHodnotuPropertky("PlatiOd", value) Then Return
      Me("PlatiOd") = value
    End Set
  End Property

  Public ReadOnly Property Zmeneno() As Date
    Get
      Return CType(Me("Zmeneno"), Date)
    End Get
  End Property

  <PopisParametru(102)> Public ReadOnly Property Zmenil() As sys.clsUzivatel
    Get
      Return sys.colUzivatele.GetItem(CType(Me("Zmenil"), Int16))
    End Get
  End Property

  Public Property Zruseno() As Date?
    Get
      Return CType(Me("Zruseno"), Date?)
    End Get
    Set(ByVal value As Date?)
      If Not Me.MenimHodnotuPropertky("Zruseno", value) Then Return
      Me("Zruseno") = value
    End Set
  End Property


  ''' <summary>
  ''' IDkSazbyDPH maps to two properties because SazbyDPHPopis is derived from it, so a change in
  ''' that column must also refresh the description. Other foreign keys are renamed to their object
  ''' properties.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
    Select Case ColumnName
      Case "IDCeniky" : Return New String() {"Cenik"}                      'přejmenovává na: IDCeniky => Cenik
      Case "IDkSazbyDPH" : Return New String() {"IDkSazbyDPH", "SazbyDPHPopis"}
      Case "IDOmezeni" : Return New String() {"Omezeni"}                      'přejmenovává na: IDOmezeni => Omezeni
      Case "IDProdukty" : Return New String() {"Produkt"}                      'přejmenovává na: IDProdukty => Produkt
      Case "IDProvozy" : Return New String() {"Provoz"}                      'přejmenovává na: IDProvozy => Provoz
      Case "IDTypyObjednavekStravovani" : Return New String() {"TypObjednavekStravovani"}                      'přejmenovává na: IDTypyObjednavekStravovani => TypObjednavekStravovani
      Case "IDUzivateleZrusil" : Return New String() {"UzivatelZrusil"}        'přejmenovává na: IDUzivateleZrusil => UzivatelZrusil
      Case "IDZdroje" : Return New String() {"Zdroj"}                      'přejmenovává na: IDZdroje => Zdroj
      Case Else : Return New String() {ColumnName}
    End Select
  End Function

#End Region

End Class

Public Class colVypocteneCeny
  Inherits TableBasedCollection(Of clsVypoctenaCena, Int32)

  ''' <summary>
  ''' Finds the price in force on Datum. It selects the non-cancelled rows for the price list,
  ''' product and operation whose PlatiOd is not after Datum, sorts them by PlatiOd descending, and
  ''' takes the first. With rows valid from day 1 and day 10 and a Datum of day 5, only the day-1
  ''' row qualifies. All three objects must be non-Nothing because their ID is read directly.
  ''' </summary>
  Public Shared Function DejVypoctenouCenu(Cenik As clsCenik, Provoz As sys.clsProvoz, Produkt As clsProdukt, Datum As Date) As clsVypoctenaCena
    Dim dwsR = SharedDataTable.Select("IDCeniky=" & clsSQLDatabase.NotNullFiltr(Cenik.ID) _
                                      & " AND IDProdukty=" & clsSQLDatabase.NotNullFiltr(Produkt.ID) _
                                      & " AND IDProvozy=" & clsSQLDatabase.NotNullFiltr(Provoz.ID) _
                                      & " AND PlatiOd<=" & clsSQLDatabase.NotNullFiltr(Datum) _
                                      & " AND Zruseno IS NULL", "PlatiOd DESC")
    ' When no price is valid yet on that date, Nothing is returned instead of the nearest later
    ' price.
    If dwsR.Length = 0 Then Return Nothing
    Return colVypocteneCeny.GetItem(CInt(dwsR(0)("ID")))
  End Function

  ''' <summary>
  ''' Applies the same key filter to a table supplied by the caller. It does not filter by date or
  ''' Zruseno and does not sort, so it returns every matching row, or an empty array.
  ''' </summary>
  Public Shared Function DejVypoctenouCenu2(Cenik As clsCenik, Provoz As sys.clsProvoz, Produkt As clsProdukt, Tabulka As DataTable) As DataRow()
    Dim dwsR = Tabulka.Select("IDCeniky=" & clsSQLDatabase.NotNullFiltr(Cenik.ID) _
                                      & " AND IDProdukty=" & clsSQLDatabase.NotNullFiltr(Produkt.ID) _
                                      & " AND IDProvozy=" & clsSQLDatabase.NotNullFiltr(Provoz.ID))
    Return dwsR
  End Function

	Public Shared Sub PrepocitejCeny(Datum As Date, Overwrite As Boolean, Provoz As sys.clsProvoz)
		StravovaniDB.VypocetStatickychCen(Datum, Overwrite, Provoz)
	End Sub

	''' <summary>
	''' Runs the single-day recalculation for each day from DatumOd through DatumDo, both ends
	''' included. From day 1 to day 3, K is 2 and the loop runs for days 1, 2 and 3. If DatumDo is
	''' earlier than DatumOd, K is negative and nothing is recalculated.
	''' </summary>
	Public Shared Sub PrepocitejCeny(DatumOd As Date, DatumDo As Date, Overwrite As Boolean, Provoz As sys.clsProvoz)

		Dim K As Int32 = CInt(DateDiff(DateInterval.Day, DatumOd, DatumDo))
		For i As Int32 = 0 To K
			Dim Datum As Date = DateAdd(DateInterval.Day, CDbl(i), DatumOd)
			StravovaniDB.VypocetStatickychCen(Datum, Overwrite, Provoz)
		Next

	End Sub

  Public Shared Function DejPrazdnyPohledVypocteneCeny() As vcolVypocteneCeny
    Return New vcolVypocteneCeny
  End Function

  Public Shared Function DejVypoctenaCenaHistorie(IDProdukty As Int32, IDProvozy As Int32, IDCenik As Int32) As vcolVypocteneCeny
    Return New vcolVypocteneCeny(IDProdukty, IDProvozy, IDCenik)
  End Function

  Public Shared Sub OdstranZHistorie(ByVal VypoctenaCena As clsVypoctenaCena)
    StravovaniDB.OdstranZHistorie(VypoctenaCena)
  End Sub

  ''' <summary>
  ''' The first column of the first returned row is treated as the price ID and resolved through
  ''' GetItem; when the query returns no rows, the result is Nothing.
  ''' </summary>
  Public Shared Function DejVypoctenuCenuProProduktAObjednavku(ByVal pObjednavka As clsObjednavkaStravovani,
                                                                 ByVal Produkt As clsProdukt, ByVal Datum As Date) As clsVypoctenaCena

    Dim dtV = StravovaniDB.DejVypoctenuCenuProduktu(pObjednavka, Produkt, Datum)

    If dtV.Rows.Count > 0 Then Return colVypocteneCeny.GetItem(CInt(dtV.Rows(0)(0)))

    Return Nothing
  End Function

  Public Shared Function DejTabulkuAktualnichVypoctenychCenKDatu(Datum As Date) As DataTable
    Return StravovaniDB.DejTabulkuVypoctenychCenKData(Datum)
  End Function

	''' <summary>
	''' The rows from StravovaniDB are wrapped in a new collection only when at least one exists;
	''' otherwise Nothing is returned. Callers receive Object and must cast it.
	''' </summary>
	Public Shared Function DejCenyProduktuProTisk(IDProduktu As Int32, IDProvozu As Int32, Datum As Date, Ceniky As String) As Object
		Dim ceny = StravovaniDB.DejCenyProduktuProCeniky(IDProduktu, Ceniky, Datum, IDProvozu)
		If ceny.Rows.Count > 0 Then
			Return New colVypocteneCeny(ceny)
		End If
		Return Nothing
	End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub

End Class

Public Class vcolVypocteneCeny
  Inherits ViewBasedCollection(Of clsVypoctenaCena, Int32)

  ''' <summary>
  ''' The filter "0=1" matches no row, so this gives an empty view sorted by PlatiOd.
  ''' </summary>
  Friend Sub New()
    MyBase.New("0=1", "PlatiOd")
  End Sub

  ''' <summary>
  ''' Lists the non-cancelled price history for one product, operation and price list, newest
  ''' PlatiOd first; the IDs are concatenated into the filter text.
  ''' </summary>
  Public Sub New(IDProdukty As Int32, IDProvozy As Int32, IDCeniky As Int32)
    MyBase.New("IDProdukty=" & IDProdukty & " AND IDProvozy=" & IDProvozy & " AND IDCeniky=" & IDCeniky & " AND Zruseno IS NULL", "PlatiOd DESC")
  End Sub

End Class
