' Represents one row of the BookingRezervaceObjednavky table as an object. Every property reads or
' writes a column through the base class's Item, and the setters for plain columns first call
' MenimHodnotuPropertky and skip the write when it returns False. GetLoadParams describes the
' table and connection, then hands the parameters to UpravLoadParams, whose assignments win
' because it runs last. Code and foreign-key columns are exposed as enum values or objects, and
' TranslateColumnNameToProperty tells the base class which property names a column change affects.
' String setters cut values to the lengths published through MaximalniDelka.
Imports System.Collections.ObjectModel

Public Class clsBookingRezervaceObjednavka
  Inherits cz.solrovan.common.DataRowBasedObject

#Region "Overridable metody"

  ''' <summary>
  ''' Runs at the end of GetLoadParams and replaces its initial load command, so the initial load
  ''' reads every row instead of SELECT TOP 0, which returns only the table shape. ByRef lets these
  ''' changes reach the LoadParams that GetLoadParams returns.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM BookingRezervaceObjednavky"
  End Sub

#End Region

  ''' <summary>
  ''' One DelkyRetezcu shared by all instances; its numbers equal the Left limits used in the string
  ''' setters.
  ''' </summary>
  Private Shared ReadOnly mDelky As New DelkyRetezcu

  Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
    ' Starts from the default LoadParams value and fills it field by field.
    Dim LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams = Nothing
    LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingRezervaceObjednavky WHERE 1=1"
    LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM BookingRezervaceObjednavky"
    LoadParams.PrimaryKeyNameForQuery = "ID"
    LoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    LoadParams.ConnectionName = "Hotel"
    LoadParams.TableName = "BookingRezervaceObjednavky"
    LoadParams.HasValue = True
    ' Both flags are False here, and this class has no Zmenil or Zmeneno property, unlike the
    ' other booking classes.
    LoadParams.HasColumnZmenil = False
    LoadParams.HasColumnZmeneno = False
    LoadParams.CollectionName = "colBookingRezervaceObjednavky"
    ' Called last so the class-specific values override the ones set above.
    UpravLoadParams(LoadParams)
    Return LoadParams
  End Function

  ''' <summary>
  ''' The Obsolete attribute makes direct calls raise a compiler warning. Its message asks for items
  ''' to be taken from the collection's GetItem, while the collection still needs this parameterless
  ''' constructor.
  ''' </summary>
  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Public Sub New()
  End Sub

  Public ReadOnly Property MaximalniDelka As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property


  Public Property CelkovaCena As Decimal
    Get
      Return CType(MyBase.Item("CelkovaCena"), Decimal)
    End Get
    Set(value As Decimal)
      If MenimHodnotuPropertky("CelkovaCena", value) = False Then Exit Property
      MyBase.Item("CelkovaCena") = value
    End Set
  End Property


  Public Property CenaStorno As Nullable(Of Decimal)
    Get
      Return CType(MyBase.Item("CenaStorno"), Nullable(Of Decimal))
    End Get
    Set(value As Nullable(Of Decimal))
      If MenimHodnotuPropertky("CenaStorno", value) = False Then Exit Property
      MyBase.Item("CenaStorno") = value
    End Set
  End Property


  Public Property CisloKarty As String
    Get
      Return CType(MyBase.Item("CisloKarty"), String)
    End Get
    Set(value As String)
      ' MenimHodnotuPropertky sees the value before it is cut. Left returns the whole string when
      ' it is shorter than the limit, so a 200-character number is stored as its first 128
      ' characters.
      If MenimHodnotuPropertky("CisloKarty", value) = False Then Exit Property
      If value IsNot Nothing Then value = Left(value, 128)
      MyBase.Item("CisloKarty") = value
    End Set
  End Property


  Public Property CisloVydaniKarty As String
    Get
      Return CType(MyBase.Item("CisloVydaniKarty"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("CisloVydaniKarty", value) = False Then Exit Property
      If value IsNot Nothing Then value = Left(value, 50)
      MyBase.Item("CisloVydaniKarty") = value
    End Set
  End Property


  Public Property CvcKarty As String
    Get
      Return CType(MyBase.Item("CvcKarty"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("CvcKarty", value) = False Then Exit Property
      If value IsNot Nothing Then value = Left(value, 128)
      MyBase.Item("CvcKarty") = value
    End Set
  End Property


  Public Property DatumPlatnostiKarty As String
    Get
      Return CType(MyBase.Item("DatumPlatnostiKarty"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("DatumPlatnostiKarty", value) = False Then Exit Property
      If value IsNot Nothing Then value = Left(value, 10)
      MyBase.Item("DatumPlatnostiKarty") = value
    End Set
  End Property


  Public ReadOnly Property ID As Integer
    Get
      Return CInt(MyBase.Item("ID"))
    End Get
  End Property


  Public Property IDBookingRezervace As Integer
    Get
      Return CInt(MyBase.Item("IDBookingRezervace"))
    End Get
    Set(value As Integer)
      If MenimHodnotuPropertky("IDBookingRezervace", value) = False Then Exit Property
      MyBase.Item("IDBookingRezervace") = value
    End Set
  End Property


  Public ReadOnly Property kStavyRezervace As ReadOnlyCollection(Of cz.solrovan.sys.clsPopisEnumu(Of StavyRezervace))
    Get
      ' Returns the state descriptions held by colStavyRezervace, which StavyRezervacePopis
      ' searches.
      Return colStavyRezervace.DejKolekci
    End Get
  End Property


  Public ReadOnly Property StavyRezervacePopis As String
    Get
      ' SingleOrDefault yields Nothing when no entry has the current state's ID, which gives an
      ' empty string, and it throws if two entries share that ID.
      Dim pol = kStavyRezervace.SingleOrDefault(Function(f) f.ID = Me.IDkStavyRezervace)
      If pol IsNot Nothing Then Return pol.Popis Else Return ""
    End Get
  End Property


  Public Property IDkStavyRezervace As StavyRezervace
    Get
      ' The column holds the state as a single character (DelkyRetezcu.IDkStavyRezervace is 1).
      ' Asc turns that character back into its code, so a state of value 3 is stored as Chr(3) and
      ' read back as 3.
      Return CByte(Asc(MyBase.Item("IDkStavyRezervace")))
    End Get
    Set(value As StavyRezervace)
      ' Unlike the other setters, this one writes the column without a MenimHodnotuPropertky call.
      MyBase.Item("IDkStavyRezervace") = Chr(CInt(value))
    End Set
  End Property


  Public Property Objednavka As cz.solrovan.sys.clsObjednavka
    Get
      ' Returns Nothing when the IDObjednavky item is Nothing. Otherwise every read looks the
      ' order up again in colObjednavky by its Integer ID.
      If MyBase.Item("IDObjednavky") Is Nothing Then Return Nothing
      Return cz.solrovan.sys.colObjednavky.GetItem(CType(MyBase.Item("IDObjednavky"), Integer))
    End Get
    Set(value As cz.solrovan.sys.clsObjednavka)
      If value Is Nothing Then
        ' Clearing the order stores DBNull.Value in the column.
        MyBase.Item("IDObjednavky") = DBNull.Value
      Else
        MyBase.Item("IDObjednavky") = value.ID
      End If
    End Set
  End Property


  Public Property Poznamky As String
    Get
      Return CType(MyBase.Item("Poznamky"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("Poznamky", value) = False Then Exit Property
      ' Notes are cut to 255 characters, so a 300-character note keeps its first 255.
      If value IsNot Nothing Then value = Left(value, 255)
      MyBase.Item("Poznamky") = value
    End Set
  End Property


  Public Property TypKarty As String
    Get
      Return CType(MyBase.Item("TypKarty"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("TypKarty", value) = False Then Exit Property
      If value IsNot Nothing Then value = Left(value, 50)
      MyBase.Item("TypKarty") = value
    End Set
  End Property


  Public Property VernostneID As String
    Get
      Return CType(MyBase.Item("VernostneID"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("VernostneID", value) = False Then Exit Property
      If value IsNot Nothing Then value = Left(value, 20)
      MyBase.Item("VernostneID") = value
    End Set
  End Property


  Public Property ZacatekPlatnostiKarty As String
    Get
      Return CType(MyBase.Item("ZacatekPlatnostiKarty"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("ZacatekPlatnostiKarty", value) = False Then Exit Property
      If value IsNot Nothing Then value = Left(value, 10)
      MyBase.Item("ZacatekPlatnostiKarty") = value
    End Set
  End Property


  Public Property Zadano As Date
    Get
      Return CDate(MyBase.Item("Zadano"))
    End Get
    Set(value As Date)
      If MenimHodnotuPropertky("Zadano", value) = False Then Exit Property
      MyBase.Item("Zadano") = value
    End Set
  End Property


  ''' <summary>
  ''' Maps a changed column to the property names the base class should report. A state change also
  ''' affects StavyRezervacePopis, and the IDObjednavky column is reported as Objednavka.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
    Select Case ColumnName
      Case "IDkStavyRezervace"
        Return New String() {"IDkStavyRezervace", "StavyRezervacePopis"}
      Case "IDObjednavky"
        Return New String() {"Objednavka"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function

  ''' <summary>
  ''' Maximum column lengths, exposed through MaximalniDelka. Each value equals the Left limit in
  ''' the matching setter, and IDkStavyRezervace is the one-character state code.
  ''' </summary>
  Public Class DelkyRetezcu

    Public ReadOnly Property IDkStavyRezervace As Integer
      Get
        Return 1
      End Get
    End Property

    Public ReadOnly Property TypKarty As Integer
      Get
        Return 50
      End Get
    End Property

    Public ReadOnly Property CisloKarty As Integer
      Get
        Return 128
      End Get
    End Property

    Public ReadOnly Property CvcKarty As Integer
      Get
        Return 128
      End Get
    End Property

    Public ReadOnly Property DatumPlatnostiKarty As Integer
      Get
        Return 10
      End Get
    End Property

    Public ReadOnly Property CisloVydaniKarty As Integer
      Get
        Return 50
      End Get
    End Property

    Public ReadOnly Property ZacatekPlatnostiKarty As Integer
      Get
        Return 10
      End Get
    End Property

    Public ReadOnly Property VernostneID As Integer
      Get
        Return 20
      End Get
    End Property

    Public ReadOnly Property Poznamky As Integer
      Get
        Return 255
      End Get
    End Property

    ''' <summary>
    ''' Friend allows instances only inside this assembly, as with the shared mDelky.
    ''' </summary>
    Friend Sub New()
    End Sub
  End Class

End Class
