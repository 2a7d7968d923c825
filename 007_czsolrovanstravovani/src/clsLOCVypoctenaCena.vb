' Represents one row of LOCVypocteneCeny, read over the Local connection: the amounts, a validity
' date, and links to a product, an order type and a VAT code. Every data property is a read-only
' view of a column. LOCProdukt and LOCTypObjednavkyStravovani turn stored IDs into objects from
' the shared collections. The VAT code is held as a single character, which IDkSazbyDPH turns into
' the SazbyDPH enum. SazbaDPH and SazbyDPHPopis are derived from that code, so OnPropertyChanged
' and TranslateColumnNameToProperty both name them for that column.
Imports cz.solrovan.common
Imports cz.solrovan.sys
Imports System.Collections.ObjectModel
Public Class clsLOCVypoctenaCena
    Inherits DataRowBasedObject

    ''' <summary>
    ''' Runs last in GetLoadParams, so LargeOnDemandUpdateIfPossible replaces LargeLoadInAdvance: an
    ''' unknown ID is loaded on its own. The initial load also becomes a full read instead of TOP 0.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeOnDemandUpdateIfPossible

        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM LOCVypocteneCeny WHERE 1=1"
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal PropertyName As String)
        MyBase.OnPropertyChanged(PropertyName)
        'Pokud se (i) změní DPH, pak vyvolám událost pro (i) SazbaDPH, aby se i toto změnilo.
        Select Case PropertyName
            ' SazbaDPH reads IDkSazbyDPH, so a change of the code must also be reported under
            ' SazbaDPH. TranslateColumnNameToProperty lists SazbyDPHPopis but not SazbaDPH.
            Case "IDkSazbyDPH"
                OnPropertyChanged("SazbaDPH")
        End Select
    End Sub


    ''' <summary>
    ''' ChrW turns the enum back into the stored character, and StravovaniDB looks up the rate for
    ''' it. For example, if the column holds "A", Asc gives 65 and ChrW(65) passes "A" on again.
    ''' </summary>
    Public ReadOnly Property SazbaDPH() As Integer?
        Get
            'Vyber i z databáze "":-) (takhle to funguje jen z těch v DataTable)
            Return StravovaniDB.DejSazbuDPH(ChrW(IDkSazbyDPH))
        End Get
    End Property


    ''' <summary>
    ''' One DelkyRetezcu is shared by every instance and returned by MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim LoadParams As New DataRowBasedObject.LoadParams
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM LOCVypocteneCeny WHERE 1=1"
        LoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM LOCVypocteneCeny"
        LoadParams.PrimaryKeyNameForQuery = "ID"
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
        LoadParams.ConnectionName = "Local"
        LoadParams.TableName = "LOCVypocteneCeny"
        LoadParams.HasValue = True
        LoadParams.HasColumnZmenil = False
        LoadParams.HasColumnZmeneno = False
        LoadParams.CollectionName = "colLOCVypocteneCeny"
        UpravLoadParams(LoadParams)
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> Public Sub New()

    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public ReadOnly Property ID() As Integer
        Get
            Return Me.Item("ID")
        End Get
    End Property

    Public ReadOnly Property IDCeniky() As Integer
        Get
            Return Me.Item("IDCeniky")
        End Get
    End Property


    ''' <summary>
    ''' Lokální produkt, na který se tato vypočtená cena vztahuje.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LOCProdukt() As clsLOCProdukt
        Get
            ' A missing product ID returns Nothing without a lookup. Otherwise the ID goes to the
            ' shared clsLOCProdukt collection, which is keyed by Integer.
            If Me.Item("IDLOCProdukty") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsLOCProdukt, Integer).GetItem(Me.Item("IDLOCProdukty"))
        End Get
    End Property

    ''' <summary>
    ''' Typ objednávky stravování, pro který je tato vypočtená cena určena.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LOCTypObjednavkyStravovani() As clsLOCTypObjednavkyStravovani
        Get
            ' Same pattern as LOCProdukt, but this collection is keyed by Int16.
            If Me.Item("IDLOCTypyObjednavekStravovani") Is Nothing Then Return Nothing
            Return TableBasedCollection(Of clsLOCTypObjednavkyStravovani, Int16).GetItem(Me.Item("IDLOCTypyObjednavekStravovani"))
        End Get
    End Property


    ''' <summary>
    ''' Vrací všechny položky enumu SazbyDPH.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property kSazbyDPH() As ReadOnlyCollection(Of clsPopisEnumu(Of SazbyDPH))
        Get
            Return colSazbyDPH.DejKolekci
        End Get
    End Property

    Public ReadOnly Property SazbyDPHPopis() As String
        Get
            ' SingleOrDefault yields Nothing when no entry of kSazbyDPH matches, which gives an
            ' empty string, and it throws if two entries share the ID.
            Dim Popis = kSazbyDPH.SingleOrDefault(Function(f) f.ID = Me.IDkSazbyDPH)
            If Popis IsNot Nothing Then Return Popis.Popis Else Return ""
        End Get
    End Property

    Public ReadOnly Property IDkSazbyDPH() As SazbyDPH
        Get
            ' The column is one character long (see DelkyRetezcu.IDkSazbyDPH). Asc turns that
            ' character into its code, which is read as the SazbyDPH value.
            Return Asc(Me.Item("IDkSazbyDPH"))
        End Get
    End Property


    Public ReadOnly Property ZdrojeID As Int16
        Get
            Return Me("ZdrojeID")
        End Get
    End Property

    Public ReadOnly Property IDOmezeni As Int16?
        Get
            Return Me("IDOmezeni")
        End Get
    End Property

    Public ReadOnly Property PlatiOd As Date
        Get
            Return Me("PlatiOd")
        End Get
    End Property

    Public ReadOnly Property CastkaHotove As Decimal
        Get
            Return Me("CastkaHotove")
        End Get
    End Property

    Public ReadOnly Property CastkaFaktura As Decimal?
        Get
            Return Me("CastkaFaktura")
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDLOCProdukty" : Return {"LOCProdukt"}
            Case "IDLOCTypyObjednavekStravovani" : Return {"LOCTypObjednavkyStravovani"}
            ' One column is given two names because SazbyDPHPopis is computed from IDkSazbyDPH.
            Case "IDkSazbyDPH" : Return {"IDkSazbyDPH", "SazbyDPHPopis"}
            ' Any column not listed above maps to the property with the same name, such as
            ' CastkaHotove.
            Case Else : Return {ColumnName}
        End Select
    End Function

    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub

        Public ReadOnly Property IDkSazbyDPH() As Int32
            Get
                Return 1
            End Get
        End Property

    End Class

End Class
