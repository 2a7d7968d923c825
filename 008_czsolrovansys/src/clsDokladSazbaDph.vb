Imports cz.solrovan.common
''' <summary>
''' Záznam o sazbách a hodnotách DPH zvlášť pro každou sazbu v daném dokladu.
''' Tento objekt neřeší výpočet upozornění DPH, tržby přenesené, ad. To by mělo být v doplňku pro nějakou firmu.
''' </summary>
''' <remarks></remarks>
Public Class clsDokladSazbaDph
  Inherits DataRowBasedObject

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
    Dim l As New LoadParams
    l.LoadCommandForAllMembers = "SELECT * FROM DokladySazbyDph WHERE 1=1"
    l.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM DokladySazbyDph"
    l.PrimaryKeyNameForQuery = "ID"
    l.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    l.ConnectionName = "System"
    l.TableName = "DokladySazbyDph"
    l.HasValue = True
    l.HasColumnZmenil = True
    l.HasColumnZmeneno = True
    l.CollectionName = "colDokladySazbyDph"
    UpravLoadParams(l)
    Return l
  End Function

  ''' <summary>
  ''' Nedělat ! Použij metodu GetItem této třídy.
  ''' </summary>
  ''' <remarks></remarks>
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
  Public Sub New()
  End Sub

  Public Property BezDPH() As Decimal
    Get
      Return CDec(Item("BezDPH"))
    End Get
    Set(ByVal value As Decimal)
      If Not MenimHodnotuPropertky("BezDPH", value) Then Exit Property
      Item("BezDPH") = value
    End Set
  End Property

  ''' <summary>
  ''' ID řádku kniha, ke kterému tento výpočet patří
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property ID() As Integer
    Get
      Return CInt(Item("ID"))
    End Get
  End Property

  ''' <summary>
  ''' ID Dokladu, s kterým je tento řádek napárován 
  ''' </summary>
  ''' <remarks></remarks>
  Public Property Doklad() As clsDoklad
    Get
      ' A missing link gives Nothing rather than an exception.
      If Me("IDDoklady") Is Nothing Then Return Nothing
      Return TableBasedCollection(Of clsDoklad, Integer).GetItem(CInt(Me("IDDoklady")))
    End Get
    Set(ByVal value As clsDoklad)
      If value Is Nothing Then
        ' Clearing the link stores DBNull, not Nothing.
        Me("IDDoklady") = DBNull.Value
      Else
        ' Only the ID is stored. The getter resolves the document again through the shared
        ' collection on every read.
        Me("IDDoklady") = value.ID
      End If
    End Set
  End Property

  Public Property SazbaDPH() As Byte
    Get
      ' Stored as Byte, so the rate must fit in 0–255.
      Return CByte(Me("SazbaDPH"))
    End Get
    Set(ByVal value As Byte)
      If Not MenimHodnotuPropertky("SazbaDPH", value) Then Exit Property
      Me("SazbaDPH") = value
    End Set
  End Property

  Public Property SDPH() As Decimal
    Get
      Return CDec(Me("SDPH"))
    End Get
    Set(ByVal value As Decimal)
      If Not MenimHodnotuPropertky("SDPH", value) Then Exit Property
      Me("SDPH") = value
    End Set
  End Property

  Public ReadOnly Property Zmeneno() As Date
    Get
      Return _
                CDate(Me("Zmeneno"))
    End Get
  End Property

  <PopisParametru(102)> _
  Public ReadOnly Property Zmenil() As clsUzivatel
    Get
      Return _
                TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
    End Get
  End Property

  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    Select Case ColumnName
      Case "IDDoklady"
        ' A change of IDDoklady is reported under the Doklad property name.
        Return New String() {"Doklad"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function

End Class

''' <summary>
''' Kolekce záznamů o sazbách DPH
''' </summary>
''' <remarks></remarks>
Public Class colDokladySazbyDph
  Inherits TableBasedCollection(Of clsDokladSazbaDph, Integer)
  ''' <summary>
  ''' Vygeneruje DataTable pro výpis výsledků výpočtu dokladu v Kontrole
  ''' </summary>
  ''' <remarks>Vrací instanci čerstvé kolekce</remarks>
  Public Shared Function DejSazby(ByVal Doklad As clsDoklad) As colDokladySazbyDph
    ' Returns a new collection on each call, so changes in one returned instance do not appear in
    ' another.
    Return New colDokladySazbyDph(SystemDB.DejDokladSazby(Doklad))
  End Function

  Public Sub New(ByVal DT As System.Data.DataTable)
    MyBase.New(DT)
  End Sub

End Class
