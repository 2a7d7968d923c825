' Collects shared helpers used across the program: text and date utilities, null handling,
' conversion between comma-separated ID strings and object collections, formatting of values for
' overview displays, and a DataTable merge. The merge is the most involved part. It copies
' refreshed rows into a cached table by primary key, skips rows whose Zmeneno timestamp is not
' newer, and reports additions and changes through callbacks packed in the Methods structure.
' Day-name lists are built from the current culture on first request and then cached for the life
' of the process.
Imports System.Text
Imports System.DirectoryServices
Imports System.Collections.ObjectModel
Imports System.Security.Principal

Public Class clsGlobalTools
    ''' <summary>
    ''' Decomposing to FormD splits an accented letter into a base letter plus combining marks, and
    ''' dropping the NonSpacingMark characters keeps only the base letters; for example "č" becomes
    ''' "c". The result stays in decomposed form and is not renormalized. Null input throws.
    ''' </summary>
    Public Shared Function OdstranDiakritiku(Retezec As String) As String
        Dim retezec_pom As String = Retezec.Normalize(System.Text.NormalizationForm.FormD)
        Dim sb As New StringBuilder

        For Each c As Char In retezec_pom
            If (Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark) Then
                sb.Append(c)
            End If
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Shifts today by PosunMesicu months and takes day 1 of that month. A value of 0 gives the
    ''' start of the current month and -1 the start of the previous one.
    ''' </summary>
    Public Shared Function DejZacatekMesice(PosunMesicu As Integer) As Date
        Return New Date(Date.Today.AddMonths(PosunMesicu).Year, Date.Today.AddMonths(PosunMesicu).Month, 1)
    End Function

    ''' <summary>
    ''' Uses DaysInMonth for the shifted year and month, so February gives 28 or 29 days depending
    ''' on the leap year.
    ''' </summary>
    Public Shared Function DejKonecMesice(PosunMesicu As Integer) As Date
        Return New Date(Date.Today.AddMonths(PosunMesicu).Year, Date.Today.AddMonths(PosunMesicu).Month, Date.DaysInMonth(Date.Today.AddMonths(PosunMesicu).Year, Date.Today.AddMonths(PosunMesicu).Month))
    End Function

    ''' <summary>
    ''' A null value becomes 0.
    ''' </summary>
    Public Shared Function NNDecimal(X As Nullable(Of Decimal)) As Decimal
        If X.HasValue Then
            Return X
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Sorts numerically rather than as text, so "10,2,33" becomes "2,10,33". Each piece must
    ''' convert with CInt, so an empty piece, such as one left by a trailing comma, throws.
    ''' </summary>
    Public Shared Function SeradIDs(IDs As String) As String
        If String.IsNullOrEmpty(IDs) Then Return ""
        Return String.Join(",", Array.ConvertAll(IDs.Split(","c), Function(f) CInt(f)).OrderBy(Function(f) f))
    End Function

    Public Enum DnyVTydnuEnum
        Kratke
        Dlouhe
    End Enum

    ''' <summary>
    ''' Callbacks passed to Merge. Any member left as Nothing is simply not called, so the default
    ''' structure turns off lookups and events.
    ''' </summary>
    Friend Structure Methods
        Public GetItemMethod As Func(Of Object, DataRowBasedObject)
        Public RaiseItemChangedMethod As Action(Of Object, TableBasedCollectionItemChangedEventArgs)
        Public RaiseNewItemMethod As Action(Of TableBasedCollectionNewItemEventArgs)
    End Structure

    ''' <summary>
    ''' The fixed start date falls on a Monday, so both lists run from Monday to Sunday. Each kind
    ''' of list is built with the culture current at its first request and cached in static locals,
    ''' so later culture changes are not reflected.
    ''' </summary>
    Public Shared Function DnyVTydnu(Typ As DnyVTydnuEnum) As ReadOnlyCollection(Of String)
        Static KratkeNazvyDnu As List(Of String)
        Static DlouheNazvyDnu As List(Of String)
        Select Case Typ
            Case DnyVTydnuEnum.Kratke
                If KratkeNazvyDnu Is Nothing Then
                    KratkeNazvyDnu = New List(Of String)
                    Dim PocatecniDen As Date = New Date(2000, 1, 3)
                    For i As Integer = 0 To 6
                        KratkeNazvyDnu.Add(PocatecniDen.AddDays(i).ToString("ddd"))
                    Next
                End If
                Return KratkeNazvyDnu.AsReadOnly
            Case DnyVTydnuEnum.Dlouhe
                If DlouheNazvyDnu Is Nothing Then
                    DlouheNazvyDnu = New List(Of String)
                    Dim PocatecniDen As Date = New Date(2000, 1, 3)
                    For i As Integer = 0 To 6
                        ' ProperCase capitalizes each word, which matters for cultures whose day
                        ' names are lowercase.
                        DlouheNazvyDnu.Add(StrConv(PocatecniDen.AddDays(i).ToString("dddd"), VbStrConv.ProperCase))
                    Next
                End If
                Return DlouheNazvyDnu.AsReadOnly
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Converts a Monday-based index (0 = Monday, 6 = Sunday) to a Sunday-based one. Index 6
    ''' becomes 0 and every other index goes up by one; for example, 0 becomes 1.
    ''' </summary>
    Public Shared Function ZmenZacatekTydneNaNedeli(Index As Int16) As Int16
        Return IIf(Index > 5, 0, Index + 1)
    End Function

    ''' <summary>
    ''' Inverse of ZmenZacatekTydneNaNedeli: a Sunday-based 0 becomes 6 and every other value goes
    ''' down by one.
    ''' </summary>
    Public Shared Function ZmenZacatekTydneNaPondeli(Index As Int16) As Int16
        Return IIf(Index = 0, 6, Index - 1)
    End Function

    ''' <summary>
    ''' Treats both Nothing and DBNull as missing and returns Replacement for either.
    ''' </summary>
    Public Shared Function IsNull(Value As Object, Replacement As Object) As Object
        If Value Is Nothing OrElse IsDBNull(Value) Then Return Replacement Else Return Value
    End Function


    ''' <summary>
    ''' Passes a default Methods value, so no callbacks run, and rows missing from Original are
    ''' added.
    ''' </summary>
    Friend Shared Sub Merge(Original As DataTable, NewData As DataTable)
        Merge(Original, NewData, Nothing, True)
    End Sub


    ''' <summary>
    ''' Rows are matched on the first primary key column of NewData and looked up with Rows.Find, so
    ''' Original needs a primary key on that same column. Rows missing from Original are added only
    ''' when AddNewItems is True and are skipped otherwise.
    ''' </summary>
    Friend Shared Sub Merge(Original As DataTable, NewData As DataTable, Methods As Methods, AddNewItems As Boolean)
        If NewData.Rows.Count = 0 Then
        ElseIf NewData.Columns.Count <> Original.Columns.Count Then
            Original.Merge(NewData)
        Else
            For Each Row As DataRow In NewData.Rows
                Dim OriginalRow As DataRow = Original.Rows.Find(Row(NewData.PrimaryKey(0)))
                Dim Nalezeno As Boolean = OriginalRow IsNot Nothing
                If Not Nalezeno AndAlso AddNewItems Then
                    Try
                        Dim NewRow As DataRow = Original.Rows.Add(Row.ItemArray)
                        ' AcceptChanges marks the added row Unchanged, so it is not seen as a
                        ' pending insert.
                        NewRow.AcceptChanges()
                        If Methods.RaiseNewItemMethod IsNot Nothing Then
                            Methods.RaiseNewItemMethod(New TableBasedCollectionNewItemEventArgs(NewRow))
                        End If
                    Catch Err As ConstraintException
                        ' If adding the row breaks a constraint, the key is looked up again. If
                        ' the row now exists, it is updated like a found row; otherwise the
                        ' exception propagates.
                        OriginalRow = Original.Rows.Find(Row(NewData.PrimaryKey(0)))
                        If OriginalRow Is Nothing Then
                            Throw
                        Else
                            Nalezeno = True
                        End If
                    End Try
                End If
                If Nalezeno Then
                    ' An existing row whose Zmeneno is the same as or later than the incoming one
                    ' is left untouched, so older data never overwrites newer data.
                    If NewData.Columns.Contains("Zmeneno") AndAlso CDate(OriginalRow("Zmeneno")) >= CDate(Row("Zmeneno")) Then
                    Else
                        Dim Changed As Boolean = False
                        Dim ChangedItem As DataRowBasedObject = Nothing
                        Try
                            If Methods.GetItemMethod IsNot Nothing Then
                                Dim ID = Row(NewData.PrimaryKey(0))
                                ChangedItem = Methods.GetItemMethod(ID)
                                If ChangedItem IsNot Nothing Then
                                    ' Change logging on the wrapping object is turned off while
                                    ' the row is rewritten. The Finally block turns it back on,
                                    ' even if an exception occurs.
                                    ChangedItem.LogChangeToCollection = False
                                End If
                            End If
                            For Each Column As DataColumn In Original.Columns
                                ' Values are compared boxed with Equals, so DBNull matches DBNull.
                                ' Columns are taken from Original and read from the incoming row
                                ' by name.
                                If Not OriginalRow(Column.ColumnName).Equals(Row(Column.ColumnName)) Then
                                    OriginalRow(Column.ColumnName) = Row(Column.ColumnName)
                                    Changed = True
                                End If
                            Next
                            If Changed Then
                                If ChangedItem IsNot Nothing Then
                                    ' MyRowChanged supplies the property names reported in the
                                    ' change event. The event is raised only when an object was
                                    ' found for the key.
                                    Dim ChangedProperties As String() = ChangedItem.MyRowChanged
                                    If Methods.RaiseItemChangedMethod IsNot Nothing Then
                                        Methods.RaiseItemChangedMethod(ChangedItem, New TableBasedCollectionItemChangedEventArgs(ChangedItem, ChangedProperties))
                                    End If
                                End If
                                ' Accepting changes leaves the merged row Unchanged, so merged
                                ' values are not treated as local edits.
                                OriginalRow.AcceptChanges()
                            End If
                        Finally
                            If ChangedItem IsNot Nothing Then
                                ChangedItem.LogChangeToCollection = True
                            End If
                        End Try
                    End If
                End If
            Next
        End If
    End Sub

    Public Shared ReadOnly Property MaxDate As Date
        Get
            Return New Date(2200, 1, 1)
        End Get
    End Property

    Public Shared ReadOnly Property MinDate As Date
        Get
            Return New Date(1900, 1, 1)
        End Get
    End Property

    ''' <summary>
    ''' Turns a comma-separated ID string into objects by calling the DejItem lookup registered for
    ''' T on each ID. A null or empty string gives an empty collection. A type without DejItem, or
    ''' any exception during a lookup, gives Nothing rather than a partial collection.
    ''' </summary>
    Public Shared Function NactiObjektyZRetezce(Of T As DataRowBasedObject)(Retezec As String) As ObservableCollection(Of T)
        Try
            If String.IsNullOrEmpty(Retezec) Then
                Return New ObservableCollection(Of T)
            End If
            Dim IDs As String() = Retezec.Split(",")
            Dim Kolekce As ObservableCollection(Of T) = New ObservableCollection(Of T)
            If clsTypeInfo.GetTypeInfo(GetType(T)).DejItem Is Nothing Then
                Return Nothing
            End If
            For Each s As String In IDs

                Kolekce.Add(clsTypeInfo.GetTypeInfo(GetType(T)).DejItem(s))
            Next
            Return Kolekce
        Catch e As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of NactiObjektyZRetezce. It joins each item's ID, passed through
    ''' clsSQLDatabase.NotNull, with commas, and an empty collection gives an empty string.
    ''' </summary>
    Public Shared Function DejIDCkaObjektu(Of T As IID)(Kolekce As ObservableCollection(Of T)) As String
        Dim j As Integer = 0
        Dim lst As New List(Of String)

        While j < Kolekce.Count
            lst.Add(clsSQLDatabase.NotNull(Kolekce(j).ID))
            j = j + 1
        End While

        Return Join(lst.ToArray, ",")

    End Function

    ''' <summary>
    ''' Nothing and DBNull show as empty text. True shows as a check mark (U+2713) and False as
    ''' empty, so boolean columns display only the ticked cells.
    ''' </summary>
    Public Shared Function StringDoPrehledu(Hodnota As Object) As String
        If Hodnota Is Nothing OrElse IsDBNull(Hodnota) Then
            Return ""
        End If
        If Hodnota.GetType.Equals(GetType(Boolean)) Then
            Return If(CBool(Hodnota), ChrW(10003), "")
        End If
        Return Hodnota.ToString
    End Function

    Public Shared Function StringDoPrehledu(Hodnota As Object, StringFormat As String) As String
        If Hodnota Is Nothing OrElse IsDBNull(Hodnota) Then
            Return ""
        End If
        If Hodnota.GetType.Equals(GetType(Boolean)) Then
            Return If(CBool(Hodnota), ChrW(10003), "")
        End If

        ' A format starting with "{" is used as a composite format with the value as argument 0;
        ' for example, "{0:N2}" turns 1234.5 into 1,234.50 under the en-US culture.
        If StringFormat IsNot Nothing AndAlso StringFormat.StartsWith("{") Then
            Return String.Format(StringFormat, Hodnota)
        End If

        ' Any other format is applied only to Date, Decimal and Double values. Other types, such
        ' as Integer, fall through to plain ToString and ignore the format.
        If StringFormat IsNot Nothing AndAlso Hodnota.GetType.Equals(GetType(Date)) Then
            Dim D As Date = CDate(Hodnota)
            Return D.ToString(StringFormat)
        End If

        If StringFormat IsNot Nothing AndAlso Hodnota.GetType.Equals(GetType(Decimal)) Then
            Dim D As Decimal = CDec(Hodnota)
            Return D.ToString(StringFormat)
        End If

        If StringFormat IsNot Nothing AndAlso Hodnota.GetType.Equals(GetType(Double)) Then
            Dim D As Double = CDbl(Hodnota)
            Return D.ToString(StringFormat)
        End If

        Return Hodnota.ToString
    End Function
End Class
