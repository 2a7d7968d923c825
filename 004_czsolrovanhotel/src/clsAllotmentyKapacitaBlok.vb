' Wraps rows of AllotmentyKapacitaBlok read-only: every property is a getter, so nothing is edited
' through this class. Every row is loaded at start, and the foreign keys resolve through
' colAllotmenty, colKapacity and colProvozy. colAllotmentyKapacitaBlok wraps a DataTable of these
' rows keyed by Long, the same type as ID.
Imports cz.solrovan.common
Public Class clsAllotmentyKapacitaBlok
    Inherits cz.solrovan.common.DataRowBasedObject


    Protected Overrides Function GetLoadParams() As common.DataRowBasedObject.LoadParams
        Dim LoadParams As common.DataRowBasedObject.LoadParams = Nothing
        With LoadParams
            .LoadCommandForAllMembers = "SELECT * FROM AllotmentyKapacitaBlok WHERE 1=1"
            ' No TOP 0 and no Zruseno filter, so every row is loaded at start, matching LargeLoadInAdvance.
            .LoadCommandForInitialLoad = "SELECT  * FROM AllotmentyKapacitaBlok"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = common.DataRowBasedObject.SharedCollectionLoadTypes.LargeLoadInAdvance
            .ConnectionName = "Hotel"
            .TableName = "AllotmentyKapacitaBlok"
            .HasValue = True
            ' Set to False here, and the class has no Zmenil property, unlike clsAllotment and
            ' clsAllotmentKapacity.
            .HasColumnZmenil = False
            .HasColumnZmeneno = True
            .CollectionName = "colAllotmentyKapacitaBlok"
            UpravLoadParams(LoadParams)
        End With
        Return LoadParams
    End Function

    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' ID is a Long, matching the Long key of colAllotmentyKapacitaBlok, while the related classes
    ''' use Integer.
    ''' </summary>
    Public ReadOnly Property ID() As Long
        Get
            Return MyBase.Item("ID")
        End Get
    End Property

    Public ReadOnly Property Allotment() As clsAllotment
        Get
            ' A null IDAllotmenty gives Nothing; ZacatekOpce reads Allotment.OpceDny through this
            ' property.
            If MyBase.Item("IDAllotmenty") Is Nothing Then
                Return Nothing
            Else
                Return colAllotmenty.GetItem(MyBase.Item("IDAllotmenty"))
            End If
        End Get
    End Property

    Public ReadOnly Property Kapacita() As clsKapacita
        Get
            If MyBase.Item("IDKapacity") Is Nothing Then
                Return Nothing
            Else
                Return colKapacity.GetItem(MyBase.Item("IDKapacity"))
            End If
        End Get
    End Property

    Public ReadOnly Property ProvozBlok() As sys.clsProvoz
        Get
            If MyBase.Item("IDProvozyBlok") Is Nothing Then
                Return Nothing
            Else
                Return colProvozy.GetItem(MyBase.Item("IDProvozyBlok"))
            End If
        End Get
    End Property

    Public ReadOnly Property Konec() As Date
        Get
            Return MyBase.Item("Konec")
        End Get
    End Property

    Public ReadOnly Property Zacatek() As Date
        Get
            Return MyBase.Item("Zacatek")
        End Get
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return MyBase.Item("Zmeneno")
        End Get
    End Property

    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        ' Maps the three foreign-key columns to their object properties; other columns keep their
        ' names.
        Select Case ColumnName
            Case "IDAllotmenty"
                Return {"Allotment"}
            Case "IDKapacity"
                Return {"Kapacita"}
            Case "IDProvozyBlok"
                Return {"ProvozBlok"}

            Case Else
                Return {ColumnName}
        End Select
    End Function

    Public ReadOnly Property ZacatekOpce() As Date
        Get
            ' Same rule as clsAllotmentKapacity.ZacatekOpce. With OpceDny 7, a Zacatek 3 days away
            ' gives today plus 7 days, and one 10 days away gives Zacatek.
            If Zacatek > Today.AddDays(Allotment.OpceDny) Then
                Return Zacatek
            Else
                Return Today.AddDays(Allotment.OpceDny)
            End If
        End Get
    End Property
End Class

Public Class colAllotmentyKapacitaBlok
    Inherits cz.solrovan.common.TableBasedCollection(Of clsAllotmentyKapacitaBlok, Long)

    Public Sub New(ByVal DT As DataTable)
        MyBase.New(DT)
    End Sub
End Class
