' Maps rows of the UcelyCesty table to clsUcelCesty objects with a text Ucel, cancellation fields
' and change tracking. GetLoadParams builds the load settings and then lets UpravLoadParams adjust
' them, so the whole table is read into a shared small static collection. colUcelyCesty wraps a
' loaded DataTable, and vcolUcelyCesty is a view limited to rows without Zruseno, sorted by Ucel.
' Ucel is cut to the length that DelkyRetezcu reports.
Imports System.Windows.Input
Imports cz.solrovan.common

Public Class clsUcelCesty
    Inherits DataRowBasedObject

    ''' <summary>
    ''' GetLoadParams calls this last, so it replaces the TOP 0 initial load and the
    ''' SmallStatic mode set there. The whole table is read on first load.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        With LoadParams
            .SharedCollectionLoadType = SharedCollectionLoadTypes.SmallStatic
            .LoadCommandForInitialLoad = "SELECT * FROM Ucelycesty"
        End With
    End Sub
    Public Overrides ReadOnly Property ToStringP As String
        Get
            ' A new, unsaved item shows resource text 5185 instead of its Ucel, which may still be
            ' empty.
            If Me.IsNew Then Return Roos.GRS(5185)
            Return Ucel
        End Get
    End Property
    Public Overrides ReadOnly Property ToStringPvP As String
        Get
            Return Roos.GRS(2815, ": ") & Ucel
        End Get
    End Property
    Public ReadOnly Property SmazMeCommand As ICommand
        Get
            Return New clsGenericCommand(AddressOf SmazMe)
        End Get
    End Property
    Private Shared Sub SmazMe(param As Object)
    End Sub

    ''' <summary>
    ''' Exposes maximum text lengths. Ucel returns 200, the same length the Ucel setter cuts to, so
    ''' both values must change together.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Ucel As Integer
            Get
                Return 200
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One shared instance serves every clsUcelCesty through MaximalniDelka.
    ''' </summary>
    Private Shared ReadOnly mDelky As New DelkyRetezcu
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim params As New LoadParams
        With params
            .LoadCommandForAllMembers = "SELECT * FROM UcelyCesty WHERE 1=1"
            .LoadCommandForInitialLoad = "SELECT TOP 0 * FROM UcelyCesty"
            .PrimaryKeyNameForQuery = "ID"
            .SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
            .ConnectionName = "Hotel"
            .TableName = "UcelyCesty"
            .HasValue = True
            .HasColumnZmenil = True
            .HasColumnZmeneno = True
            .CollectionName = "colUcelyCesty"
        End With
        UpravLoadParams(params)
        Return params
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")>
    Public Sub New()
    End Sub
    Public ReadOnly Property MaximalniDelka As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    ''' <summary>
    ''' The key is a Byte, matching the Byte key type of colUcelyCesty and vcolUcelyCesty.
    ''' </summary>
    Public ReadOnly Property ID As Byte
        Get
            Return Me.Item("ID")
        End Get
    End Property
    <PopisParametru(1430)>
    Public Property UzivatelZrusil As sys.clsUzivatel
        Get
            ' When Item gives Nothing for IDUzivateleZrusil, no user is looked up. Otherwise the
            ' stored value is cast to Short for sys.colUzivatele.
            If Me.Item("IDUzivateleZrusil") Is Nothing Then Return Nothing
            Return sys.colUzivatele.GetItem(CType(Me.Item("IDUzivateleZrusil"), Short))
        End Get
        Set(value As sys.clsUzivatel)
            ' Nothing clears the column with DBNull. Otherwise only the user's ID is stored.
            If value Is Nothing Then
                Me.Item("IDUzivateleZrusil") = DBNull.Value
            Else
                Me.Item("IDUzivateleZrusil") = value.ID
            End If
        End Set
    End Property
    Public Property Ucel As String
        Get
            Return Me.Item("Ucel")
        End Get
        Set(value As String)
            ' The value is written only when MenimHodnotuPropertky returns True. Longer texts are
            ' cut, so a 250-character purpose keeps its first 200 characters.
            If MenimHodnotuPropertky("Ucel", value) Then
                If value IsNot Nothing Then value = Left(value, 200)
                Me.Item("Ucel") = value
            End If
        End Set
    End Property
    Public ReadOnly Property Zmeneno As Date
        Get
            Return Me.Item("Zmeneno")
        End Get
    End Property
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil As sys.clsUzivatel
        Get
            Return sys.colUzivatele.GetItem(CType(Me.Item("Zmenil"), Short))
        End Get
    End Property
    Public Property Zruseno As Date?
        Get
            Return Me.Item("Zruseno")
        End Get
        Set(value As Date?)
            If MenimHodnotuPropertky("Zruseno", value) Then
                Me.Item("Zruseno") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Column IDUzivateleZrusil is reported under the property UzivatelZrusil. Every other column
    ''' keeps its own name as the property name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivateleZrusil" : Return {"UzivatelZrusil"}
            Case Else : Return {ColumnName}
        End Select
    End Function

End Class
Public Class colUcelyCesty
    Inherits TableBasedCollection(Of clsUcelCesty, Byte)

    ''' <summary>
    ''' Each call returns a new view, unlike vcolUcelyCesty.DejUcelyCesty, which hands out one
    ''' shared instance.
    ''' </summary>
    Public Shared Function DejUcelyCesty() As vcolUcelyCesty
        Return New vcolUcelyCesty
    End Function

    Public Sub New(ByVal DT As System.Data.DataTable)
        MyBase.New(DT)
    End Sub
End Class
Public Class vcolUcelyCesty
    Inherits ViewBasedCollection(Of clsUcelCesty, Byte)

    Public Shared ReadOnly Property DejUcelyCesty As vcolUcelyCesty
        Get
            ' In the designer no view is built, and Nothing is returned.
            If sys.clsJadroISKAM.GetJadro.DesignMode Then Return Nothing
            ' The Static local is created on the first call outside design mode and is then
            ' returned to every later caller.
            Static col As New vcolUcelyCesty
            Return col
        End Get
    End Property

    Friend Sub New()
        ' Shows only rows with no Zruseno, ordered by Ucel.
        MyBase.New("1=1 AND Zruseno IS NULL", "Ucel")
    End Sub
End Class
