' Maps rows of the Preference table to typed properties and narrows loading to rows of the
' logged-in user. PrefObj wraps one preference number: it finds or inserts the row, converts the
' stored Data string to T on read and back on write, and relays edits of range objects into Data.
' The nested Preference singleton exposes fixed preference numbers as cached PrefObj instances,
' each with its own default. Every PrefObj read or write goes through the clsPreference row found
' by colPreference.DejPreferenci.
Imports cz.solrovan.common

Partial Public Class clsPreference
    Inherits DataRowBasedObject
#Region "ROWBASED stuff"
    ''' <summary>
    ''' GetLoadParams calls this last, so both queries here replace the generic ones it sets and
    ''' restrict loading to rows whose IDUzivatele is the logged-in user's ID.
    ''' </summary>
    Protected Overrides Sub UpravLoadParams(ByRef LoadParams As LoadParams)
        LoadParams.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        LoadParams.LoadCommandForInitialLoad = "SELECT * FROM Preference WHERE IDUzivatele=" & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID)
        LoadParams.LoadCommandForAllMembers = "SELECT * FROM Preference WHERE IDUzivatele=" & clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro.PrihlasenyUzivatel.ID)
    End Sub

    ''' <summary>
    '''  Metoda vratí parametry pro primary key a seznam tabulek
    ''' </summary>
    Protected Overrides Function GetLoadParams() As DataRowBasedObject.LoadParams
        Dim Vysledek As DataRowBasedObject.LoadParams
        Vysledek = New DataRowBasedObject.LoadParams
        ' These two queries are defaults only, because UpravLoadParams overwrites both before the
        ' result is returned.
        Vysledek.LoadCommandForAllMembers = "SELECT * FROM Preference WHERE 1=1"
        Vysledek.LoadCommandForInitialLoad = "SELECT TOP 0 * FROM Preference"
        Vysledek.PrimaryKeyNameForQuery = "ID"
        Vysledek.SharedCollectionLoadType = DataRowBasedObject.SharedCollectionLoadTypes.SmallStatic
        Vysledek.ConnectionName = "System"
        Vysledek.TableName = "Preference"
        Vysledek.HasValue = True
        Vysledek.HasColumnZmenil = True
        Vysledek.HasColumnZmeneno = True
        Vysledek.CollectionName = "colPreference"
        Me.UpravLoadParams(Vysledek)
        Return Vysledek
    End Function

    ''' <summary>
    '''  Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    ''' </summary>    
    <Obsolete("Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.")> _
    Public Sub New()
        'Tento konstruktor tu musí být pro potřeby kolekce, ale nikdy ho nevolej! Použij metodu GetItem z kolekce.
    End Sub

#End Region
#Region "Column based properties"
    ''' <summary>
    '''  (ID_Prefer)
    ''' </summary>    
    Public Property CisloPreference() As Int16
        Get
            Return CType(Me("CisloPreference"), System.Int16)
        End Get
        Set(ByVal Value As Int16)
            ' When MenimHodnotuPropertky returns False, the column keeps its current value.
            If Not MenimHodnotuPropertky("CisloPreference", Value) Then
                Exit Property
            End If
            Me("CisloPreference") = Value
        End Set
    End Property

    ''' <summary>
    '''  ("Text")
    ''' </summary>    
    Public Property Data() As String
        Get
            Return CType(Me("Data"), System.String)
        End Get
        Set(ByVal Value As String)
            If Not MenimHodnotuPropertky("Data", Value) Then
                Exit Property
            End If
            Me("Data") = Value
        End Set
    End Property

    ''' <summary>
    '''  (ID_Prefer)
    ''' </summary>    
    Public ReadOnly Property ID() As Int16
        Get
            Return CType(Me("ID"), System.Int16)
        End Get
    End Property


    ''' <summary>
    '''  (ID_Uziv)
    ''' </summary>    
    Public Property Uzivatel() As clsUzivatel
        Get
            ' A missing user reference yields Nothing; otherwise the stored ID is resolved through
            ' the shared user collection.
            If Me("IDUzivatele") Is Nothing Then
                Return Nothing
            Else
                Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Int16).GetItem(Me("IDUzivatele"))
            End If
        End Get
        Set(ByVal Value As clsUzivatel)
            ' Nothing is stored as DBNull so the column is cleared; any other user is stored by
            ' its ID.
            If Value Is Nothing Then
                Me("IDUzivatele") = DBNull.Value
            Else
                Me("IDUzivatele") = Value.ID
            End If
        End Set
    End Property

    ''' <summary>
    '''  (Změněno)
    ''' </summary>    
    Public ReadOnly Property Zmeneno() As Date
        Get
            Return CType(Me("Zmeneno"), System.DateTime)
        End Get
    End Property


    ''' <summary>
    '''  (ID_UzivZmenil)
    ''' </summary>    
    <PopisParametru(102)>
    Public ReadOnly Property Zmenil() As clsUzivatel
        Get
            Return cz.solrovan.common.TableBasedCollection(Of clsUzivatel, Int16).GetItem(Me("Zmenil"))
        End Get
    End Property


    ''' <summary>
    ''' Gives the property names that belong to a column: IDUzivatele is exposed as Uzivatel, and
    ''' every other column keeps its own name.
    ''' </summary>
    Protected Overrides Function TranslateColumnNameToProperty(ByVal ColumnName As String) As String()
        Select Case ColumnName
            Case "IDUzivatele"
                Return New String() {"Uzivatel"}
            Case Else
                Return New String() {ColumnName}
        End Select
    End Function
#End Region
#Region "preference"

    ''' <summary>
    ''' Typed view of one preference whose value lives as text in the Data column.
    ''' </summary>
    Public Class PrefObj(Of T)
        Inherits clsViewModelBase

        Private ReadOnly mPreference As clsPreference
        Public ReadOnly Property Preference() As clsPreference
            Get
                Return mPreference
            End Get
        End Property
        Private ReadOnly mVychoziHodnota As T
        Private mRozsahyDat As clsParametr.RozsahyDat
        Private ReadOnly mRozsahyDatSync As New Object

        ''' <summary>
        ''' If no row has this number, one is inserted holding the default's string form, or an
        ''' empty string when the default is Nothing. For a value type such as Integer the default
        ''' is never Nothing, so PrefObj(Of Integer)(1, 10) with no row inserts "10".
        ''' </summary>
        Sub New(ByVal CisloPreference As Int16, Optional ByVal [Default] As T = Nothing)
            mPreference = colPreference.DejPreferenci(CisloPreference)
            If mPreference Is Nothing AndAlso [Default] IsNot Nothing Then
                mPreference = SystemDB.VlozPreferenci(CisloPreference, [Default].ToString)
            ElseIf mPreference Is Nothing Then
                mPreference = SystemDB.VlozPreferenci(CisloPreference, "")
            End If
            mVychoziHodnota = [Default]
            SledujPropertyChanged(mPreference, "Data=>Hodnota")
        End Sub

        Public Property Hodnota() As T
            Get
                ' A Static local in an instance property gives each PrefObj its own cached
                ' RozsahDat, created on the first read.
                Static aRozsahDat As clsParametr.RozsahDat
                ' Missing Data yields Nothing at once, except for RozsahyDat and String; a String
                ' preference goes on to return its default below.
                If Preference.Data Is Nothing AndAlso Not GetType(T) Is GetType(clsParametr.RozsahyDat) And Not GetType(T) Is GetType(String) Then
                    Return Nothing
                End If
                If GetType(T) Is GetType(clsParametr.RozsahDat) Then
                    If aRozsahDat Is Nothing Then
                        ' Built from Data only once and then returned as the same object; its own
                        ' Data changes are written back through Data_PropertyChanged.
                        aRozsahDat = Preference.Data
                        AddHandler aRozsahDat.PropertyChanged, AddressOf Data_PropertyChanged
                    End If
                    Return CType(CObj(aRozsahDat), T)
                ElseIf GetType(T) Is GetType(clsParametr.RozsahyDat) Then
                    ' The range list is created once under the lock, and each later read refreshes
                    ' it from the current Data with nastavData.
                    If mRozsahyDat Is Nothing Then
                        SyncLock mRozsahyDatSync
                            mRozsahyDat = New clsParametr.RozsahyDat(Preference.Data)
                            AddHandler mRozsahyDat.PropertyChanged, AddressOf Data_PropertyChanged
                        End SyncLock
                    Else
                        mRozsahyDat.nastavData(Preference.Data)
                    End If
                    Return CType(CObj(mRozsahyDat), T)
                ElseIf GetType(T).FullName.StartsWith("cz.solrovan.") Then
                    Dim aClsTypeInfo As clsTypeInfo = clsTypeInfo.GetTypeInfo(GetType(T))
                    If Not aClsTypeInfo Is Nothing Then
                        Return aClsTypeInfo.DejItem(Preference.Data)
                    End If
                End If
                ' Empty Data gives the default; otherwise the text is converted with VB rules, so
                ' "10" becomes 10 for Integer and "True" becomes True for Boolean.
                If String.IsNullOrEmpty(Preference.Data) Then
                    Return mVychoziHodnota
                Else
                    Return CType(Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(Preference.Data, GetType(T)), T)
                End If
            End Get
            Set(ByVal value As T)
                ' For cz.solrovan types with type info, the item's ID, read through the IID
                ' interface, is stored, and the change is always announced. For Nothing, Data is
                ' cleared.
                Dim aClsTypeInfo As clsTypeInfo = clsTypeInfo.GetTypeInfo(GetType(T))
                If Not aClsTypeInfo Is Nothing AndAlso GetType(T).FullName.StartsWith("cz.solrovan.") Then
                    If Not value Is Nothing Then
                        Me.Preference.Data = CType(aClsTypeInfo.DejItem(GetType(IID).GetProperty("ID").GetValue(value, Nothing)), IID).ID
                    Else
                        Me.Preference.Data = Nothing
                    End If
                    OnPropertyChanged("Hodnota")
                Else
                    ' Other types are stored as their string form, and the row is written and
                    ' Hodnota announced only when that text differs, so setting 10 over "10" does
                    ' nothing.
                    If Not Preference.Data = value.ToString Then
                        Preference.Data = value.ToString
                        OnPropertyChanged("Hodnota")
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Copies the range object's Data back into the preference row whenever a cached RozsahDat
        ''' or RozsahyDat reports a Data change.
        ''' </summary>
        Private Sub Data_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            Select Case e.PropertyName
                Case "Data"
                    If GetType(T) Is GetType(clsParametr.RozsahyDat) Then
                        mPreference.Data = DirectCast(sender, clsParametr.RozsahyDat).Data
                    ElseIf GetType(T) Is GetType(clsParametr.RozsahDat) Then
                        mPreference.Data = DirectCast(sender, clsParametr.RozsahDat).Data
                    End If
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Lazily created singleton; its private constructor forces callers through DejPreference.
    ''' </summary>
    Public Class Preference
        Private Shared mPreference As Preference
        Public Shared Function DejPreference() As Preference
            If mPreference Is Nothing Then
                mPreference = New Preference
            End If
            Return mPreference
        End Function
        Private Sub New()

        End Sub
        ''' <summary>
        ''' Nastavení obsazenosti bloků
        ''' </summary>
        Public ReadOnly Property ObsazenostBloky() As clsPreference.PrefObj(Of String)
            Get
                ' The Static local keeps one wrapper for preference number 2, with an empty string
                ' as its default.
                Static vysl As New clsPreference.PrefObj(Of String)(2, "")
                Return vysl
            End Get
        End Property

        ''' <summary>
        ''' Nastavení obsazenosti pamatovat
        ''' </summary>
        Public ReadOnly Property ObsazenostPamatovatBloky() As clsPreference.PrefObj(Of Boolean)
            Get
                ' Preference number 3, which defaults to True when the row has to be created.
                Static vysl As New clsPreference.PrefObj(Of Boolean)(3, True)
                Return vysl
            End Get
        End Property

        ''' <summary>
        ''' Nastavení obsazenosti velikosti luzka
        ''' </summary>
        Public ReadOnly Property ObsazenostVelikostLuzka() As clsPreference.PrefObj(Of Integer)
            Get
                ' Preference number 1, stored as "10" when first created.
                Static vysl As New clsPreference.PrefObj(Of Integer)(1, 10)
                Return vysl
            End Get
        End Property
        ''' <summary>
        ''' Upozorneni při obnovení stafle u administrátora.
        ''' </summary>
        Public ReadOnly Property UpozorneniNaObnoveniStafli() As clsPreference.PrefObj(Of Boolean)
            Get
                ' Preference number 4, which also defaults to True.
                Static vysl As New clsPreference.PrefObj(Of Boolean)(4, True)
                Return vysl
            End Get
        End Property

    End Class
#End Region
End Class
