' Represents one row of the Obce table, made up of a town name, an optional state, an optional Kod
' and its town parts. SaveMe quietly skips a record that has a Kod, so only records without one
' are written. The initial load fetches no rows, and towns come in on demand through the shared
' collection.
Imports cz.solrovan.common

Public Class clsObec
  Inherits DataRowBasedObject

#Region "Németanes"
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    ' This TOP 0 initial load is the same as the one in GetLoadParams, so the shared table starts
    ' empty.
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible 'Kvůli velkému objemu
    LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Obce"
  End Sub

  Public Overrides ReadOnly Property ToStringP() As String
    Get
      ' A new record shows a fixed text from Roos.GRS. Otherwise the state's code follows in
      ' brackets when there is one, so Mesto "X" with Stat.Kod "YY" gives "X [YY]", and with no
      ' state just "X".
      If Me.IsNew Then Return Roos.GRS(3736)
      Dim Str As String = Mesto
      If Stat IsNot Nothing AndAlso Stat.Kod IsNot Nothing Then Str &= " [" & Stat.Kod & "]"
      Return Str
    End Get
  End Property
#End Region

  Public ReadOnly Property UmoznitZmenu As Boolean
    Get
      ' True only when Kod is Nothing, and SaveMe depends on it.
      Return Kod Is Nothing
    End Get
  End Property

  ''' <summary>
  ''' Saving a record that has a Kod does nothing and raises no error, so SaveMe alone does not tell
  ''' callers whether anything was written.
  ''' </summary>
  Public Overrides Sub SaveMe()
    'Záznamy ze země jsou jen pro čtení
    If UmoznitZmenu Then MyBase.SaveMe()
  End Sub

#Region "Objekty"
  ReadOnly Property CastiObce() As colCastiObce
    Get
      ' A new record returns Nothing. Otherwise colCastiObce is asked again on every read, because
      ' nothing is cached here.
      If Not IsNew Then
        Return colCastiObce.NactiCastiObce(Me)
      Else
        Return Nothing
      End If
    End Get
  End Property
#End Region
#Region "Knihovní funkce"
#End Region
#Region "Přímé funkce"
  Private Shared ReadOnly mDelky As New DelkyRetezcu
#End Region
#Region "Spec.func."
#End Region
#Region "Interfaces"
#End Region
#Region "DB"
  Protected Overrides Function GetLoadParams() As LoadParams
    Dim L As New LoadParams
    L.LoadCommandForAllMembers = "SELECT * FROM Obce WHERE 1=1"
    L.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Obce"
    L.PrimaryKeyNameForQuery = "ID"
    L.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    L.ConnectionName = "System"
    L.TableName = "Obce"
    L.HasValue = True
    L.HasColumnZmenil = True
    L.HasColumnZmeneno = True
    L.CollectionName = "colObce"
    UpravLoadParams(L)
    Return L
  End Function

  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Sub New()
  End Sub
#End Region
#Region "Vrstva vlastností"
  Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

#Region " Sloupce DB "
  Public ReadOnly Property ID() As Integer
    Get
      ' The Integer key matches colObce, a TableBasedCollection(Of clsObec, Integer), unlike the
      ' Short keys of currencies and modules.
      Return CInt(Me("ID"))
    End Get
  End Property
  Public Property Stat() As clsStat
    Get
      ' The state key is read as Short for colStaty, and a Nothing column means no state.
      If Me("IDStaty") Is Nothing Then Return Nothing Else Return colStaty.DejStaty.GetItem(CShort(Me("IDStaty")))
    End Get
    Set(ByVal value As clsStat)
      If value Is Nothing Then
        Me("IDStaty") = DBNull.Value
      Else
        Me("IDStaty") = value.ID
      End If
    End Set
  End Property
  Public Property Kod() As Integer?
    Get
      Return DirectCast(Me("Kod"), Nullable(Of Integer))
    End Get
    Set(ByVal value As Integer?)
      If MenimHodnotuPropertky("Kod", value) Then
        Me("Kod") = value
      End If
    End Set
  End Property
  Public Property Mesto() As String
    Get
      Return DirectCast(Me("Mesto"), String)
    End Get
    Set(ByVal value As String)
      If MenimHodnotuPropertky("Mesto", value) Then
        If value IsNot Nothing Then
          value = Left(value, mDelky.Mesto)
        End If
        Me("Mesto") = value
      End If
    End Set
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
#End Region

  ''' <summary>
  ''' Reports changes of IDStaty under the Stat property name.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
    Select Case ColumnName
      Case "IDStaty"
        Return New String() {"Stat"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function
#End Region
  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub
    Public ReadOnly Property Mesto() As Integer
      Get
        Return 50
      End Get
    End Property
  End Class
End Class
