' Holds one group of search results for a single item type within a clsSearchEngine, exposed to
' WPF bindings. The engine passes a DataTable to SetDataTable, which hands it to the engine's
' Dispatcher so that Results, an ObservableCollection, is filled on that thread. Each row's first
' column becomes an item through the type's DejItem factory from clsTypeInfo. The engine's Filtr
' decides how many items are kept and whether this set's own filter is shown. The highlighted
' result is stored in the engine and only relayed here.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class clsResultSet
    Inherits clsViewModelBase
    Private ReadOnly mSearchEngine As clsSearchEngine
    Private ReadOnly mItemType As Type
    Private ReadOnly mFiltr As String


    Friend Sub New(ByVal SearchEngine As clsSearchEngine, ByVal ItemType As Type, ByVal Filtr As String)
        MyBase.New

        mSearchEngine = SearchEngine
        mItemType = ItemType
        mFiltr = Filtr
        ' Each string pairs an engine property with a property of this set, so bindings to
        ' FiltrProZobrazeni and HighLightedResult can refresh when the engine's Filtr or
        ' HighLightedResult changes.
        SledujPropertyChanged(mSearchEngine, "Filtr=>FiltrProZobrazeni", _
                                             "HighLightedResult=>HighLightedResult")
    End Sub

    Public ReadOnly Property Command() As ICommand
        Get
            Return SearchEngine.Command
        End Get
    End Property

    Private ReadOnly Property SearchEngine() As clsSearchEngine
        Get
            Return mSearchEngine
        End Get
    End Property

    Public ReadOnly Property DataTemplate() As DataTemplate
        Get
            Return clsTypeInfo.GetTypeInfo(ItemType).DataTemplate
        End Get
    End Property

    Public ReadOnly Property ItemType() As Type
        Get
            Return mItemType
        End Get
    End Property

    Friend ReadOnly Property Filtr() As String
        Get
            Return mFiltr
        End Get
    End Property

    Public ReadOnly Property FiltrProZobrazeni() As String
        Get
            ' The set's own filter is shown only while the engine has no filter. Once one is
            ' active, this returns Nothing.
            If SearchEngine.Filtr = "" Then
                Return mFiltr
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property PridejFiltrCommand() As ICommand
        Get
            ' A new command is built on every get. It prepends "-", the upper-cased filter and a
            ' space to the engine's query, so filter "abc" with query "x" gives "-ABC x". It does
            ' nothing while the engine already has a filter.
            Return New clsGenericCommand(Sub()
                                             If mSearchEngine.Filtr = "" Then
                                                 mSearchEngine.CoHledat = "-" & Filtr.ToUpper & " " & mSearchEngine.CoHledat
                                             End If
                                         End Sub)
        End Get
    End Property

    Public ReadOnly Property ZobrazDetailVOkneCommand() As ICommand
        Get
            Return New clsGenericCommand(Sub()
                                             ' Builds the same combined query as
                                             ' PridejFiltrCommand but shows it through a new
                                             ' "Hledej" URL. It does this without the
                                             ' engine-filter check.
                                             clsISKAMURL.AddURL("", "Hledej").AddValue("Co", "-" & Filtr.ToUpper & " " & mSearchEngine.CoHledat).ZobrazCommand.Execute(Nothing)
                                         End Sub)
        End Get
    End Property


    Public ReadOnly Property Name() As String
        Get
            Return clsTypeInfo.GetTypeInfo(ItemType).NazevKolekce
        End Get
    End Property

    Public ReadOnly Property TypeInfo() As clsTypeInfo
        Get
            Return clsTypeInfo.GetTypeInfo(ItemType)
        End Get
    End Property

    Private mCelkovyPocet As Integer


    ''' <summary>
    ''' Holds the full row count of the last table, which can exceed Results.Count because the
    ''' loading loop stops early.
    ''' </summary>
    Public Property CelkovyPocet() As Integer
        Get
            Return mCelkovyPocet
        End Get
        Set(value As Integer)
            mCelkovyPocet = value
            OnPropertyChanged("CelkovyPocet")
        End Set
    End Property


    Public Overrides Function ToString() As String
        ' Results.Count is the number of items actually loaded, not CelkovyPocet.
        Return Name & " (" & Results.Count & ")"
    End Function

    Public Sub SetDataTable(ByVal DT As DataTable)
        ' Dispatcher.Invoke is synchronous, so the caller blocks until SetDataTableCore finishes
        ' on the dispatcher thread.
        mSearchEngine.Dispatcher.Invoke(New Action(Of DataTable)(AddressOf SetDataTableCore), DT)
    End Sub

    Private Sub SetDataTableCore(ByVal DT As DataTable)
        Try

            CelkovyPocet = DT.Rows.Count

            If DT.Rows.Count = 0 Then
                ' An empty table removes this set from the engine's ResultSets instead of showing
                ' an empty group.
                mSearchEngine.ResultSets.Remove(Me)
            Else

                Results.Clear()
                Dim HledanaPolozka = 0
                Dim fNewItem As Func(Of String, Object) = clsTypeInfo.GetTypeInfo(ItemType).DejItem
                ' A missing factory throws. The Catch below logs the error, leaving Results
                ' already cleared.
                If fNewItem Is Nothing Then
                    Throw New ArgumentException("Není nastavena metoda DejItem pro typ " & ItemType.FullName)
                End If
                For Each DR As DataRow In DT.Rows
                    HledanaPolozka += 1
                    Dim Item = DR(0)

                    ' Guid keys go to the factory as their string form, and all other values go
                    ' through CStr.
                    If Item.GetType.Equals(GetType(Guid)) Then
                        Results.Add(fNewItem(CType(Item, Guid).ToString))
                    Else
                        Results.Add(fNewItem(CStr(Item)))
                    End If

                    ' Without an engine filter, loading stops at 10 items only when the table has
                    ' more than 15 rows: 15 rows keep all 15, while 16 rows keep 10. With a
                    ' filter, the cap is 30.
                    If SearchEngine.Filtr = "" Then
                        If HledanaPolozka >= 10 And DT.Rows.Count > 15 Then
                            Exit For
                        End If
                    Else
                        If HledanaPolozka >= 30 Then
                            Exit For
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so SetDataTable never throws from here.
            clsLogError.LogError(ex)
        End Try
    End Sub

    Private mRs As ObservableCollection(Of Object) = Nothing
    Public ReadOnly Property Results() As ObservableCollection(Of Object)
        Get
            If mRs Is Nothing Then
                mRs = New ObservableCollection(Of Object)
            End If
            Return mRs
        End Get
    End Property

    Public ReadOnly Property DefaultResult() As Object
        Get
            ' A default result exists only when the engine has URLAktualnihoOknaProRychleOdkazy
            ' set and at least one item is loaded.
            If SearchEngine.URLAktualnihoOknaProRychleOdkazy IsNot Nothing AndAlso Results.Count > 0 Then
                Return Results.Item(0)
            End If
            Return Nothing
        End Get
    End Property

    Public Property HighLightedResult() As Object
        Get
            Return mSearchEngine.HighLightedResult
        End Get
        Set(ByVal value As Object)
            ' Writes go to the engine, so every result set sharing that engine sees the same
            ' highlight.
            mSearchEngine.HighLightedResult = value
        End Set
    End Property

End Class
