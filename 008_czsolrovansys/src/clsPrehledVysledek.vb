Imports cz.solrovan.common
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Partial Public Class clsPrehledVysledek
    Inherits clsViewModelBase

    Public Event ZmenaParametru As ZmenaParametruEventHandler

#Region "Properties and Fields"
    ''' <summary>
    ''' Identity used as the key in the shared registry.
    ''' </summary>
    Private mID As Guid = System.Guid.NewGuid
    Private Shared mVysledkyPrehledu As New Dictionary(Of Guid, clsPrehledVysledek)
    Friend Shared ReadOnly Property VysledkyPrehledu As Dictionary(Of Guid, clsPrehledVysledek)
        Get
            Return mVysledkyPrehledu
        End Get
    End Property

    Private WithEvents mPrehled As clsPrehled
    Public ReadOnly Property Prehled As clsPrehled
        Get
            Return Me.mPrehled
        End Get
    End Property

    Private mVysledekPrehledu As Object, mZacatekDokumentu As System.Windows.Documents.Section
    ''' <summary>
    ''' This controls whether parameter changes re-evaluate the report. It is assigned only in
    ''' constructors.
    ''' </summary>
    Private ReadOnly mVyhodnocovatPrehled As Boolean = True
    Private mZobrazitFiltry As Boolean = False

    Private Shared ReadOnly mTiskBarvaHlavicky As System.Windows.Media.Brush = System.Windows.Media.Brushes.LightSlateGray
    Private Shared ReadOnly mTiskBarvaZvyraznenehoRadku As System.Windows.Media.Brush = System.Windows.Media.Brushes.LightGray
    Private ReadOnly mSirkySloupcu As New Dictionary(Of System.Windows.Documents.TableColumn, Double)

#End Region

    Public Sub New(Prehled As clsPrehled)
        Me.new(Prehled, Nothing, True)
    End Sub

    Public Sub New(Prehled As clsPrehled, ParamArray HodnotyParametru() As Object)
        ' Delegating with Vyhodnocovat False keeps each assigned value from re-evaluating the
        ' report; one evaluation follows once all values are set.
        Me.New(Prehled, Nothing, False)
        ' Passed values are applied only when their count equals the parameter count, matched
        ' by position and converted with CStr; any other count leaves every parameter at its
        ' default.
        If Me.Parametry.Count = HodnotyParametru.Length Then
            For i = 0 To Me.Parametry.Count - 1
                Me.Parametry(i).Hodnota = CStr(HodnotyParametru(i))
            Next
        End If
        Me.mVyhodnocovatPrehled = True
        ' This evaluates even when AutomatickyNacitat is off, because explicitly passed values
        ' ask for a result.
        Me.ZpracujVysledekPrehledu()
    End Sub

    Public Sub New(Prehled As clsPrehled, Parametry As SerializableDictionary(Of String, String))
        Me.New(Prehled, Parametry, False)
        Me.mVyhodnocovatPrehled = True
        ' Saved values are applied without evaluation, then the report is evaluated once,
        ' regardless of AutomatickyNacitat.
        Me.ZpracujVysledekPrehledu()
    End Sub

    ''' <summary>
    ''' Parameters are applied before registration and evaluation, so the first result already
    ''' uses them.
    ''' </summary>
    Public Sub New(Prehled As clsPrehled, Parametry As SerializableDictionary(Of String, String), Vyhodnocovat As Boolean)
        Me.mVyhodnocovatPrehled = Vyhodnocovat
        Me.mPrehled = Prehled
        Me.nastavParametry(Parametry)
        ' Only aggregate reports with a detail ID are put into the shared registry, keyed by
        ' this instance's mID.
        If Me.mPrehled.TypPrehledu = clsPrehled.TypyPrehledu.AgregaceSQL AndAlso Me.mPrehled.IDPrehledyDetail <> 0 Then
            ' The registry is shared across all instances, so insertion is locked.
            SyncLock mVysledkyPrehledu
                VysledkyPrehledu.Add(Me.mID, Me)
            End SyncLock
        End If
        If Me.mPrehled.AutomatickyNacitat And Me.mVyhodnocovatPrehled Then
            Me.ZpracujVysledekPrehledu()
        End If
    End Sub

    Private ReadOnly lSyncObj As New Object
    Private Parametry_ As ReadOnlyCollection(Of clsParametrPrehleduViewModel)

    ''' <summary>
    ''' Double-checked lazy creation builds one view model per report parameter, in the report's
    ''' order, and subscribes to each once. Index-based access such as ParamN depends on that
    ''' order.
    ''' </summary>
    Public ReadOnly Property Parametry As ReadOnlyCollection(Of clsParametrPrehleduViewModel)
        Get
            If Me.Parametry_ Is Nothing Then
                SyncLock Me.lSyncObj
                    If Me.Parametry_ Is Nothing Then
                        Dim l As New List(Of clsParametrPrehleduViewModel)
                        ' The report's parameter list is enumerated under its own lock so it
                        ' cannot change while being copied.
                        SyncLock Me.mPrehled.mParametryPrehleduSyncLock
                            For Each p In Me.mPrehled.ParametryPrehledu
                                Dim vm As New clsParametrPrehleduViewModel(p)
                                l.Add(vm)
                                AddHandler vm.PropertyChanged, AddressOf ParamVM_PropertyChanged
                            Next
                        End SyncLock
                        Me.Parametry_ = l.AsReadOnly
                    End If
                End SyncLock
            End If
            Return Me.Parametry_
        End Get
    End Property

    Private Sub ParamVM_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only value changes re-evaluate. ZmenaParametru is raised even when evaluation is
        ' off, and it carries the property name, not the parameter name.
        Select Case e.PropertyName
            Case "Hodnota"
                If Me.Prehled.AutomatickyNacitat And Me.mVyhodnocovatPrehled Then
                    Me.ZpracujVysledekPrehledu()
                End If
                RaiseEvent ZmenaParametru(e.PropertyName)
        End Select
    End Sub

    Private Sub nastavParametry(ParametryPrehledu As SerializableDictionary(Of String, String))
        ' Reading Parametry here creates the view models if they do not exist yet.
        If ParametryPrehledu Is Nothing OrElse ParametryPrehledu.Count = 0 Then
            Exit Sub
        ElseIf Me.Parametry.Count = 0 Then
            Exit Sub
        End If

        'Do dictionary parametru se ukládají i takové parametry, které nemusí být definované u Přehledu.
        'Kdyby se takové hodnoty nově přidaly do již existujícího Přehledu, nejde hned vytušit, do kterého parametru je přiřadit.
        'mPředstava je:
        '- Pokud se najde parametr s odpovídajícím Názvem, určí se jeho hodnota podle sloupce, který má nastaveno Id_ParametrPrehledu_Sloupec
        '- Pokud se jedná o nějakou automaticky generovanou hodnotu (Param1 až ParamX), je to taky jasné.
        '- Pokud jsou v ulož. parametrech takové, které :-
        '--- se nejmenují Param1 ... ParamX
        '--- nemají odpovídající ParametryPrehledu aktuálně definované v ISKAM-Web
        For Each ParamNazev In ParametryPrehledu.Keys
            ' Name matching is exact. SingleOrDefault throws if two parameters share a name.
            Dim Param As clsParametrPrehleduViewModel = Me.Parametry.SingleOrDefault(Function(p) p.ParametrPrehledu.Nazev = ParamNazev)
            If Param IsNot Nothing Then
                Param.Hodnota = ParametryPrehledu(ParamNazev)
                ' Any applied value collapses the parameter panel.
                Me.RozbalitParametry = False 'protože jsou nasety parmetry
            Else
                If ParamNazev.StartsWith("Param") Then
                    ' The suffix is a zero-based index into the full list. For example,
                    ' "Param2" sets Parametry(2), the third parameter. A non-integer suffix or
                    ' an index outside the list throws.
                    Dim IndexParametru As Integer = CInt(ParamNazev.Replace("Param", ""))
                    Me.Parametry(IndexParametru).Hodnota = ParametryPrehledu(ParamNazev)
                    Me.RozbalitParametry = False 'protože jsou nasety parametry
                ElseIf ParamNazev.ToLower = "pridejdowhere" Then
                    Me.PridejDoWhere = ParametryPrehledu(ParamNazev)
                    Me.RozbalitParametry = False 'protože jsou nasety parametry
                ElseIf ParamNazev.ToLower = "tiskniparametry" Then
                    Me.TiskniParametry = CBool(ParametryPrehledu(ParamNazev))
                    Me.RozbalitParametry = False 'protože jsou nasety parametry
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' An unknown name is ignored without an error.
    ''' </summary>
    Public Sub NastavParametr(Nazev As String, Hodnota As String)
        'Najde parametr a nastaví mu hodnotu
        Dim Param As clsParametrPrehleduViewModel = Me.Parametry.SingleOrDefault(Function(p) p.ParametrPrehledu.Nazev = Nazev)
        If Param IsNot Nothing Then
            Param.Hodnota = Hodnota
        End If
    End Sub

    Public Property RozbalitParametry As Boolean
        Get
            Return Me.mZobrazovatParametry
        End Get
        Set(value As Boolean)
            Me.mZobrazovatParametry = value
            OnPropertyChanged("RozbalitParametry")
        End Set
    End Property

    Private mTiskniParametry As Boolean = True
    Public Property TiskniParametry As Boolean
        Get
            Return Me.mTiskniParametry
        End Get
        Set(value As Boolean)
            Me.mTiskniParametry = value
            OnPropertyChanged("TiskniParametry")
        End Set
    End Property

    Public Function DejURLPrehledu() As clsISKAMURL
        ' Named parameters go under their own name. Unnamed ones get ParamN, where N is the
        ' index in the full list, as nastavParametry reads it back. For example, [A, "", B, ""]
        ' gives A, Param1, B, Param3.
        Dim url As clsISKAMURL = clsISKAMURL.AddURL("Prehledy", "Prehled").AddValue("ID", Me.mPrehled.ID)
        Dim iParamIndex As Integer = 0
        For Each param In Me.Parametry
            If String.IsNullOrEmpty(param.ParametrPrehledu.Nazev) Then
                url.AddValue("Param" & iParamIndex, param.Hodnota)
            Else
                url.AddValue(param.ParametrPrehledu.Nazev, param.Hodnota)
            End If
            iParamIndex += 1
        Next
        Return url
    End Function

    ''' <summary>
    ''' Zjistí, zda výchozí hodnota přehledu není třeba do textového formátu a zpět.
    ''' Nemá prakticky význam GUID (D), datum a čas (ToLongTimeString) nebo celé číslo (F0)).
    ''' </summary>
    Private Function JeParametrPrehleduSDatemNastavenNaVychoziHodnotu(NastavenyParametr As clsParametrPrehleduViewModel) As Boolean
        Dim jeNastaven As Boolean = False
        Select Case NastavenyParametr.ParametrPrehledu.Typ
            Case ParametrPrehledu.Typy.DateJeden, ParametrPrehledu.Typy.DateTimeJeden, ParametrPrehledu.Typy.DateRozsah
                'TED jsou všechny zle, protože ukadam celou hodnotu - expression a  Date
            Case ParametrPrehledu.Typy.Text
            Case ParametrPrehledu.Typy.CeleCislo
        End Select
        Return jeNastaven
    End Function

#Region "Where podmínka a její vložení do výsledku přehledu"
    Private mPridejDoWhere As String = "0=1"
    Private mZobrazovatParametry As Boolean = True
    Private mVysledekPrehleduValidni As Boolean = False

    Public Property ZobrazitFiltry As Boolean
        Get
            Return Me.mZobrazitFiltry
        End Get
        Set(value As Boolean)
            ' Setting the same value raises no notifications. Aggregate reports never show
            ' filters.
            If mZobrazitFiltry = value Then Exit Property
            If Me.Prehled.TypPrehledu = clsPrehled.TypyPrehledu.AgregaceSQL Then Exit Property '-- možná v budoucnu udělat nějakou správu podle typu přehledu, ale v této chvíli se mi nechce tím otravovat
            Me.mZobrazitFiltry = value
            Me.OnPropertyChanged("ZobrazitFiltry")
            ' This notification invalidates the cached view source, so the next read rebinds
            ' it.
            Me.OnPropertyChanged("VysledekPrehledu")
        End Set
    End Property

    Private ReadOnly Property VysledekPrehleduBezFiltru As System.Collections.IEnumerable
        Get
            ' Every read lowers WPF binding tracing to Critical for the whole application.
            System.Diagnostics.PresentationTraceSources.DataBindingSource.Switch.Level = SourceLevels.Critical
            ' Returns Nothing when the result is not enumerable.
            Return TryCast(mVysledekPrehledu, System.Collections.IEnumerable) '-- pokud jsou v poli přehledu data
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the result is not a DataTable. Column filter settings are created
    ''' on first need while filters are shown.
    ''' </summary>
    Public ReadOnly Property VysledekPrehleduTabulka As DataTable
        Get
            'SLOUPCE S NASTAVENÝM FILTREM, TABULKA bez filtru
            If Me.ZobrazitFiltry Then
                'Pokud se jedná o zobrazení filtrů pod datovou tabulkou, je nutné zajistit nastavení filtrů v sloupcích
                If Me.mNastaveniFiltruSloupcu Is Nothing Then ZpracujNastaveniFiltruSloupcu()
            End If
            '-- SQL tabulka bez filtru nastaveného v postraním panelu
            Return TryCast(Me.mVysledekPrehledu, DataTable)
        End Get
    End Property
    ''' <summary>
    ''' Only SQL tables produce a typed collection, and only when DatovyTyp has a constructor
    ''' taking a DataTable and the table has ID and Zmeneno columns. Object reports return the
    ''' filtered view.
    ''' </summary>
    Public Function DejKolekciObjektu() As System.Collections.IEnumerable
        Select Case Prehled.TypPrehledu
            Case clsPrehled.TypyPrehledu.AgregaceSQL
                Return Nothing
            Case clsPrehled.TypyPrehledu.KolekceObjektuSQL, clsPrehled.TypyPrehledu.KolekceObjektuMetoda
                Return VysledekPrehledu
            Case clsPrehled.TypyPrehledu.SQLTabulka
                If Me.Prehled.DatovyTyp Is Nothing OrElse Me.VysledekPrehleduTabulka Is Nothing OrElse Not Me.VysledekPrehleduTabulka.Columns.Contains("ID") OrElse Not Me.VysledekPrehleduTabulka.Columns.Contains("Zmeneno") Then Return Nothing
                Dim VstupníParametr As Type = Nothing
                Dim ctor As System.Reflection.ConstructorInfo = Nothing
                VstupníParametr = Prehled.DatovyTyp
                If Not VstupníParametr Is Nothing Then
                    ctor = VstupníParametr.GetConstructor(New Type() {GetType(DataTable)})
                End If
                If ctor Is Nothing Then
                    Return Nothing
                End If
                ' Only the ID and Zmeneno columns of rows passing the current RowFilter are
                ' handed to the constructor.
                Dim DT As DataTable = Me.VysledekPrehleduTabulka.DefaultView.ToTable(False, "ID", "Zmeneno")
                Return CType(ctor.Invoke(New Object() {DT}), System.Collections.IEnumerable)
            Case Else
                Return Nothing
        End Select
    End Function

    Protected Overrides Sub OnPropertyChanged(PropertyName As String)
        Select Case PropertyName
            Case "VysledekPrehledu"
                ' Invalidating here makes the next VysledekPrehledu read reassign
                ' ViewSource.Source.
                Me.mVysledekPrehleduValidni = False
        End Select
        MyBase.OnPropertyChanged(PropertyName)
    End Sub

    Public ReadOnly Property JsouVysledky As Boolean
        Get
            ' For a DataTable this counts all rows, ignoring any RowFilter. Other results stop
            ' at the first item.
            If TryCast(Me.mVysledekPrehledu, DataTable) IsNot Nothing Then Return DirectCast(Me.mVysledekPrehledu, DataTable).Rows.Count > 0
            If Me.VysledekPrehleduBezFiltru IsNot Nothing Then
                For Each row In Me.VysledekPrehleduBezFiltru
                    Return True
                Next
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property PocetZobrazenychZaznamu As Integer
        Get
            Dim iPocetZobrazenychZaznamu = 0
            ' Aggregate reports always report 0. Tables count rows after RowFilter. Other
            ' results count the filtered view.
            If Me.mPrehled.TypPrehledu <> clsPrehled.TypyPrehledu.AgregaceSQL Then
                If Me.VysledekPrehleduTabulka IsNot Nothing Then
                    iPocetZobrazenychZaznamu = Me.VysledekPrehleduTabulka.DefaultView.Count
                Else
                    iPocetZobrazenychZaznamu = If(Me.VysledekPrehledu?.Count, 0) 'PROTOŽE VysledekPrehledu nemusí být až do naplnění DataTable typu DataTable
                End If
            End If
            Return iPocetZobrazenychZaznamu
        End Get
    End Property
#End Region

    Private Sub ObnovFiltr()
        If Me.Prehled.TypPrehledu = clsPrehled.TypyPrehledu.SQLTabulka Then
            Dim l As New List(Of String)
            For Each n In Me.NastaveniFiltruSloupcu
                l.Add(n.DejRowFiltr())
            Next
            ' Column filters are combined with AND, so two filters "a" and "b" become "a AND
            ' b". With no filters the string is empty and DataView shows every row.
            Me.VysledekPrehleduTabulka.DefaultView.RowFilter = Join(l.ToArray, " AND ")
        Else
            ' Refresh reruns FiltrujView for every item.
            Me.ViewSource.View.Refresh()
        End If
        Me.NotifikaceOZmeneSouctu()
        Me.OnPropertyChanged("PocetZobrazenychZaznamu")
    End Sub

    Private ReadOnly Property ViewSource As System.Windows.Data.CollectionViewSource
        Get
            ' A Static local in an instance property is kept per instance, so each result has
            ' one view source with the Filter handler attached once.
            Static vs As System.Windows.Data.CollectionViewSource = Nothing
            If vs Is Nothing Then
                vs = New System.Windows.Data.CollectionViewSource
                AddHandler vs.Filter, AddressOf FiltrujView
            End If
            Return vs
        End Get
    End Property

    Public ReadOnly Property VysledekPrehledu As System.Windows.Data.CollectionView
        Get
            If Me.ZobrazitFiltry Then
                'Pokud se jedná o zobrazení filtrů pod datovou tabulkou, je nutné zajistit nastavení filtrů v sloupcích
                If Me.mNastaveniFiltruSloupcu Is Nothing Then Me.ZpracujNastaveniFiltruSloupcu()
            Else
                ' While filters are hidden, settings are discarded and a notification is
                ' raised on every read.
                Me.mNastaveniFiltruSloupcu = Nothing
                OnPropertyChanged("NastaveniFiltruSloupcu")
            End If
            ' Source is reassigned only after invalidation, which avoids rebuilding the view
            ' on each read.
            If Not Me.mVysledekPrehleduValidni Then
                ViewSource.Source = Me.VysledekPrehleduBezFiltru
                Me.mVysledekPrehleduValidni = True
                'Odběr události CollectionChanged pro sčítání sloupců
                If ViewSource IsNot Nothing AndAlso ViewSource.View IsNot Nothing Then
                    AddHandler ViewSource.View.CollectionChanged, AddressOf View_CollectionChanged
                End If

            End If
            Return ViewSource.View
        End Get
    End Property

    Private Sub FiltrujView(sender As Object, e As System.Windows.Data.FilterEventArgs)
        e.Accepted = True
        If Me.mNastaveniFiltruSloupcu Is Nothing Then
            'Pokud nejsou nastaveny sloupce pro filtrování, pak nemohou vyhovovat žádnému filtru.
            e.Accepted = True : Exit Sub
        End If
        ' An item is rejected by the first filter it fails. A filter that throws is skipped,
        ' which counts as passing.
        For Each n In Me.mNastaveniFiltruSloupcu
            Try
                If Not n.Filtruj(e.Item) Then
                    e.Accepted = False : Exit Sub
                End If
            Catch ex As Exception
                Continue For
            End Try
        Next
    End Sub


#Region "Nastavení filtru sloupců"
    Private mNastaveniFiltruSloupcu As List(Of NastaveniFiltruSloupce) = Nothing
#End Region

    Private mSouctySloupcu As List(Of NastaveniSouctuSloupce) = Nothing

    '-- počítají se jen záznmy přehledu, ne ty které odřeže stránkování
    '-- nemusí se počítat, pokud je dataGrid ve view source, protože v tom pohledu máme k dispozici vše
    '-- ale pro ostatní pohledy, hlavně u SQL tabulky se musís část, která je mimo page, zpracovat a dopočítat ručně


    Private ReadOnly mControlSyncLock As New Object
    Private mControl As System.Windows.Controls.Control

    Private mDefiniceControlu As String

    Private mOrientaceStranky As clsZpracovaniDokumentu.OrientaceStranky = clsZpracovaniDokumentu.OrientaceStranky.NaVysku

    Private mVelikostPisma As clsZpracovaniDokumentu.VelikostPisma = clsZpracovaniDokumentu.VelikostPisma.Stredni

    Private mHodnotyAgregace As DataTable
End Class
