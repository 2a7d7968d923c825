' Represents one row of the TypyUklidu table through DataRowBasedObject and exposes its columns as
' typed properties read and written through the row indexer. GetLoadParams fills in the table,
' key, connection and collection settings and then passes them through UpravLoadParams, so the
' class-specific values there override the defaults. Each setter checks MenimHodnotuPropertky
' before writing to the row. The user-ID columns are turned into clsUzivatele objects via
' colUzivatele, and TranslateColumnNameToProperty maps the foreign-key column back to its property
' name.
Option Explicit On

Imports cz.solrovan.common
Imports cz.solrovan.sys

Public Class clsTypUklidu
  Inherits DataRowBasedObject

  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    ' GetLoadParams calls this last, so this initial load command replaces its SELECT TOP 0 query
    ' and the whole table is read at the start.
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM TypyUklidu"
  End Sub

  Protected Overrides Function ValidaceNeprazdneVlastnosti() As String()
    ' Gives the base class validation hook a single property name, Nazev.
    Return {"Nazev"}
  End Function

  Public Overrides ReadOnly Property ToStringP As String
    Get
      ' A row that has not been saved yet shows the resource text from GRS(3643) instead of its
      ' name.
      If IsNew Then
        Return GRS(3643)
      Else
        Return Nazev
      End If
    End Get
  End Property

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
      .LoadCommandForAllMembers = "SELECT * FROM TypyUklidu WHERE 1=1"
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM TypyUklidu"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
      .ConnectionName = "Hotel"
      .TableName = "TypyUklidu"
      .HasValue = True
      .HasColumnZmenil = True
      .HasColumnZmeneno = True
      .CollectionName = "colTypyUklidu"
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

  <PopisParametru(1430)>
  Public Property UzivatelZrusil As clsUzivatel
    Get
      ' Returns Nothing when the indexer gives Nothing. Otherwise the stored value is converted to
      ' Short and looked up in colUzivatele.
      If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
      Return colUzivatele.GetItem(CShort(Me("IDUzivateleZrusil")))
    End Get
    Set(value As clsUzivatel)
      If value Is Nothing Then
        ' Clearing the user writes DBNull.Value into the column, not Nothing.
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

  Public Property Perioda As Short?
    Get
      Return CType(Me("Perioda"), Short?)
    End Get
    Set(value As Short?)
      If Not MenimHodnotuPropertky("Perioda", value) Then Exit Property

      Me("Perioda") = value
    End Set
  End Property

  Public Property PriOdhlaseni As Boolean
    Get
      Return CBool(Me("PriOdhlaseni"))
    End Get
    Set(value As Boolean)
      If Not MenimHodnotuPropertky("PriOdhlaseni", value) Then Exit Property

      Me("PriOdhlaseni") = value
    End Set
  End Property

  Public Property PriUbytovani As Boolean
    Get
      Return CBool(Me("PriUbytovani"))
    End Get
    Set(value As Boolean)
      If Not MenimHodnotuPropertky("PriUbytovani", value) Then Exit Property

      Me("PriUbytovani") = value
    End Set
  End Property

  Public Property VazanoNaUbytovani As Boolean
    Get
      Return CBool(Me("VazanoNaUbytovani"))
    End Get
    Set(value As Boolean)
      If Not MenimHodnotuPropertky("VazanoNaUbytovani", value) Then Exit Property

      Me("VazanoNaUbytovani") = value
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
    ' Only the foreign-key column is renamed, to UzivatelZrusil; every other column already has
    ' the same name as its property.
    Select Case ColumnName
      Case "IDUzivateleZrusil"
        Return {"UzivatelZrusil"}

      Case Else
        Return {ColumnName}
    End Select
  End Function

#End Region 'Překlady názvů

End Class 'clsTypUklidu
