Imports cz.solrovan.common
Imports cz.solrovan.common.DataRowBasedObject
Imports cz.solrovan.common.clsSQLDatabase
Imports System.Text
Imports System.ComponentModel

''' <summary>Třída pro přístup k PSČ.</summary>
Public Class clsPSC
  Inherits DataRowBasedObject
  ''' <summary>
  ''' Formats the stored code by the country's pattern, where each # takes the next digit. Pattern
  ''' "### ##" and stored "11000" give "110 00".
  ''' </summary>
  Public Property PSCSFormatem As String
    Get
      ' An empty or Nothing code is shown as "".
      If String.IsNullOrEmpty(Me.PSC) Then
        Return ""
      End If
      Dim lFormat As String
      ' With no country or no pattern, the stored value is shown unchanged.
      If CastObce?.Obec.Stat Is Nothing OrElse String.IsNullOrEmpty(CastObce.Obec.Stat.FormatPSC) Then
        Return Me.PSC
      Else
        lFormat = CastObce.Obec.Stat.FormatPSC
      End If
      ' A pattern with any character other than #, '.', '-' or a space throws FormatException.
      If Not jeValidniFormatPSC(lFormat) Then Throw New FormatException("Neplatný formát formátu PSČ.")

      'jestli je PSČ ve valídním formátu, tak ho převedeme na tvar podle lFormatu:
      'nejprve odstraním veškeré oddělovací znaky, které vůbec nevím, kde ve formátu PSČ z v něm budou:
      Dim lPSC As String = Me.PSC.Replace(".", "").Replace("-", "").Replace(" ", "")
      ' The code is compared with the number of # placeholders in the pattern.
      If lPSC.Length <= lFormat.Count(Function(lZnak As Char) lZnak = "#"c) Then
        Dim lFPSC As String = ""
        Dim lIndexPSC As Integer = 0
        For lIndexFormat As Integer = 0 To lFormat.Length - 1
          Select Case lFormat(lIndexFormat)
            Case "#"c
              ' Too few digits for the pattern returns the stored value rather than a partial
              ' result. Pattern "### ##" and "1100" give "1100".
              If lIndexPSC >= lPSC.Length Then
                Return PSC
              End If
              lFPSC &= lPSC(lIndexPSC)
              lIndexPSC += 1
            Case " "c
              lFPSC &= " "
            Case "."c
              lFPSC &= "."
            Case "-"c
              lFPSC &= "-"
            Case Else
              ' Not reached when the check above has passed.
              Debug.Assert(False, "Neznám oddělovací znak.")
          End Select
        Next
        Return lFPSC
      Else
        'délka PSČ větší než formát, uměle ho zháčkuju:
        Return lPSC
      End If
    End Get
    Set(value As String)
      'Do případných oddělovacích znaků ve formátu PSČ se nijak nevyznám, takže PSČ raději před uložením zbavím formátu:
      Me.PSC = value?.Replace(".", "").Replace("-", "").Replace(" ", "")
    End Set
  End Property

  Private Function jeValidniFormatPSC(ByVal format As String) As Boolean
    ' A Nothing pattern counts as valid.
    If format Is Nothing Then Return True
    Return format.All(Function(lZnak As Char) "#.- ".Contains(CStr(lZnak)))
  End Function

  ''' <summary>
  ''' PSCSFormatem is derived from PSC, so a change of PSC also reports PSCSFormatem as changed.
  ''' </summary>
  Private Sub clsPSC_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles MyBase.PropertyChanged
    If e.PropertyName = "PSC" Then
      Me.OnPropertyChanged("PSCSFormatem")
    End If
  End Sub

  Public Overrides ReadOnly Property ToStringP As String
    Get
      Return Me.PSCSFormatem
    End Get
  End Property


  Private Shared ReadOnly mDelky As New DelkyRetezcu

  Protected Overrides Function GetLoadParams() As LoadParams
    Dim LoadParams As New LoadParams
    With LoadParams
      .LoadCommandForAllMembers = "SELECT * FROM PSC WHERE 1=1"
      ' TOP 0 returns only the column schema, with no rows.
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM PSC"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
      .ConnectionName = "System"
      .TableName = "PSC"
      .HasValue = True
      .HasColumnZmenil = True
      .HasColumnZmeneno = True
      .CollectionName = "colPSC"
    End With
    ' Runs last, so an override can replace any value set above.
    UpravLoadParams(LoadParams)
    Return LoadParams
  End Function

  ''' <summary>
  ''' Konstruktor třídy. NESMÍ SE POUŽÍT, JE POUZE JAKO VEŘEJNÝ, ABY NA NĚJ MOHLA NAVÁZAT KOLEKCE. Vždy je nutno použít tovární metodu GetItem kolekce.
  ''' </summary>
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Public Sub New()
  End Sub


  ''' <summary>
  ''' Vrací omezení vlastnsotí objektu na maxiimální délku řetězce, která jsou dána databází
  ''' </summary>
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

  Public Property CastObce As clsCastObce
    Get
      If Me("IDCastiObce") Is Nothing Then
        Return Nothing
      End If
      Return colCastiObce.GetItem(Me("IDCastiObce"))
    End Get
    Set(value As clsCastObce)
      If value Is Nothing Then
        ' A missing part of town is stored as DBNull.
        Me("IDCastiObce") = System.DBNull.Value
      Else
        Me("IDCastiObce") = value.ID
      End If
    End Set
  End Property

  ''' <summary>PSČ adresy</summary>
  Public Property PSC As String
    Get
      Return Me("PSC")
    End Get
    Set(value As String)
      ' When MenimHodnotuPropertky returns False, the setter ends without writing.
      If Not Me.MenimHodnotuPropertky("PSC", value) Then Exit Property
      If value IsNot Nothing Then
        ' Longer input is cut to MaximalniDelka.PSC characters. A 12-character value keeps its
        ' first 10.
        If Me.MaximalniDelka.PSC < value.Length Then value = Left(value, Me.MaximalniDelka.PSC)
      End If
      Me("PSC") = value
    End Set
  End Property


  ''' <summary>
  ''' Vrací datum poslední modifikace záznamu o PSČ.
  ''' </summary>
  Public ReadOnly Property Zmeneno As Date
    Get
      Return CDate(Me("Zmeneno"))
    End Get
  End Property

  ''' <summary>
  ''' Vrací jméno uživatele, který provedl poslední modifikaci záznamu o PSČ.
  ''' </summary>
  <PopisParametru(102)>
  Public ReadOnly Property Zmenil As clsUzivatel
    Get
      Return colUzivatele.GetItem(Me("Zmenil"))
    End Get
  End Property


  ''' <summary>
  ''' Maps a column to the properties it feeds, so a change of IDCastiObce is reported as a change
  ''' of CastObce.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
    Select Case ColumnName
      Case "IDCastiObce"
        Return New String() {"CastObce"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function
  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub

    Public ReadOnly Property PSC As Integer
      Get
        Return 10
      End Get
    End Property
  End Class
End Class

Public Class colPSC
  Inherits TableBasedCollection(Of clsPSC, Integer)

  ''' <summary>
  ''' Vrátí PSČ splňující naplněné ZacatekXXX vyhledávací kritéria. Jestli jsou hodnoty prázdné nebo Nothing, pak se ta podmínka neuplatní. Jestli všechny mají
  ''' Nothing, pak vrací všechny PSČ.
  ''' </summary>
  Public Shared Function ObcePodlePSCAObce(ByVal ZacatekPSC As String, ByVal ZacatekObce As String, ByVal ZacatekCastiObce As String,
                                           ByVal Stat As clsStat) As colPSC
    Dim lSQL As New StringBuilder
    lSQL.AppendLine("SELECT DISTINCT PSC.*")
    lSQL.AppendLine("FROM Obce O")
    lSQL.AppendLine("INNER JOIN CastiObce CO ON CO.IDObce=O.ID ")
    lSQL.AppendLine("INNER JOIN PSC ON PSC.IDCastiObce=CO.ID ")
    Dim lWhere As New List(Of String)
    If Not String.IsNullOrEmpty(ZacatekPSC) Then
      lWhere.Add("PSC.PSC LIKE " & NotNull(ZacatekPSC & "%"))
    End If
    If Not String.IsNullOrEmpty(ZacatekObce) Then
      lWhere.Add("O.Mesto LIKE " & NotNull(ZacatekObce & "%"))
    End If
    If Not String.IsNullOrEmpty(ZacatekCastiObce) Then
      lWhere.Add("CO.Nazev LIKE " & NotNull(ZacatekCastiObce & "%"))
    End If
    If Not Stat Is Nothing Then
      lWhere.Add("IDStaty=" & NotNull(Stat.ID))
    End If
    ' With no criteria, the WHERE clause is left out.
    If lWhere.Count > 0 Then
      lSQL.AppendLine("WHERE " & String.Join(" AND ", lWhere))
    End If

    Dim lDT As DataTable = GetDatabase("System").SQL(lSQL.ToString)


    Return New colPSC(lDT)
  End Function

  Public Shared Function PSC(ByVal CastObce As clsCastObce) As colPSC
    ' CastObce must not be Nothing, because its ID is read directly.
    Return New colPSC(GetDatabase("System").SQL("SELECT * FROM PSC WHERE IDCastiObce=" & NotNull(CastObce.ID)))
  End Function

  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub
End Class
