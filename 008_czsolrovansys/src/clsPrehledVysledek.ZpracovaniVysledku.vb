#Region "Imports"

Imports System.Text
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports cz.solrovan.common
Imports System.Windows.Documents
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml
Imports System.Windows.Markup
Imports System.Windows

#End Region 'Imports

Partial Public Class clsPrehledVysledek
    Inherits clsViewModelBase

#Region "Declarations"

#Region "Variables"


    ''' <summary>
    ''' Vytvoří definici pro nastavení filtrů. Pokrývá pouze prostý filtr ve sloupci.
    ''' </summary>
    Private Sub ZpracujNastaveniFiltruSloupcu()

        mNastaveniFiltruSloupcu = New List(Of NastaveniFiltruSloupce)

#Region "            cache controls"
        Dim dgVysledek = TryCast(Me.Control, DataGrid)
#End Region

        ' SQL table results take each column's type from the DataTable schema of
        ' VysledekPrehleduTabulka. Every other kind reads property types from the item type
        ' reported by Prehled.DatovyTyp. Both branches add exactly one filter per grid column, in
        ' column order, so the list lines up with dgVysledek.Columns.
        If Prehled.TypPrehledu = clsPrehled.TypyPrehledu.SQLTabulka Then

            For Each column In dgVysledek.Columns
                ' DejBinding gives Nothing for template, button and other unbound columns. Those
                ' columns get a hidden filter whose CoBindovat stays Nothing.
                Dim db = DejBinding(column)
                Dim coBindovat As String = Nothing
                If Not db Is Nothing Then
                    coBindovat = db.Path.Path
                End If
                Try
                    If coBindovat Is Nothing Then
                        mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceSkryty(Me, column) With {.CoBindovat = coBindovat})
                    Else
                        ' The binding path must match a DataTable column name. If it doesn't, the
                        ' indexer returns Nothing and reading DataType throws, so the Catch below
                        ' falls back to a text filter.
                        Dim Type = VysledekPrehleduTabulka.Columns(coBindovat).DataType
                        ' Nullable types are unwrapped so that, for example, a nullable Date picks
                        ' the same date filter as a plain Date.
                        If Nullable.GetUnderlyingType(Type) IsNot Nothing Then Type = Nullable.GetUnderlyingType(Type)
                        ' Date gets the date filter. Decimal, Integer, Int16 and Double get the
                        ' numeric filter. Any other type, such as Long or Boolean, gets the text
                        ' filter.
                        If Type.Equals(GetType(Date)) Then
                            mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceDatum(Me, column) With {.CoBindovat = coBindovat})
                        ElseIf Type.Equals(GetType(Decimal)) Or
                            Type.Equals(GetType(Integer)) Or
                            Type.Equals(GetType(Int16)) Or
                            Type.Equals(GetType(Double)) Then
                            mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceDecimal(Me, column) With {.CoBindovat = coBindovat})
                        Else
                            mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceText(Me, column) With {.CoBindovat = coBindovat})
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure while resolving the type still adds one text filter, so the
                    ' column count of the list is kept.
                    mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceText(Me, column) With {.CoBindovat = coBindovat})
                End Try
            Next
        Else


            ' Reads a public static member named GetItemType through reflection, also searching
            ' base types because of FlattenHierarchy, and casts the result to Type. This call is
            ' outside the Try blocks, so a failure here leaves the method without raising the
            ' notification.
            Dim itemType As Type = CType(Me.Prehled.DatovyTyp.InvokeMember("GetItemType",
            System.Reflection.BindingFlags.Static Or
            System.Reflection.BindingFlags.GetProperty Or
            System.Reflection.BindingFlags.FlattenHierarchy Or
            System.Reflection.BindingFlags.Public,
            Nothing, Nothing, New Object() {}), Type)


            For Each column In dgVysledek.Columns
                Dim db = DejBinding(column)
                Dim coBindovat As String = Nothing
                If Not db Is Nothing Then
                    coBindovat = db.Path.Path
                End If
                Try
                    If coBindovat Is Nothing Then
                        mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceSkryty(Me, column) With {.CoBindovat = coBindovat})
                    Else
                        ' The path is resolved against the item type by a helper. Unlike the SQL
                        ' branch, this branch lists no Int16, so Int16 properties fall through to
                        ' the text filter.
                        Dim Type = clsVerejnePropertky.DejTypHodnotyZCesty(itemType, coBindovat)
                        If Nullable.GetUnderlyingType(Type) IsNot Nothing Then Type = Nullable.GetUnderlyingType(Type)
                        If Type.Equals(GetType(Date)) Then
                            mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceDatum(Me, column) With {.CoBindovat = coBindovat})
                        ElseIf Type.Equals(GetType(Decimal)) Or
                            Type.Equals(GetType(Integer)) Or
                            Type.Equals(GetType(Double)) Then
                            mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceDecimal(Me, column) With {.CoBindovat = coBindovat})
                        Else
                            mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceText(Me, column) With {.CoBindovat = coBindovat})
                        End If
                    End If
                Catch ex As Exception
                    mNastaveniFiltruSloupcu.Add(New NastaveniFiltruSloupceText(Me, column) With {.CoBindovat = coBindovat})
                End Try
            Next
        End If

        ' Raised only once the whole list is built, so bindings never see a partly filled list.
        OnPropertyChanged("NastaveniFiltruSloupcu")

    End Sub
    Public ReadOnly Property NastaveniFiltruSloupcu As List(Of NastaveniFiltruSloupce)
        Get
            Return mNastaveniFiltruSloupcu
        End Get
    End Property

    ''' <summary>
    ''' A Nothing path returns Nothing, which is the case for hidden filters. HasItem and Item are
    ''' resolved late-bound at run time, so the item must expose both. Otherwise the value is read
    ''' by path, and any failure there also yields Nothing.
    ''' </summary>
    Private Shared Function DejHodnotuProFiltr(Item As Object, CoBindovat As String) As Object

        Dim result As Object = Nothing

        If CoBindovat Is Nothing Then Return Nothing

        If Item.HasItem(CoBindovat) Then
            result = Item.Item(CoBindovat)
        Else
            Try
                result = clsVerejnePropertky.DejHodnotuZCesty(Item, CoBindovat)
            Catch ex As Exception
                'proste nepovedlo se dostat od objektu danou hodnotu
            End Try
        End If

        Return result
    End Function

    Public ReadOnly Property SmazFiltry As ICommand
        Get
            ' Each read creates a new command instance bound to SmazFiltryProved.
            Return New clsGenericCommand(AddressOf SmazFiltryProved)
        End Get
    End Property

#End Region 'Variables

#Region "          Součty"
    Public ReadOnly Property SouctySloupcu As List(Of NastaveniSouctuSloupce)
        Get
            Return mSouctySloupcu
        End Get
    End Property

    ''' <summary>
    ''' Asks every sum entry to raise its own change notification. It does nothing while no sums
    ''' have been built.
    ''' </summary>
    Private Sub NotifikaceOZmeneSouctu()
        If Not mSouctySloupcu Is Nothing Then
            For Each item As NastaveniSouctuSloupce In mSouctySloupcu
                item.OnSoucetChanged()
            Next
        End If
    End Sub

    Private Sub ZpracujSoucty()
        Dim dgVysledek = TryCast(Me.Control, DataGrid)

        If dgVysledek Is Nothing Then Exit Sub

        ' Sums are built only if at least one column has the Soucet attached property set. When
        ' none has it, the list is not rebuilt and only the property notification below is raised.
        Dim maSoucty As Boolean = False
        For Each column In dgVysledek.Columns
            If cz.solrovan.common.ColumnPropertiesExtension.GetSoucet(column) Then
                maSoucty = True
                Exit For
            End If

        Next
        If maSoucty Then
            mSouctySloupcu = New List(Of NastaveniSouctuSloupce)

            ' One entry per grid column, so the list stays aligned with the columns. An entry is
            ' active only when a sum is requested and the column has a binding path.
            For Each column In dgVysledek.Columns
                Dim soucet = cz.solrovan.common.ColumnPropertiesExtension.GetSoucet(column)
                Dim db = DejBinding(column)
                Dim coBindovat As String = Nothing
                If Not db Is Nothing Then
                    coBindovat = db.Path.Path
                End If
                If Not coBindovat Is Nothing AndAlso soucet Then
                    mSouctySloupcu.Add(New NastaveniSouctuSloupce(Me, column, True) With {.CoBindovat = coBindovat})
                Else
                    mSouctySloupcu.Add(New NastaveniSouctuSloupce(Me, column, False) With {.CoBindovat = coBindovat})
                End If
            Next
        End If
        OnPropertyChanged("SouctySloupcu")
    End Sub


#End Region '          Součty

    Public ReadOnly Property PodrobnyPopis As String
        Get

            ' Each parameter with both a non-empty prompt and a non-empty value adds "Prompt:
            ' value" text, normally ending the line.
            Dim sb As New StringBuilder
            For Each Parametr In Parametry
                If Not String.IsNullOrEmpty(Parametr.ParametrPrehledu.Prompt) And Not String.IsNullOrEmpty(Parametr.Hodnota) Then
                    sb.Append(Parametr.ParametrPrehledu.Prompt & ": ")

                    Select Case Parametr.ParametrPrehledu.Typ
                        Case ParametrPrehledu.Typy.DateTimeJeden, ParametrPrehledu.Typy.DateJeden
                            sb.AppendLine(Parametr.HodnotaDatumZacatek)
                        Case ParametrPrehledu.Typy.DateMesic

                            ' Formats the start date as the full month name plus the four-digit
                            ' year, in the current culture.
                            sb.AppendLine(Parametr.HodnotaDatumZacatek.ToString("MMMM yyyy"))

                        Case ParametrPrehledu.Typy.DateTimeRozsah, ParametrPrehledu.Typy.DateRozsah
                            ' Both ends use the default Date-to-String conversion, joined by " -
                            ' ".
                            sb.AppendLine(Parametr.HodnotaDatumZacatek & " - " & Parametr.HodnotaDatumKonec)

                        Case ParametrPrehledu.Typy.Terminaly
                            Dim Lomitko As String = ""
                            ' The value is a comma-separated list of IDs. Each ID is converted to
                            ' Short, so a non-numeric or out-of-range ID throws, and is then
                            ' looked up for its name. Lomitko is empty before the first name, so
                            ' "3,5" yields the name of 3, then ", ", then the name of 5, with no
                            ' leading separator.
                            For Each item As String In Parametr.Hodnota.Split(",")
                                Dim IItem = CType(item, Short)
                                sb.Append(Lomitko & TableBasedCollection(Of clsTerminal, Short).GetItem(IItem).Nazev)
                                Lomitko = ", "
                            Next
                            sb.AppendLine()

                        Case ParametrPrehledu.Typy.Provozy, ParametrPrehledu.Typy.Provozy, ParametrPrehledu.Typy.Provozy
                            Dim Lomitko As String = ""
                            For Each item As String In Parametr.Hodnota.Split(",")
                                Dim IItem = CType(item, Short)
                                sb.Append(Lomitko & TableBasedCollection(Of clsProvoz, Short).GetItem(IItem).Nazev)
                                Lomitko = ", "
                            Next
                            sb.AppendLine()

                        Case ParametrPrehledu.Typy.SQLEnum
                            Dim Lomitko As String = ""
                            For Each item As String In Parametr.Hodnota.Split(",")
                                Dim IItem = CType(item, Short)
                                sb.Append(Lomitko & TableBasedCollection(Of clsProvoz, Short).GetItem(IItem).Nazev)
                                Lomitko = ", "
                            Next
                            sb.AppendLine()

                        Case ParametrPrehledu.Typy.SQLEnum
                            If Not String.IsNullOrEmpty(Parametr.Hodnota) Then
                                Dim Lomitko As String = ""
                                For Each radka In Parametr.Hodnota.Split(",")
                                    Dim sp As New clsPrehledVysledek.PorovnaniHodnoty
                                    sp.Hodnota = radka
                                    If sp.Hodnota.StartsWith("N'") And sp.Hodnota.EndsWith("'") Then
                                        sp.Hodnota = sp.Hodnota.Substring(2, sp.Hodnota.Length - 3)
                                    End If
                                    Dim enumka = Parametr.ParametrPrehledu.KolekceSQLEnum.SingleOrDefault(AddressOf sp.Porovnej)
                                    If Not enumka Is Nothing AndAlso Not String.IsNullOrEmpty(enumka.Popis) Then
                                        sb.Append(Lomitko & enumka.Popis)
                                        Lomitko = ", "
                                    End If
                                Next
                                sb.AppendLine()
                            End If
                        Case ParametrPrehledu.Typy.Logicke
                            If Parametr.HodnotaLogicke Then
                                ' Prints one of two texts from Roos.GRS, chosen by HodnotaLogicke.
                                sb.AppendLine(cz.solrovan.common.Roos.GRS(473))
                            Else
                                sb.AppendLine(cz.solrovan.common.Roos.GRS(474))
                            End If

                        Case ParametrPrehledu.Typy.CeleCislo
                            Debug.Print(Parametr.ParametrPrehledu.Nazev)
                            Dim n = Parametr.ParametrPrehledu.Nazev
                            Dim Val As String = ""
                            ' For parameters named "ID…", the first type info whose NazevTabulky
                            ' follows "ID" in the name supplies a DejItem function. The display
                            ' text is that function's result for the raw value. Because matching
                            ' uses StartsWith, table "X" matches both "IDX" and "IDXY". If the
                            ' call throws, the search goes on with the next type info.
                            If n.StartsWith("ID") Then
                                For Each ele As cz.solrovan.common.clsTypeInfo In cz.solrovan.common.clsTypeInfo.GetAllInfos
                                    If n.StartsWith("ID" & ele.NazevTabulky) Then
                                        Try
                                            Val = CType(ele.DejItem, Func(Of String, Object)).Invoke(Parametr.Hodnota).ToString
                                            Exit For
                                        Catch ex As Exception

                                        End Try

                                    End If
                                Next
                            End If
                            ' When no lookup produced text, the raw value is printed.
                            If Val = "" Then Val = Parametr.Hodnota
                            sb.AppendLine(Val)
                        Case Else
                            sb.AppendLine(Parametr.Hodnota)
                    End Select

                End If
            Next

            ' Returns Nothing instead of an empty string when no parameter qualified, so an empty
            ' description can be told apart.
            Return IIf(sb.Length = 0, Nothing, sb.ToString)
        End Get
    End Property

#Region "PridejDoWhere"

    ''' <summary>
    ''' Doplňující podmínka, kterou se nahradí "@PridejDoWhere" v SQL definici přehledu.
    ''' </summary>
    Public Property PridejDoWhere As String
        Get
            Return mPridejDoWhere
        End Get
        Set(ByVal value As String)
            mPridejDoWhere = value
        End Set
    End Property

#End Region 'PridejDoWhere

#End Region 'Declarations

#Region "Commands"

    Public ReadOnly Property ZobrazDetailCommand As ICommand
        Get
            ' Each read creates a new command instance bound to ZobrazDetailProved.
            Return New clsGenericCommand(AddressOf ZobrazDetailProved)
        End Get
    End Property

#End Region 'Commands

#Region "Control"

    Private Function DejControlDleDefinice() As Control
        ' The stored definition is wrapped in a UserControl root that declares the namespace
        ' prefixes. The definition can therefore use those prefixes without declaring them itself.
        Using SR As New StringReader( _
                                "<UserControl" _
                            & " xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""" _
                            & " xmlns:con=""clr-namespace:cz.solrovan.controls;assembly=GarmeNixControls""" _
                            & " xmlns:c=""clr-namespace:cz.solrovan.common;assembly=CommonObjects""" _
                            & " xmlns:sys=""clr-namespace:cz.solrovan.sys;assembly=SystemObjects""" _
                            & " xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""" _
                            & " xmlns:scm=""clr-namespace:System.ComponentModel;assembly=WindowsBase""" _
                            & " xmlns:dat=""clr-namespace:System.Windows.Data;assembly=PresentationFramework"" > " _
                            & DefiniceControlu _
                            & "</UserControl>")
            Using xr As XmlReader = XmlReader.Create(SR)
                Try
                    ' The root's content must be a Control. A DataGrid is renamed to
                    ' PART_dgVysledek whatever name the definition gave it.
                    Dim c = CType(CType(XamlReader.Load(xr), UserControl).Content, Global.System.Windows.Controls.Control)
                    Dim dg = TryCast(c, DataGrid)
                    If Not dg Is Nothing Then
                        dg.Name = "PART_dgVysledek"
                    End If

                    ' Detaches the control from the temporary UserControl. A WPF element can have
                    ' only one logical parent, and the caller will host it elsewhere.
                    CType(c.Parent, UserControl).Content = Nothing

                    Return c
                Catch ex As Exception

                End Try

            End Using
        End Using

        ' Reached when parsing or casting throws, since the Catch swallows the error. Callers of
        ' Control must therefore handle Nothing.
        Return Nothing
    End Function

    Public ReadOnly Property Control As Control
        Get

            ' Double-checked locking builds the control at most once per definition. The
            ' DefiniceControlu setter resets mControl to Nothing, and a Nothing result from
            ' parsing is retried on the next read.
            If mControl Is Nothing Then
                SyncLock mControlSyncLock
                    If mControl Is Nothing Then
                        mControl = DejControlDleDefinice()
                    End If
                End SyncLock
            End If

            Return mControl
        End Get
    End Property


    Private Property DefiniceControlu As String
        Get

            ' Aggregation results use the definition stored on this object. Every other type reads
            ' the definition held by Prehled.
            Select Case Prehled.TypPrehledu
                Case clsPrehled.TypyPrehledu.AgregaceSQL
                    Return mDefiniceControlu
                Case Else
                    Return mPrehled.DefiniceControlu
            End Select

        End Get
        Set(value As String)

            ' Only a changed value drops the cached control and notifies Control, so the next read
            ' parses the new definition.
            If Not mDefiniceControlu = value Then
                mDefiniceControlu = value

                mControl = Nothing
                OnPropertyChanged("Control")
            End If
            ' The setter always blanks the definition held by Prehled, leaving the value stored
            ' here as the one kept.
            If Not mPrehled.DefiniceControlu = "" Then
                mPrehled.DefiniceControlu = ""
            End If
        End Set
    End Property

#End Region 'Control

#Region "Vysledek"

    Public Sub ZpracujVysledekPrehledu()
        Try
            ' The wait cursor covers the whole processing. Finally restores it even when
            ' processing fails, and errors are logged, not rethrown.
            Mouse.OverrideCursor = Cursors.Wait
            ' Each branch fills the result for its report type. ParametryDoHlavicky, ZpracujSoucty
            ' and the notifications run only if that branch completes without throwing.
            Select Case Prehled.TypPrehledu
                Case clsPrehled.TypyPrehledu.KolekceObjektuSQL
                    ZpracujVysledekPrehleduKolekceSQL()
                Case clsPrehled.TypyPrehledu.KolekceObjektuMetoda
                    ZpracujVysledekPrehleduKolekceMetoda()
                Case clsPrehled.TypyPrehledu.AgregaceSQL
                    ZpracujVysledekPrehleduAgregaceSQL()
                Case clsPrehled.TypyPrehledu.SQLTabulka
                    ZpracujVysledekPrehleduSQLTabulka()
            End Select

            ParametryDoHlavicky()

            ZpracujSoucty()

            OnPropertyChanged("JsouVysledky")
            OnPropertyChanged("PocetZobrazenychZaznamu")

        Catch ex As Exception
            clsLogError.LogError(ex)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    Private Sub ZpracujVysledekPrehleduKolekceMetoda()
        Dim datovyTyp = Prehled.DatovyTyp
        If datovyTyp Is Nothing Then Exit Sub

        Dim nazevMetody As String = Prehled.NazevMetody

        ' The method is found by name alone. If it is missing, minfo is Nothing and the next line
        ' throws; an overloaded name makes GetMethod throw. Either way the error is logged by
        ' ZpracujVysledekPrehledu.
        Dim minfo As System.Reflection.MethodInfo = datovyTyp.GetMethod(nazevMetody)
        Dim pocet = Prehled.ParametryPrehledu.Count
        ' A mismatch only shows an error dialog; processing continues and the invoke below may
        ' still fail.
        If Not minfo.GetParameters.Count = pocet Then
            clsJadroISKAM.GetJadro.ErrorDialog("Počet parametrů metody (" & minfo.GetParameters.Count & ") neodpovídá počtu parametrů přehledu (" & pocet & ").")
        End If
        Dim params As Object() = {}

        If pocet > 0 Then
            ReDim params(pocet - 1)
            For i = 0 To Parametry.Count - 1
                Dim par = Parametry(i)
                Dim parType = minfo.GetParameters()(i).ParameterType

                ' The value is chosen by parameter type, and any type not listed leaves Nothing in
                ' its slot.
                Select Case par.ParametrPrehledu.Typ
                    Case ParametrPrehledu.Typy.Text, ParametrPrehledu.Typy.SQLEnum
                        params(i) = parametry(i).Hodnota
                    Case ParametrPrehledu.Typy.DateTimeJeden, ParametrPrehledu.Typy.DateJeden, ParametrPrehledu.Typy.DateMesic
                        params(i) = parametry(i).HodnotaDatumZacatek
                    Case ParametrPrehledu.Typy.CeleCislo
                        params(i) = parametry(i).HodnotaInt
                        ' Reflection's Invoke does not narrow Integer to Short. A Short parameter
                        ' therefore needs the value converted here.
                        If parType.Equals(GetType(Short)) Then
                            params(i) = CShort(params(i))
                        End If
                End Select
            Next
        End If


        ' A String return is treated as SQL text and run on Prehled.DataBase, and the resulting
        ' data is stored. Any other return value is stored as is. Each case notifies the property
        ' that exposes its form.
        If minfo.ReturnType.Equals(GetType(String)) Then
            mVysledekPrehledu = clsSQLDatabase.GetDatabase(Prehled.DataBase).SQL(CStr(minfo.Invoke(Nothing, params)))
            OnPropertyChanged("VysledekPrehleduTabulka")
        Else
            mVysledekPrehledu = minfo.Invoke(Nothing, params)
            OnPropertyChanged("VysledekPrehledu")
        End If

        ' Raised in both cases so the document is rebuilt from the new result.
        OnPropertyChanged("Dokument")
    End Sub


#End Region 'Vysledek

End Class
