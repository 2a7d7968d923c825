' Represents one row of BookingSpecialniCeny: a price over a Zacatek–Konec range for a Kapacita
' and a TypOsoby, with a VybraneDny string and cancellation data in Zruseno and UzivatelZrusil.
' GetLoadParams describes the table as SmallStatic. UpravLoadParams, called last, switches it to
' LargeOnDemandUpdateIfPossible and limits both load commands to rows whose Zruseno is NULL, so
' cancelled rows are not loaded. BookingPokojKapacita and BookingRateTypOsoby let callers choose
' linked booking objects, while only the underlying Kapacita and TypOsoby columns are stored.
Imports cz.solrovan.common

Public Class clsBookingSpecialniCena
  Inherits DataRowBasedObject

#Region "Overridable metody"

  ''' <summary>
  ''' ByRef lets these assignments replace the values GetLoadParams set. For example,
  ''' LoadCommandForAllMembers changes from WHERE 1=1 to WHERE Zruseno IS NULL.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM BookingSpecialniCeny WHERE Zruseno IS NULL"
    LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingSpecialniCeny WHERE Zruseno IS NULL"
  End Sub

#End Region

#Region "ToStringP"

  Public Overrides ReadOnly Property ToStringP As String
    Get
      ' A new item returns a text from Roos.GRS instead of its data. Otherwise the result joins
      ' Zacatek-Konec with the Kapacita and TypOsoby names, so both links must resolve to an item.
      If Me.IsNew Then
        Return Roos.GRS(5463)
      Else
        Return Me.Zacatek.ToString & "-" & Me.Konec.ToString & " " & Me.Kapacita.Nazev & ":" & Me.TypOsoby.Nazev
      End If
    End Get
  End Property

#End Region

#Region "Enpoint property"

  Public Property BookingPokojKapacita As clsBookingPokojKapacita
    Get
      ' Derived from Kapacita on every read through colBookingPokojeKapacity; Nothing when no
      ' capacity is set.
      If Me.Kapacita IsNot Nothing Then
        Return colBookingPokojeKapacity.DejBookingPokojKapacita(Me.Kapacita)
      Else
        Return Nothing
      End If
    End Get
    Set(value As clsBookingPokojKapacita)
      ' Only the Kapacita of the given object is kept, so value must not be Nothing. The change is
      ' raised for this property explicitly because it has no column of its own.
      Me.Kapacita = value.Kapacita
      Me.OnPropertyChanged("BookingPokojKapacita")
    End Set
  End Property


  Public Property BookingRateTypOsoby As clsBookingRateTypOsoby
    Get
      If Me.TypOsoby IsNot Nothing Then
        Return colBookingRatesTypyOsob.DejBookingRateTyposoby(Me.TypOsoby)
      Else
        Return Nothing
      End If
    End Get
    Set(value As clsBookingRateTypOsoby)
      ' Follows the same pattern as BookingPokojKapacita: it stores value.TypOsoby, so value must
      ' not be Nothing, then reports this property's change.
      Me.TypOsoby = value.TypOsoby
      Me.OnPropertyChanged("BookingRateTypOsoby")
    End Set
  End Property

#End Region

  Private Shared ReadOnly mDelky As New DelkyRetezcu

  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams

    Dim LoadParams As DataRowBasedObject.LoadParams = Nothing
    LoadParams.LoadCommandForAllMembers = "SELECT * FROM BookingSpecialniCeny WHERE 1=1"
    LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM BookingSpecialniCeny"
    LoadParams.PrimaryKeyNameForQuery = "ID"
    ' UpravLoadParams replaces this with LargeOnDemandUpdateIfPossible.
    LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    LoadParams.ConnectionName = "Hotel"
    LoadParams.TableName = "BookingSpecialniCeny"
    LoadParams.HasValue = True
    LoadParams.HasColumnZmenil = True
    LoadParams.HasColumnZmeneno = True
    LoadParams.CollectionName = "colBookingSpecialniCeny"

    UpravLoadParams(LoadParams)

    Return LoadParams
  End Function

  <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
  Public Sub New()
  End Sub

  Public ReadOnly Property MaximalniDelka As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

  Public Property Cena As Decimal
    Get
      Return CDec(MyBase.Item("Cena"))
    End Get
    Set(value As Decimal)
      If MenimHodnotuPropertky("Cena", value) = False Then Exit Property
      MyBase.Item("Cena") = value
    End Set
  End Property

  Public Property Cena1 As Nullable(Of Decimal)
    Get
      Return CType(MyBase.Item("Cena1"), Nullable(Of Decimal))
    End Get
    Set(value As Nullable(Of Decimal))
      If MenimHodnotuPropertky("Cena1", value) = False Then Exit Property
      MyBase.Item("Cena1") = value
    End Set
  End Property

  Public ReadOnly Property ID As Integer
    Get
      Return CInt(MyBase.Item("ID"))
    End Get
  End Property

  Public Property Kapacita As clsKapacita
    Get
      If MyBase.Item("IDKapacity") Is Nothing Then Return Nothing
      ' colKapacity takes an Integer key here, while TypOsoby and UzivatelZrusil use Short keys.
      Return colKapacity.GetItem(CType(MyBase.Item("IDKapacity"), Integer))
    End Get
    Set(value As clsKapacita)
      If value Is Nothing Then
        MyBase.Item("IDKapacity") = DBNull.Value
      Else
        MyBase.Item("IDKapacity") = value.ID
      End If
    End Set
  End Property
  Public Property TypOsoby As clsTypOsoby
    Get
      If MyBase.Item("IDTypyOsob") Is Nothing Then Return Nothing
      Return colTypyOsob.GetItem(CType(MyBase.Item("IDTypyOsob"), Short))
    End Get
    Set(value As clsTypOsoby)
      If value Is Nothing Then
        MyBase.Item("IDTypyOsob") = DBNull.Value
      Else
        MyBase.Item("IDTypyOsob") = value.ID
      End If
    End Set
  End Property

  Public Property UzivatelZrusil As cz.solrovan.sys.clsUzivatel
    Get
      If MyBase.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
      ' Looked up in colUzivatele; clearing it writes DBNull.Value.
      Return cz.solrovan.sys.colUzivatele.GetItem(CType(MyBase.Item("IDUzivateleZrusil"), Short))
    End Get
    Set(value As cz.solrovan.sys.clsUzivatel)
      If value Is Nothing Then
        MyBase.Item("IDUzivateleZrusil") = DBNull.Value
      Else
        MyBase.Item("IDUzivateleZrusil") = value.ID
      End If
    End Set
  End Property

  Public Property Konec As Date
    Get
      Return CDate(MyBase.Item("Konec"))
    End Get
    Set(value As Date)
      If MenimHodnotuPropertky("Konec", value) = False Then Exit Property
      MyBase.Item("Konec") = value
    End Set
  End Property

  Public Property VybraneDny As String
    Get
      Return CType(MyBase.Item("VybraneDny"), String)
    End Get
    Set(value As String)
      If MenimHodnotuPropertky("VybraneDny", value) = False Then Exit Property
      ' Cut to 20 characters, the length in DelkyRetezcu.VybraneDny.
      If value IsNot Nothing Then value = Left(value, 20)
      MyBase.Item("VybraneDny") = value
    End Set
  End Property

  Public Property Zacatek As Date
    Get
      Return CDate(MyBase.Item("Zacatek"))
    End Get
    Set(value As Date)
      If MenimHodnotuPropertky("Zacatek", value) = False Then Exit Property
      MyBase.Item("Zacatek") = value
    End Set
  End Property

  Public ReadOnly Property Zmeneno As Date
    Get
      Return CDate(MyBase.Item("Zmeneno"))
    End Get
  End Property

  <PopisParametru(102)> Public ReadOnly Property Zmenil As cz.solrovan.sys.clsUzivatel
    Get
      Return cz.solrovan.sys.colUzivatele.GetItem(CType(MyBase.Item("Zmenil"), Short))
    End Get
  End Property
  ''' <summary>
  ''' Rows that have a Zruseno value are left out by both load commands set in UpravLoadParams.
  ''' </summary>
  Public Property Zruseno As Nullable(Of Date)
    Get
      Return CType(MyBase.Item("Zruseno"), Nullable(Of Date))
    End Get
    Set(value As Nullable(Of Date))
      If MenimHodnotuPropertky("Zruseno", value) = False Then Exit Property
      MyBase.Item("Zruseno") = value
    End Set
  End Property

  ''' <summary>
  ''' Maps each foreign-key column to its object property, so change reports name Kapacita, TypOsoby
  ''' or UzivatelZrusil instead of the ID column.
  ''' </summary>
  Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()

    Select Case ColumnName
      Case "IDKapacity"
        Return New String() {"Kapacita"}
      Case "IDTypyOsob"
        Return New String() {"TypOsoby"}
      Case "IDUzivateleZrusil"
        Return New String() {"UzivatelZrusil"}
      Case Else
        Return New String() {ColumnName}
    End Select

  End Function


  ''' <summary>
  ''' Holds the only length limit this class cuts strings to.
  ''' </summary>
  Public Class DelkyRetezcu

    Public ReadOnly Property VybraneDny As Integer
      Get
        Return 20
      End Get
    End Property

    Friend Sub New()
    End Sub

  End Class

End Class
