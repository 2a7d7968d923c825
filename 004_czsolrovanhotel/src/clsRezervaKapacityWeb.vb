' Maps rows of the RezervyKapacityWeb table on the "Hotel" connection to reservation objects. Each
' holds a bed count, a description, a cancellation time, and links to an operation, a room type
' and a cancelling user. Each link is stored as an ID and resolved through that type's shared
' collection. GetLoadParams builds the load settings and then hands them to UpravLoadParams, so
' the shared collection starts with only uncancelled rows. The collection type wraps either a
' filter string or an existing DataTable, and DejVsechnyRezervy builds one limited to rows whose
' Zruseno is empty.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Linq
Imports System.ComponentModel

Public Class clsRezervaKapacityWeb : Inherits DataRowBasedObject

	Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM RezervyKapacityWeb WHERE Zruseno IS NULL"
  End Sub

  Public Overrides ReadOnly Property ToStringP As String
    Get
      ' A record not yet saved shows a fixed resource text. A saved one shows its description, or
      ' an empty string when Popis is null or empty.
      If IsNew Then Return Roos.GRS(3898)
      Return IIf(String.IsNullOrEmpty(Popis), "", Popis)
    End Get
  End Property

 ' Definice všech délek řetezců ve studované třídě 
  Private Shared ReadOnly mDelky As New DelkyRetezcu
 ' Možnost dotazování délek řetezců ve studované třídě
  Public ReadOnly Property MaximalniDelka As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

    Dim ret As New DataRowBasedObject.LoadParams()
    ret.LoadCommandForAllMembers = "SELECT * FROM RezervyKapacityWeb WHERE 1=1"
    ret.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM RezervyKapacityWeb" ' nic nenačti Pro vstup nových záznamů
  ret.PrimaryKeyNameForQuery = "ID"
    ret.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    ret.ConnectionName = "Hotel"
    ret.TableName = "RezervyKapacityWeb"
    ret.HasValue = True
    ret.HasColumnZmenil = True
    ret.HasColumnZmeneno = True
    ret.CollectionName = "colRezervyKapacityWeb"
	    ' Runs last so its values replace the ones set above: initial load becomes the uncancelled
	    ' reservations instead of TOP 0, and the load type becomes LargeOnDemandUpdateIfPossible instead of
	    ' SmallStatic.
	    UpravLoadParams(ret)
    Return ret
  End Function
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Public Sub New()
  End Sub ' konstruktor

  Public ReadOnly Property ID As Short
    Get
      ' The stored value is converted implicitly to Short, which matches the key type of
      ' colRezervyKapacityWeb.
      Return Me("ID")
    End Get
  End Property

  <PopisParametru(64)>
  Public Property ProvozKolej As clsProvoz
    Get
      ' A row without an operation key yields Nothing. Otherwise the key is cast to Short for the
      ' lookup, and the setter clears the link by writing DBNull.Value.
      If Me("IDProvozyKolej") Is Nothing Then Return Nothing
      Return colProvozy.GetItem(CShort(Me("IDProvozyKolej")))
    End Get
    Set(value As clsProvoz)
      If value Is Nothing Then
        Me("IDProvozyKolej") = DBNull.Value
      Else
        Me("IDProvozyKolej") = value.ID
      End If
    End Set
  End Property

  Public Property TypPokoje As clsTypPokoje
    Get
      If Me("IDTypyPokoju") Is Nothing Then Return Nothing
      Return colTypyPokoju.GetItem(CShort(Me("IDTypyPokoju")))
    End Get
    Set(value As clsTypPokoje)
      If value Is Nothing Then
        Me("IDTypyPokoju") = DBNull.Value
      Else
        Me("IDTypyPokoju") = value.ID
      End If
    End Set
  End Property

  <PopisParametru(1430)>
  Public Property UzivatelZrusil As clsUzivatel
    Get
      If Me("IDUzivateleZrusil") Is Nothing Then Return Nothing
      ' Unlike the operation and room type lookups, the key is passed to colUzivatele without a
      ' Short conversion.
      Return colUzivatele.GetItem(Me("IDUzivateleZrusil"))
    End Get
    Set(value As clsUzivatel)
      If value Is Nothing Then
        Me("IDUzivateleZrusil") = DBNull.Value
      Else
        Me("IDUzivateleZrusil") = value.ID
      End If
    End Set
  End Property

  Public Property PocetLuzek As Integer
    Get
      Return Me("PocetLuzek")
    End Get
    Set(value As Integer)
      ' The row is written only when MenimHodnotuPropertky returns True for this property name and
      ' the new value.
      If MenimHodnotuPropertky("PocetLuzek", value) Then Me("PocetLuzek") = value
    End Set
  End Property

  Public Property Popis As String
    Get
      Return Me("Popis")
    End Get
    Set(value As String)
      ' The change check sees the value before it is cut. For example, a 120-character text passes
      ' the check as is, and only its first 100 characters are stored.
      If MenimHodnotuPropertky("Popis", value) Then
        If value IsNot Nothing Then
          value = Strings.Left(value, 100)
        End If
        Me("Popis") = value
      End If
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
      ' The key is read and passed on without the Nothing check that the other user lookup makes.
      Return colUzivatele.GetItem(Me("Zmenil"))
    End Get
  End Property

  Public Property Zruseno As Date?
    Get
      Return Me("Zruseno")
    End Get
    Set(value As Date?)
      If MenimHodnotuPropertky("Zruseno", value) Then Me("Zruseno") = value
    End Set
  End Property

 ' Pokud se název property liší od názvu columnky, pak tohle vrací právě list columnek, které odpovídají dané property !!!
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    ' For example, "IDTypyPokoju" gives {"TypPokoje"}, while "Popis" is returned unchanged as
    ' {"Popis"}.
    Select Case ColumnName
      Case "IDProvozyKolej" : Return New String() {NameOf(ProvozKolej)}
      Case "IDTypyPokoju" : Return New String() {NameOf(TypPokoje)}
      Case "IDUzivateleZrusil" : Return New String() {NameOf(UzivatelZrusil)}
      Case Else : Return New String() {ColumnName}
    End Select
  End Function

  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub
    Public ReadOnly Property Popis As Integer
      Get
        ' This is the same limit of 100 characters that the Popis setter applies when it
        ' truncates.
        Return 100
      End Get
    End Property
  End Class ' DelkyRetezcu

End Class ' clsRezervaKapacityWeb

Public Class colRezervyKapacityWeb : Inherits TableBasedCollection(Of clsRezervaKapacityWeb, Short)
  ''' <summary>
  ''' A single shared instance is built over the base class's SharedDataTable.
  ''' </summary>
  Shared ReadOnly mMyCollection As New colRezervyKapacityWeb(TableBasedCollection(Of clsRezervaKapacityWeb, Short).SharedDataTable)
  Friend Sub New(Where As String)
    MyBase.New(Where)
  End Sub
  Public Shared Function DejVsechnyRezervy() As colRezervyKapacityWeb
    ' Each call creates a new collection whose filter keeps only reservations that have no
    ' cancellation time.
    Return New colRezervyKapacityWeb("Zruseno IS NULL")
  End Function
  Public Sub New(DT As DataTable)
    MyBase.New(DT)
  End Sub
End Class ' colRezervyKapacityWeb
