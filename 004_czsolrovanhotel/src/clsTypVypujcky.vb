' Represents one row of the TypyVypujcek table through DataRowBasedObject, with the same
' load-parameter, validation and column-translation pattern as clsTypUklidu. Pujcit is the one
' piece of logic: it takes a new clsVypujcka from colVypujcky and fills in this type, the given
' stay, a start time and an end time. The end time comes from StdDobaPujceni, or else from the
' stay's end. Foreign-key columns are turned into objects through colUzivatele and
' colTypyUbytovacichSluzeb.
Option Explicit On

Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsTypVypujcky
  Inherits DataRowBasedObject

  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    ' Runs at the end of GetLoadParams, so the full SELECT here replaces the TOP 0 initial load
    ' there.
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyVypujcek"
  End Sub

  Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
    Return {"Nazev"}
  End Function

  Public Overrides ReadOnly Property ToStringP As String
    Get
      If IsNew Then
        ' A row that has not been saved yet shows the resource text from GRS(3644) instead of its
        ' name.
        Return GRS(3644)
      Else
        Return Nazev
      End If
    End Get
  End Property

  ''' <summary>
  ''' Vytvoří půjčku spojenou s danou službou (ubytováním nebo reservací)
  ''' </summary>
  ''' <param name="Ubytovani">Je to ubytování nebo i rezervace?</param>
  ''' <returns>Půjčka</returns>
  Public Function Pujcit(Ubytovani As clsUbytovani) As clsVypujcka
    ' The item comes from the shared colVypujcky. It is only filled in here and returned, with no
    ' further step in this method.
    Dim V = colVypujcky.GetNewItem

    V.TypVypujcky = Me
    V.Ubytovani = Ubytovani
    V.Zacatek = Now
    ' StdDobaPujceni holds a duration as its offset from 1/1/2000. For example, 1/1/2000 02:30
    ' gives 150 minutes, so Konec is Now plus 150 minutes. Now is read again here, so Konec can
    ' differ slightly from Zacatek plus the duration.
    If StdDobaPujceni IsNot Nothing Then
      V.Konec = Now.AddMinutes((StdDobaPujceni.Value - #1/1/2000#).TotalMinutes)
    Else
      ' With no standard duration the stay's end is used, so Ubytovani must not be Nothing on this
      ' path or a NullReferenceException is raised.
      If Ubytovani.Konec IsNot Nothing Then
        V.Konec = CDate(Ubytovani.Konec)
      Else
        ' With neither a duration nor a stay end, the loan ends at midnight at the start of
        ' tomorrow, because Today has no time part.
        V.Konec = Today.AddDays(1)
      End If
    End If

    Return V
  End Function

#Region "Délky řetězců"

  '--------------------------------------------------
  'Délky řetězců
  Private Shared ReadOnly mDelky As New DelkyRetezcu

  ''' <summary>
  ''' Holds the column length limits. One shared instance is reached through MaximalniDelka, and the
  ''' Friend constructor stops other assemblies from creating more.
  ''' </summary>
  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub

    Public ReadOnly Property Nazev As Integer
      Get
        ' Must stay equal to the Left(value, 50) cut in the Nazev setter.
        Return 50
      End Get
    End Property

  End Class 'DelkyRetezcu

  Public ReadOnly Property MaximalniDelka As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

#End Region 'Délky řetězců

#Region "Konstruktory"

  ''' <summary>
  ''' Vrací hodnoty použité pro načtení stávajících členů kolekce, případně načtení vlastního objektu, pokud je tímto objektem načítán
  ''' </summary>
  ''' <remarks>Pokud třída řeší nějakou specialitu v načítání, navrhuje se udělat to v této metodě</remarks>
  Protected Overrides Function GetLoadParams() As LoadParams
    Dim lp As LoadParams
    With lp
      ' The always-true WHERE 1=1 makes this command return every row of the table.
      .LoadCommandForAllMembers = "SELECT * FROM TypyVypujcek WHERE 1=1"
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyVypujcek"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
      .ConnectionName = "Hotel"
      .TableName = "TypyVypujcek"
      .HasValue = True
      .HasColumnZmenil = True
      .HasColumnZmeneno = True
      .CollectionName = "colTypyVypujcek"
    End With
    UpravLoadParams(lp)
    Return lp
  End Function

  ''' <summary>
  ''' Konstruktor pro potřeby kolekce, nevolej ho
  ''' </summary>
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Public Sub New()
  End Sub

#End Region 'Konstruktory

#Region "Business vlastnosti"

  Public ReadOnly Property ID As Short
    Get
      Return CShort(Me("ID"))
    End Get
  End Property

  Public Property TypUbytovaciSluzbyPriPujceni As clsTypUbytovaciSluzby
    Get
      ' Returns Nothing when the indexer gives Nothing. Otherwise the Short ID is looked up in
      ' colTypyUbytovacichSluzeb.
      If Me("IDTypyUbytovacichSluzebPriPujceni") Is Nothing Then Return Nothing
      Return colTypyUbytovacichSluzeb.GetItem(CShort(Me("IDTypyUbytovacichSluzebPriPujceni")))
    End Get
    Set(value As clsTypUbytovaciSluzby)
      If value Is Nothing Then
        ' Clearing the service type writes DBNull.Value into the column, not Nothing.
        Me("IDTypyUbytovacichSluzebPriPujceni") = DBNull.Value
      Else
        Me("IDTypyUbytovacichSluzebPriPujceni") = value.ID
      End If
    End Set
  End Property

  <PopisParametru(1430)>
  Public Property UzivatelZrusil As clsUzivatel
    Get
      If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
      ' Same lookup pattern as above, but against colUzivatele.
      Return colUzivatele.GetItem(CShort(Me("IDUzivateleZrusil")))
    End Get
    Set(value As clsUzivatel)
      If value Is Nothing Then
        Me("IDUzivateleZrusil") = DBNull.Value
      Else
        Me("IDUzivateleZrusil") = value.ID
      End If
    End Set
  End Property

  Public Property Nazev As String
    Get
      Return CStr(Me("Nazev"))
    End Get
    Set(value As String)
      ' When MenimHodnotuPropertky returns False, the row is left as it was; the check sees the
      ' value before it is cut to 50 characters.
      If Not MenimHodnotuPropertky("Nazev", value) Then Exit Property

      ' A longer name is cut, so a 60-character name keeps only its first 50; Nothing is written
      ' through unchanged.
      If value IsNot Nothing Then value = Left(value, 50)
      Me("Nazev") = value
    End Set
  End Property

  Public Property NelzeVicekratSoucasne As Boolean
    Get
      Return CBool(Me("NelzeVicekratSoucasne"))
    End Get
    Set(value As Boolean)
      If Not MenimHodnotuPropertky("NelzeVicekratSoucasne", value) Then Exit Property

      Me("NelzeVicekratSoucasne") = value
    End Set
  End Property

  Public Property StdDobaPujceni As Date?
    Get
      ' Pujcit reads this as a duration, taking its offset from 1/1/2000, not as a point in time.
      Return CType(Me("StdDobaPujceni"), Date?)
    End Get
    Set(value As Date?)
      If Not MenimHodnotuPropertky("StdDobaPujceni", value) Then Exit Property

      Me("StdDobaPujceni") = value
    End Set
  End Property

  Public Property TiskPotvrzeni As Boolean
    Get
      Return CBool(Me("TiskPotvrzeni"))
    End Get
    Set(value As Boolean)
      If Not MenimHodnotuPropertky("TiskPotvrzeni", value) Then Exit Property

      Me("TiskPotvrzeni") = value
    End Set
  End Property

  Public Property Zaloha As Decimal?
    Get
      Return CType(Me("Zaloha"), Decimal?)
    End Get
    Set(value As Decimal?)
      If Not MenimHodnotuPropertky("Zaloha", value) Then Exit Property

      Me("Zaloha") = value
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
      Return colUzivatele.GetItem(CShort(Me("Zmenil")))
    End Get
  End Property

  Public Property Zruseno As Date?
    Get
      Return CType(Me("Zruseno"), Date?)
    End Get
    Set(value As Date?)
      If Not MenimHodnotuPropertky("Zruseno", value) Then Exit Property

      Me("Zruseno") = value
    End Set
  End Property

#End Region 'Business vlastnosti

#Region "Překlady názvů"

  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    ' Both foreign-key columns are mapped to their object properties; every other column already
    ' has the same name as its property.
    Select Case ColumnName
      Case "IDTypyUbytovacichSluzebPriPujceni"
        Return {"TypUbytovaciSluzbyPriPujceni"}

      Case "IDUzivateleZrusil"
        Return {"UzivatelZrusil"}

      Case Else
        Return {ColumnName}
    End Select
  End Function

#End Region 'Překlady názvů

End Class 'clsTypVypujcky
