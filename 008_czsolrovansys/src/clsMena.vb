' Wraps one row of the Meny currency table from the System connection, with typed column
' properties that write back through the base indexer after a MenimHodnotuPropertky check and cut
' strings to the limits in the shared DelkyRetezcu. GetLoadParams describes the table to the base
' class and then lets UpravLoadParams replace the initial load, so all uncancelled currencies come
' in up front, ordered by Poradi and Zkratka. The default currency is not a column but the
' VychoziMena kernel parameter, and JeVychozi reads and writes that parameter and notifies both
' the new and the previous default.
Imports cz.solrovan.common

Public Class clsMena
  Inherits DataRowBasedObject

#Region "Németanes"
  ''' <summary>
  ''' Runs last in GetLoadParams, so this query replaces the TOP 0 initial load set there, and rows
  ''' with Zruseno set are left out of it.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Meny WHERE Zruseno IS NULL ORDER BY Poradi, Zkratka"
  End Sub

  Sub NahrajVlajku(ByVal Cesta As String)
    ' Passes Zkratka, not ID, to SystemDB as the key of the currency that gets the flag from the
    ' given path.
    SystemDB.NahrajVlajkuKMene(Cesta, Zkratka)
  End Sub

  Public Overrides ReadOnly Property ToStringP() As String
    Get
      ' A record not yet saved has no abbreviation to show, so a fixed text from Roos.GRS is
      ' returned instead.
      If IsNew Then Return Roos.GRS(5393)
      Return Zkratka
    End Get
  End Property


  ReadOnly Property ZnackaNeboZkratka() As String
    Get
      ' Nothing and an empty symbol both fall back, so Znacka "" with Zkratka "ABC" gives "ABC".
      If Znacka Is Nothing OrElse Znacka = "" Then
        Return Zkratka
      Else
        Return Znacka
      End If
    End Get
  End Property

  Property JeVychozi() As Boolean
    Get
      ' The raw parameter text becomes an ID, with empty text mapped to -1, and the currency from
      ' the shared collection is compared by reference. For Data "3" the result is True only on
      ' the instance the collection returns for ID 3.
      Return colMeny.DejMeny.GetItem(CShort(CInt(IIf(String.IsNullOrEmpty(clsParametr.Jadro.VychoziMena.Parametr.Data), -1, clsParametr.Jadro.VychoziMena.Parametr.Data)))) Is Me
    End Get
    Set(ByVal value As Boolean)
      ' Only a True that changes something acts, and assigning False keeps the stored default and
      ' just raises the notification. The old default is read before it is replaced so that it can
      ' refresh its own JeVychozi afterwards.
      If value AndAlso Not JeVychozi Then
        Dim VychoziMena As clsMena = clsParametr.Jadro.VychoziMena.Hodnota
        clsParametr.Jadro.VychoziMena.Hodnota = Me
        ' The parameter is saved at once, so the new default is persisted without saving this
        ' currency.
        clsParametr.Jadro.VychoziMena.Parametr.SaveMe()
        If VychoziMena IsNot Nothing Then VychoziMena.OnPropertyChanged("JeVychozi")
      End If
      OnPropertyChanged("JeVychozi")
    End Set
  End Property


#End Region
#Region "Náměsíčníci"
#End Region
#Region "Knihovní funkce"
#End Region
#Region "Přímé funkce"
#Region " Pravidla tř."
  ''' <summary>
  ''' A single set of length limits is shared by all currencies. MaximalniDelka exposes it and the
  ''' string setters cut values to it.
  ''' </summary>
  Private Shared ReadOnly mDelky As New DelkyRetezcu
#End Region
#End Region
#Region "Spec.func."
#End Region
#Region "Interfaces"
#End Region
#Region "Objekty"
#End Region
#Region "Třídy"
#End Region
#Region "DB"
  Protected Overrides Function GetLoadParams() As LoadParams
    Dim L As New LoadParams
    L.LoadCommandForAllMembers = "SELECT * FROM Meny WHERE 1=1"
    L.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Meny"
    L.PrimaryKeyNameForQuery = "ID"
    L.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    L.ConnectionName = "System"
    L.TableName = "Meny"
    L.HasValue = True
    L.HasColumnZmenil = True
    L.HasColumnZmeneno = True
    L.CollectionName = "colMeny"
    UpravLoadParams(L)
    Return L
  End Function
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Sub New()
  End Sub

#End Region
#Region "Vrstva vlastností"
  Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

#Region " Sloupce DB "
  Public ReadOnly Property ID() As Short
    Get
      ' Short matches the key type of colMeny, a TableBasedCollection(Of clsMena, Short).
      Return CShort(Me("ID"))
    End Get
  End Property
  <PopisParametru(1430)> Property UzivatelZrusil() As clsUzivatel
    Get
      ' A Nothing column means no user cancelled the record; otherwise the stored Short ID is
      ' looked up in colUzivatele.
      If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing Else Return colUzivatele.DejUzivatele.GetItem(CShort(Me("IDUzivateleZrusil")))
    End Get
    Set(ByVal value As clsUzivatel)
      If value Is Nothing Then
        Me("IDUzivateleZrusil") = DBNull.Value
      Else
        Me("IDUzivateleZrusil") = value.ID
      End If
    End Set
  End Property
  Public Property Nazev() As String
    Get
      Return DirectCast(Me("Nazev"), String)
    End Get
    Set(ByVal value As String)
      If MenimHodnotuPropertky("Nazev", value) Then
        If value IsNot Nothing Then
          ' The cut happens after the change check, so the check sees the untrimmed value, and a
          ' 60-character name is stored as its first 50 characters.
          value = Left(value, mDelky.Nazev)
        End If
        Me("Nazev") = value
      End If
    End Set
  End Property
  Public Property NejmPrijimanaHodnota() As Decimal
    Get
      Return DirectCast(Me("NejmPrijimanaHodnota"), Decimal)
    End Get
    Set(ByVal value As Decimal)
      If MenimHodnotuPropertky("NejmPrijimanaHodnota", value) Then
        Me("NejmPrijimanaHodnota") = value
      End If
    End Set
  End Property
  Public Property PocetDesetinnychMist() As Short
    Get
      Return DirectCast(Me("PocetDesetinnychMist"), Short)
    End Get
    Set(ByVal value As Short)
      If MenimHodnotuPropertky("PocetDesetinnychMist", value) Then
        Me("PocetDesetinnychMist") = value
      End If
    End Set
  End Property
  Public Property Poradi() As Short
    Get
      Return DirectCast(Me("Poradi"), Short)
    End Get
    Set(ByVal value As Short)
      If MenimHodnotuPropertky("Poradi", value) Then
        Me("Poradi") = value
      End If
    End Set
  End Property
  Public Property Pouzivat() As Boolean
    Get
      Return DirectCast(Me("Pouzivat"), Boolean)
    End Get
    Set(ByVal value As Boolean)
      If MenimHodnotuPropertky("Pouzivat", value) Then
        Me("Pouzivat") = value
      End If
    End Set
  End Property
  Public Property Vlajka() As Byte()
    Get
      Return DirectCast(Me("Vlajka"), Byte())
    End Get
    Set(ByVal value As Byte())
      If MenimHodnotuPropertky("Vlajka", value) Then
        Me("Vlajka") = value
      End If
    End Set
  End Property
  Public ReadOnly Property Zkratka() As String
    Get
      Return CStr(Me("Zkratka"))
    End Get
  End Property
  Public ReadOnly Property Zmeneno() As Date
    Get
      Return CDate(Me("Zmeneno"))
    End Get
  End Property
  <PopisParametru(102)> Public ReadOnly Property Zmenil() As clsUzivatel
    Get
      Return colUzivatele.DejUzivatele.GetItem(CShort(Me("Zmenil")))
    End Get
  End Property
  Public Property Znacka() As String
    Get
      Return DirectCast(Me("Znacka"), String)
    End Get
    Set(ByVal value As String)
      If MenimHodnotuPropertky("Znacka", value) Then
        If value IsNot Nothing Then
          value = Left(value, mDelky.Znacka)
        End If
        Me("Znacka") = value
      End If
    End Set
  End Property
  Public Property Zruseno() As Date?
    Get
      Return DirectCast(Me("Zruseno"), Nullable(Of Date))
    End Get
    Set(ByVal value As Date?)
      If MenimHodnotuPropertky("Zruseno", value) Then
        Me("Zruseno") = value
      End If
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Changes to the foreign-key column are reported under the UzivatelZrusil property name, and
  ''' every other column keeps its own name.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
    Select Case ColumnName
      Case "IDUzivateleZrusil"
        Return New String() {"UzivatelZrusil"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function
#End Region
  ''' <summary>
  ''' Holds fixed maximum string lengths per column. The Friend constructor keeps creation inside
  ''' this assembly, and mDelky holds the instance.
  ''' </summary>
  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub
    Public ReadOnly Property Zkratka() As Integer
      Get
        Return 3
      End Get
    End Property
    Public ReadOnly Property Nazev() As Integer
      Get
        Return 50
      End Get
    End Property
    Public ReadOnly Property Znacka() As Integer
      Get
        Return 5
      End Get
    End Property
  End Class
End Class
