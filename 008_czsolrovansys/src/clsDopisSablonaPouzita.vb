' Represents one stored copy of a letter template (a row of DopisySablonyPouzite) and turns its
' serialized Sablona text into a WPF FlowDocument. GetLoadParams describes the table to the
' DataRowBasedObject base and calls UpravLoadParams last so it can adjust that description. The
' column properties read and write the row through the base indexer. Dokument caches one
' deserialized document, while the two Dej methods deserialize again on each call, either from
' this row's own Sablona or from the Sablona of the linked clsDopisSablona.
Imports System.Windows.Documents
Imports cz.solrovan.common

Public Class clsDopisSablonaPouzita
    Inherits DataRowBasedObject

#Region "Načítání dat"

    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        MyBase.UpravLoadParams(LoadParams)
        ' Runs after the base adjustments, so this load type wins over anything the base sets.
        LoadParams.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
    End Sub

#End Region

#Region "ukládání"

    ''' <summary>
    ''' Obsolete with the error flag set to True, so any call compiled against this type fails to
    ''' build; the override body does nothing.
    ''' </summary>
    <Obsolete("Nelze ukládat, použij metodu GenerujDopis v clDopis.", True)>
    Public Overrides Sub SaveMe()

    End Sub

#End Region

#Region "Dokument"
    Private mDokument As FlowDocument

    Public ReadOnly Property Dokument As FlowDocument
        Get
            ' Deserialized once and then cached. The Sablona setter does not clear mDokument, so a
            ' later change to Sablona is not reflected here.
            If mDokument Is Nothing Then
                mDokument = clsZpracovaniDokumentu.deserializujDokument(Sablona)
            End If
            Return mDokument
        End Get
    End Property

    Friend Function DejKopiiDokumentu() As FlowDocument
        ' Skips the mDokument cache and deserializes Sablona again on every call.
        Return clsZpracovaniDokumentu.deserializujDokument(Sablona)
    End Function

    ''' <summary>
    ''' vezme součastnou šablonu a převede ji na FlowDocument 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' mohou tam být zaneseny neplatnosti jako třeba obchodní podmínky 2.. v této šabloně nebo hodně stará šablona, kde není vše
    ''' z aktuálních šablon.
    ''' </remarks>
    Friend Function DejKopiiAktualniSablony() As FlowDocument
        ' Reads the template text of the linked DopisSablona, not of this row, so DopisSablona
        ' must be set; when it is Nothing this line throws NullReferenceException.
        Return clsZpracovaniDokumentu.deserializujDokument(DopisSablona.Sablona)
    End Function

#End Region

#Region "Mapování dat do DB"

    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LP As New LoadParams
        LP.LoadCommandForAllMembers = "SELECT * FROM DopisySablonyPouzite WHERE 1=1"
        ' TOP 0 makes an initial load return the column layout and no rows.
        LP.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM DopisySablonyPouzite"
        LP.PrimaryKeyNameForQuery = "ID"
        LP.SharedCollectionLoadType = SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible
        LP.ConnectionName = "System"
        LP.TableName = "DopisySablonyPouzite"
        LP.HasValue = True
        LP.HasColumnZmenil = True
        LP.HasColumnZmeneno = True
        LP.CollectionName = "colDopisySablonyPouzite"

        ' Called last, so an override of UpravLoadParams can replace any value set above.
        UpravLoadParams(LP)

        Return LP

    End Function

#End Region

#Region "Konstruktory"

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Sloupce"

    Public ReadOnly Property ID As Integer
        Get
            Return CType(Me("ID"), Integer)
        End Get
    End Property

    Public Property DopisSablona As clsDopisSablona
        Get
            If IsNothing(Me("IDDopisySablony")) Then
                Return Nothing
            Else
                ' The key is read as Short, the key type of colDopisySablony.
                Return colDopisySablony.GetItem(CType(Me("IDDopisySablony"), Short))
            End If
        End Get
        Set(value As clsDopisSablona)
            If IsNothing(value) Then
                Me("IDDopisySablony") = DBNull.Value
            Else
                Me("IDDopisySablony") = value.ID
            End If
        End Set
    End Property

    Public Property Sablona As String
        Get
            Return CType(Me("Sablona"), String)
        End Get
        Set(value As String)
            ' When MenimHodnotuPropertky returns False, the column is left unchanged.
            If Not Me.MenimHodnotuPropertky("Sablona", value) Then Exit Property
            Me("Sablona") = value
        End Set
    End Property

    Public ReadOnly Property Zmeneno As Date
        Get
            Return CType(Me("Zmeneno"), DateTime)
        End Get
    End Property


    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As clsUzivatel
        Get
            Return colUzivatele.GetItem(CType(Me("Zmenil"), Short))
        End Get
    End Property
#End Region

#Region "Převody názvů"

    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            ' The foreign-key column is reported under the name of the property that exposes it;
            ' every other column keeps its own name.
            Case "IDDopisySablony" : Return {"DopisSablona"}
            Case Else
                Return {ColumnName}
        End Select
    End Function

#End Region

End Class
