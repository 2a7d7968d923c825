' Represents one row of the RucniPohledavky table as an object whose properties read and write
' named columns through the DataRowBasedObject indexer, backed by a shared collection of the
' SmallStatic load type. GetLoadParams fills the load settings and then hands them to
' UpravLoadParams, so the values set there are the ones in effect. OnNewItem gives a fresh row its
' defaults, and the string setters cut input to the lengths that DelkyRetezcu reports.
' TranslateColumnNameToProperty maps column changes to the properties that depend on them.
' VyuctujMe stores a clsPohledavka built from this template through systemdb, then refreshes the
' clsKonto and clsCelkovyDluhKlienta shared tables.
Option Strict Off
Option Explicit On

Public Class clsRucniPohledavka
    Inherits cz.solrovan.common.DataRowBasedObject
    ''' <summary>
    ''' GetLoadParams runs this last, so it overrides the initial-load query. Instead of SELECT TOP
    ''' 0, which loads no rows, every row of RucniPohledavky is loaded at start. The load type stays
    ''' the same SmallStatic value that GetLoadParams already set.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As cz.solrovan.common.DataRowBasedObject.LoadParams)
        LoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM RucniPohledavky WHERE 1=1"
    End Sub

    ''' <summary>
    ''' Sets the defaults for a row created through the collection. Zdroj takes item 0 of
    ''' colZdroje.DejZdroje, so the default source follows that collection's order. Popis and
    ''' Zkratka start as empty strings.
    ''' </summary>
    Protected Overrides Sub OnNewItem()
        Me.IDkSazbyDPH = SazbyDPH.Zakladni
        Me.NabijeciDialog = True
        Me.Zdroj = colZdroje.DejZdroje.ItemAt(0)
        Me.Castka = 0
        Me.ProcentoZNabijeneCastky = False
        Me.Zkratka = ""
        Me.Popis = ""

    End Sub

    Public ReadOnly Property CenaAPopis() As String
        Get
            Dim Konv As New cz.solrovan.common.ConvMoney
            ' ConvMoney formats the amount, and the description follows after a dash.
            Return Konv.Convert(CObj(Me.Castka)) & " - " & Me.Popis
        End Get
    End Property

    Public Overrides ReadOnly Property ToStringP() As String
        Get
            ' An unsaved row shows the text returned by Roos.GRS instead of Popis, which is still
            ' empty after OnNewItem.
            If IsNew Then
                Return cz.solrovan.common.Roos.GRS(3766)
            Else
                Return Me.Popis
            End If
        End Get
    End Property

    ''' <summary>
    ''' Input for VyuctujMe: the client ID, amount, due date and paid flag. These are passed to
    ''' systemdb.VlozRucniPohledavku together with this template.
    ''' </summary>
    Public Structure ParametryVyuctovani
        Public IDKlienti As Integer
        Public Castka As Decimal
        Public Splatnost As Date
        Public Uhrazena As Boolean
    End Structure

    ''' <summary>
    ''' Inserts a record from this template and the parameters and receives its Guid key. The
    ''' clsKonto and clsCelkovyDluhKlienta shared tables are refreshed first. The new clsPohledavka
    ''' is then fetched by that Guid from its shared collection and returned.
    ''' </summary>
    Public Function VyuctujMe(ByVal Parametry As ParametryVyuctovani) As clsPohledavka
        Dim IDPohledavky As Guid = systemdb.VlozRucniPohledavku(Me, Parametry)
        cz.solrovan.common.TableBasedCollection(Of clsKonto, Integer).UpdateSharedTable()
        cz.solrovan.common.TableBasedCollection(Of clsCelkovyDluhKlienta, Integer).UpdateSharedTable()
        Return cz.solrovan.common.TableBasedCollection(Of clsPohledavka, Guid).GetItem(IDPohledavky)
    End Function

    Private Shared ReadOnly mDelky As New DelkyRetezcu
    ''' <summary>
    ''' The assignments go to the function's implicit return value. That value is passed ByRef to
    ''' UpravLoadParams, so an override can change any field before it is returned.
    ''' </summary>
    Protected Overrides Function GetLoadParams() As cz.solrovan.common.DataRowBasedObject.LoadParams
        GetLoadParams.LoadCommandForAllMembers = "SELECT * FROM RucniPohledavky WHERE 1=1"
        GetLoadParams.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM RucniPohledavky"
        GetLoadParams.PrimaryKeyNameForQuery = "ID"
        GetLoadParams.SharedCollectionLoadType = cz.solrovan.common.DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        GetLoadParams.ConnectionName = "System"
        GetLoadParams.TableName = "RucniPohledavky"
        GetLoadParams.HasValue = True
        GetLoadParams.HasColumnZmenil = True
        GetLoadParams.HasColumnZmeneno = True
        GetLoadParams.CollectionName = "colRucniPohledavky"
        UpravLoadParams(GetLoadParams)
    End Function
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
    End Sub

    Public ReadOnly Property MaximalniDelka() As DelkyRetezcu
        Get
            Return mDelky
        End Get
    End Property

    Public Property Castka() As Decimal
        Get
            Return CDec(Me("Castka"))
        End Get
        Set(ByVal Value As Decimal)
            ' When MenimHodnotuPropertky returns False, the setter leaves the column untouched.
            ' Every setter in this class uses the same guard except Zdroj and IDkSazbyDPH.
            If Not Me.MenimHodnotuPropertky("Castka", Value) Then Exit Property
            Me("Castka") = Value
        End Set
    End Property

    ''' <summary>
    ''' The key is a Short, matching the key type of colRucniPohledavky.
    ''' </summary>
    Public ReadOnly Property ID() As Short
        Get
            Return CShort(Me("ID"))
        End Get
    End Property

    Public ReadOnly Property kSazbyDPH() As System.Collections.ObjectModel.ReadOnlyCollection(Of clsPopisEnumu(Of SazbyDPH))
        Get
            Return colSazbyDPH.DejKolekci
        End Get
    End Property

    Public ReadOnly Property SazbyDPHPopis() As String
        Get
            ' SingleOrDefault gives Nothing when no description has this ID, and the property then
            ' returns an empty string. It throws if two descriptions share the ID.
            Dim PopisSazby As clsPopisEnumu(Of SazbyDPH) = kSazbyDPH.SingleOrDefault(Function(f) f.ID = IDkSazbyDPH)
            If PopisSazby IsNot Nothing Then
                Return PopisSazby.Popis
            Else
                Return ""
            End If
        End Get
    End Property

    Public Property IDkSazbyDPH() As SazbyDPH
        Get
            ' The rate is stored as one character whose code is the enum value. For example, an
            ' enum value of 2 is written as Chr(2) and read back by Asc as 2, which is why
            ' DelkyRetezcu gives this column a length of 1.
            Return CType(Asc(Me("IDkSazbyDPH")), SazbyDPH)
        End Get
        Set(ByVal Value As SazbyDPH)
            Me("IDkSazbyDPH") = Chr(Value)
        End Set
    End Property

    Public Property Zdroj() As clsZdroj
        Get
            Return If(IsNothing(Me("IDZdroje")), Nothing, cz.solrovan.common.TableBasedCollection(Of clsZdroj, Short).GetItem(CShort(Me("IDZdroje"))))
        End Get
        Set(ByVal Value As clsZdroj)
            ' Only the source's ID is stored, and Nothing is written as DBNull.
            Me("IDZdroje") = If(Value Is Nothing, DBNull.Value, CObj(Value.ID))
        End Set
    End Property

    Public Property NabijeciDialog() As Boolean
        Get
            Return CBool(Me("NabijeciDialog"))
        End Get
        Set(ByVal Value As Boolean)
            If Not Me.MenimHodnotuPropertky("NabijeciDialog", Value) Then Exit Property
            Me("NabijeciDialog") = Value
        End Set
    End Property

    Public Property NabijeciDialogVychoziStav() As Boolean
        Get
            Return CBool(Me("NabijeciDialogVychoziStav"))
        End Get
        Set(ByVal Value As Boolean)
            If Not Me.MenimHodnotuPropertky("NabijeciDialogVychoziStav", Value) Then Exit Property
            Me("NabijeciDialogVychoziStav") = Value
        End Set
    End Property

    Public Property Popis() As String
        Get
            Return CStr(Me("Popis"))
        End Get
        Set(ByVal Value As String)
            If Not Me.MenimHodnotuPropertky("Popis", Value) Then Exit Property
            ' The change check sees the full value. Only the stored text is cut to 50 characters,
            ' the limit that DelkyRetezcu.Popis reports.
            If Value IsNot Nothing Then Value = Left(Value, 50)
            Me("Popis") = Value
        End Set
    End Property

    Public Property ProcentoZNabijeneCastky() As Boolean
        Get
            Return CBool(Me("ProcentoZNabijeneCastky"))
        End Get
        Set(ByVal Value As Boolean)
            If Not Me.MenimHodnotuPropertky("ProcentoZNabijeneCastky", Value) Then Exit Property
            Me("ProcentoZNabijeneCastky") = Value
        End Set
    End Property

    Public Property Zkratka() As String
        Get
            Return CStr(Me("Zkratka"))
        End Get
        Set(ByVal Value As String)
            If Not Me.MenimHodnotuPropertky("Zkratka", Value) Then Exit Property
            ' Cut to 5 characters, the length that DelkyRetezcu.Zkratka reports, after the change
            ' check has seen the full value.
            If Value IsNot Nothing Then Value = Left(Value, 5)
            Me("Zkratka") = Value
        End Set
    End Property

    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CDate(Me("Zmeneno"))
        End Get
    End Property

    <cz.solrovan.common.PopisParametru(102)> _
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            ' Zmenil holds a user ID, which is looked up in the shared clsUzivatel collection.
            Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Short).GetItem(CShort(Me("Zmenil")))
        End Get
    End Property

    ''' <summary>
    ''' Maps a changed column to the properties that expose it. IDkSazbyDPH also reports
    ''' SazbyDPHPopis, which is derived from it, and IDZdroje is reported as Zdroj. Other columns
    ''' keep their own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDkSazbyDPH"
                Return New String() {"IDkSazbyDPH", "SazbyDPHPopis"}
            Case "IDZdroje"
                Return New String() {"Zdroj"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function

    ''' <summary>
    ''' Fixed maximum lengths, shared through mDelky. The Zkratka and Popis setters truncate to the
    ''' same values.
    ''' </summary>
    Public Class DelkyRetezcu
        Friend Sub New()
        End Sub
        Public ReadOnly Property Zkratka() As Integer
            Get
                Return 5
            End Get
        End Property
        Public ReadOnly Property Popis() As Integer
            Get
                Return 50
            End Get
        End Property
        Public ReadOnly Property IDkSazbyDPH() As Integer
            Get
                Return 1
            End Get
        End Property
    End Class
End Class
