Imports cz.solrovan.common
Imports cz.solrovan.common.DataRowBasedObject
Imports cz.solrovan.common.clsSQLDatabase

Public Class clsRegion
  Inherits DataRowBasedObject
  ''' <summary>
  ''' Called at the end of GetLoadParams, so the single-instance load type and the full initial
  ''' load here replace the TOP 0 values set there.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Regiony"
  End Sub
  Private Shared ReadOnly mDelky As New DelkyRetezcu

  Protected Overrides Function GetLoadParams() As LoadParams
    Dim LoadParams As New LoadParams
    With LoadParams
      .LoadCommandForAllMembers = "SELECT * FROM Regiony WHERE 1=1"
      .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Regiony"
      .PrimaryKeyNameForQuery = "ID"
      .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
      .ConnectionName = "System"
      .TableName = "Regiony"
      .HasValue = True
      ' The Regiony table has no Zmenil or Zmeneno column.
      .HasColumnZmenil = False
      .HasColumnZmeneno = False
      .CollectionName = "colRegiony"
    End With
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

  ''' <summary>
  ''' Vrací unikátní ID.
  ''' </summary>
  Public ReadOnly Property ID As Short
    Get
      Return Me("ID")
    End Get
  End Property

  ''' <summary>
  ''' Vrací nebo nastavuje zobrazovací pořadí.
  ''' </summary>
  Public Property Poradi As Nullable(Of Short)
    Get
      Return Me("Poradi")
    End Get
    Set(value As Short?)
      ' When MenimHodnotuPropertky returns False, the setter ends without writing.
      If Not Me.MenimHodnotuPropertky("Poradi", value) Then Exit Property
      Me("Poradi") = value
    End Set
  End Property

  ''' <summary>
  ''' Vrací nebo nastavuje region hledání.
  ''' </summary>
  Public Property Region As String
    Get
      Return Me("Region")
    End Get
    Set(value As String)
      If Not Me.MenimHodnotuPropertky("Region", value) Then Exit Property
      If value IsNot Nothing Then
        ' Longer input is cut to MaximalniDelka.Region characters, which is 50.
        If Me.MaximalniDelka.Region < value.Length Then value = Left(value, Me.MaximalniDelka.Region)
      End If
      Me("Region") = value
    End Set
  End Property


  ''' <summary>
  ''' Obsahuje omezení vlastností objektu na maxiimální délku řetězce, která jsou dána databází
  ''' </summary>
  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' clsRegion.Region - region hledání
    ''' </summary>
    Public ReadOnly Property Region As Integer
      Get
        Return 50
      End Get
    End Property
  End Class

End Class

Public Class colRegiony
  Inherits TableBasedCollection(Of clsRegion, Short)
  ''' <summary>
  ''' Built once, when the class is first initialized, from the shared table. DejRegiony always
  ''' returns this same instance.
  ''' </summary>
  Private Shared ReadOnly mMyCOllection As colRegiony = New colRegiony(SharedDataTable)
  Public Shared ReadOnly Property DejRegiony() As colRegiony
    Get
      Return mMyCOllection
    End Get
  End Property
  Public Sub New(ByVal DT As DataTable)
    MyBase.New(DT)
  End Sub
End Class
