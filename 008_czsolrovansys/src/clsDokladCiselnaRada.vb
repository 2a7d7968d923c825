Imports System.Collections.ObjectModel
Imports cz.solrovan.common
''' <summary>
''' Jedna číselná řada: soubor pravidel, podle kterých se generují nová čísla dokladů daného typu, které nemají ručně zadaná čísla.
''' </summary>
''' <remarks>Číselné řady se váží k určitému typu dokladu a mají zadaný čas, odkdy dané čísle řady platí.</remarks>
Public Class clsDokladCiselnaRada
  Inherits DataRowBasedObject
  ''' <summary>
  ''' GetLoadParams calls this last, so these values replace the ones set there. The initial load
  ''' reads the whole table instead of TOP 0.
  ''' </summary>
  Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
    LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
    LoadParams.LoadCommandForInitialLoad = "SELECT * FROM DokladyCiselneRady WHERE 1=1"
  End Sub

  ''' <summary>
  ''' Zobrazí jeden prvek v novém snímku. 
  ''' </summary>
  ''' <remarks>Je to proto, abych tímhle příkazem šlo dělat na jakémkoli prvku v kolekci zpracovávaném v datagridu.</remarks>
  Public ReadOnly Property ZobrazVNovemOkneCommand As System.Windows.Input.ICommand
    Get
      ' A new command is created on every read of the property.
      Return New clsGenericCommand(Sub() clsJadroISKAM.GetJadro.ZobrazOkno(URL, True))
    End Get
  End Property

  ''' <summary>
  ''' Popis prvku v kolekci
  ''' </summary>
  ''' <remarks></remarks>
  Public Overrides ReadOnly Property ToStringP() As String
    Get
      Return TypyDokladuPopis
    End Get
  End Property

  ''' <summary>
  ''' One shared instance serves all number series.
  ''' </summary>
  Private Shared ReadOnly mDelky As New DelkyRetezcu
  Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
    Dim l As New LoadParams
    l.LoadCommandForAllMembers = "SELECT * FROM DokladyCiselneRady WHERE 1=1"
    l.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM DokladyCiselneRady"
    l.PrimaryKeyNameForQuery = "ID"
    l.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
    l.ConnectionName = "System"
    l.TableName = "DokladyCiselneRady"
    l.HasValue = True
    l.HasColumnZmenil = True
    l.HasColumnZmeneno = True
    l.CollectionName = "colDokladyCiselneRady"
    ' Must stay the last step, so the overrides in UpravLoadParams take effect.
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

  ''' <summary>
  ''' Konstanty popisující maximální délky textových polí
  ''' </summary>
  ''' <remarks></remarks>
  Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
    Get
      Return mDelky
    End Get
  End Property

  Public Property Format() As String
    Get
      Return _
                CStr(Me.Item("Format"))
    End Get
    Set(ByVal value As String)
      If Not MenimHodnotuPropertky("Format", value) Then Exit Property
      If Not value Is Nothing Then
        ' Truncated to 50 characters, the same limit as DelkyRetezcu.Format; change both together.
        ' The change check above sees the value before truncation.
        value = Left(value, 50)
      End If
      Me("Format") = value
    End Set
  End Property

  Public ReadOnly Property ID() As Integer
    Get
      Return _
                CInt(Me("ID"))
    End Get
  End Property

  Public ReadOnly Property kTypyDokladu() As ReadOnlyCollection(Of clsPopisEnumu(Of TypyDokladu))
    Get
      Return colTypyDokladu.DejKolekci
    End Get
  End Property

  Public ReadOnly Property TypyDokladuPopis As String
    Get
      ' An unknown type gives an empty description. Two descriptions with the same ID make
      ' SingleOrDefault throw.
      Dim x As clsPopisEnumu(Of TypyDokladu) = kTypyDokladu.SingleOrDefault(Function(f) f.ID = IDkTypyDokladu)
      If x Is Nothing Then Return ""
      Return x.Popis
    End Get
  End Property

  Public Property IDkTypyDokladu() As TypyDokladu
    Get
      ' The column is read as an integer and narrowed to Byte, so a stored value outside 0–255
      ' throws OverflowException.
      Return _
                CType(CByte(CInt(Me("IDkTypyDokladu"))), TypyDokladu)
    End Get
    Set(ByVal value As TypyDokladu)
      Me("IDkTypyDokladu") = CInt(CByte(value))
    End Set
  End Property

  Public Property Zacatek() As Date?
    Get
      Return _
                CType(Me("Zacatek"), Date?)
    End Get
    Set(ByVal value As Date?)
      If Not MenimHodnotuPropertky("Zacatek", value) Then Exit Property
      Me("Zacatek") = value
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
      ' A change of the type column also raises a change for the derived description.
      Case "IDkTypyDokladu"
        Return New String() {"IDkTypyDokladu", "TypyDokladuPopis"}
      Case Else
        Return New String() {ColumnName}
    End Select
  End Function

  ''' <summary>
  ''' Konstanty popisující maximální délky textových polí
  ''' </summary>
  ''' <remarks></remarks>
  Public Class DelkyRetezcu
    Friend Sub New()
    End Sub
    Public ReadOnly Property Format() As Integer
      Get
        ' Must match the truncation in the Format setter.
        Return 50
      End Get
    End Property
  End Class
End Class

''' <summary>
''' Kolekce číselných řad.
''' </summary>
''' <remarks></remarks>
Public Class colDokladyCiselneRady
  Inherits TableBasedCollection(Of clsDokladCiselnaRada, Integer)
  ''' <summary>
  ''' Vrací pohled na číselné řady, které jsou vázány k danému typu dokladu
  ''' </summary>
  ''' <param name="TypDokladu"></param>
  ''' <remarks></remarks>
  Public Shared Function DejRady(ByVal TypDokladu As TypyDokladu) As vcolDokladyCiselneRady
    Return New vcolDokladyCiselneRady(TypDokladu)
  End Function

  ''' <summary>
  ''' Vrací poslední číselnou řadu daného typu dokladu, která ve své start. době už platí.
  ''' </summary>
  ''' <param name="TypDokladu"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function DejAktualniCiselnouRadu(ByVal TypDokladu As TypyDokladu) As clsDokladCiselnaRada
    ' A series with a null Zacatek or one starting after today is never chosen. Among the rest the
    ' latest start wins; with none, the result is Nothing. Example: series starting 1 January and
    ' 1 July, today 15 March → the 1 January series.
    Return (From r In DejRady(TypDokladu)
      Where r.Zacatek <= Date.Today
      Order By r.Zacatek Descending
    ).FirstOrDefault
  End Function

  Public Sub New(ByVal DT As System.Data.DataTable)
    MyBase.New(DT)
  End Sub

End Class

''' <summary>
''' Pohled na kolekci číselných řad daného typu.
''' </summary>
''' <remarks></remarks>
Public Class vcolDokladyCiselneRady
  Inherits ViewBasedCollection(Of clsDokladCiselnaRada, Integer)
  Friend Sub New(ByVal TypDokladu As TypyDokladu)
    ' The type is narrowed through Byte the same way the property does it. Items come sorted by
    ' Zacatek.
    MyBase.New("IDkTypyDokladu=" & clsSQLDatabase.NotNullFiltr(CInt(CByte(TypDokladu))), "Zacatek")
  End Sub

End Class
