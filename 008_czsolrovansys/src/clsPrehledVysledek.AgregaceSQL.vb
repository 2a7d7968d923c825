' Turns an overview definition into one SQL Server query with GROUPING SETS, runs it, and builds
' the XAML text of a read-only DataGrid that shows the result with subtotal rows and columns. The
' select list, the grouping sets and the ORDER BY all use the same positional aliases SLn, RAn and
' DAn; the later pivot and the XAML bindings look columns up by those names. When row aggregations
' exist, the flat result is pivoted so that each distinct row-aggregation key becomes its own set
' of value columns. The method finishes by publishing the grid markup and the table and by raising
' change notifications.
Imports cz.solrovan.common
Imports System.IO
Imports System.Text
Imports System.Collections.ObjectModel

Partial Public Class clsPrehledVysledek
    Inherits clsViewModelBase

    ''' <summary>
    ''' Needs Prehled to be filled in. The order of Prehled.SloupcoveAgregace, RadkoveAgregace and
    ''' DatovaPole sets the alias numbers, the grouping-set order and the sort order, so all three
    ''' must stay stable during the call.
    ''' </summary>
    Private Sub ZpracujVysledekPrehleduAgregaceSQL()
        Dim lSQLDotaz As New Text.StringBuilder
        ' ParametryDoSQL writes its text into the builder first, so that text comes before the
        ' SELECT and the grouping clauses.
        ParametryDoSQL(lSQLDotaz)

        Dim lAgregace As Text.StringBuilder
        lAgregace = New Text.StringBuilder


        lAgregace.AppendLine() ' nutne kvuli jednomu misto su komentare bez konce radku
        lAgregace.Append("SELECT ")

        Dim lOddelovac As String
        lOddelovac = ""

        Dim lPoradiSloupce As Integer
        lPoradiSloupce = 1

        Dim lSLColumns As New List(Of String)
        Dim lSLGR As New List(Of String)

        ' Each column aggregation gives two aliases: SLnGR holds GROUPING(), which is 1 on rows
        ' where that expression is rolled up, and SLn holds the value. The value is cast to
        ' SQL_VARIANT so the column can later take the text CELKEM. For example, a second column
        ' aggregation becomes [SL2GR] and [SL2].
        For Each lSL In Prehled.SloupcoveAgregace
            lSLColumns.Add("GROUPING(" & lSL.SQL & ") as [SL" & lPoradiSloupce & "GR],CAST(" & lSL.SQL & " as SQL_VARIANT) as [SL" & lPoradiSloupce & "]")
            lSLGR.Add("GROUPING(" & lSL.SQL & ")")
            lPoradiSloupce += 1
        Next

        lPoradiSloupce = 1
        For Each lRA In Prehled.RadkoveAgregace
            lSLColumns.Add("GROUPING(" & lRA.SQL & ") as [RA" & lPoradiSloupce & "GR],CAST(" & lRA.SQL & " as SQL_VARIANT) as [RA" & lPoradiSloupce & "]")
            lPoradiSloupce += 1
        Next

        lPoradiSloupce = 1
        ' Data fields are only aliased as DAn. Any aggregate function must already be part of
        ' DatovePole.SQL, because the expression is copied into the select list unchanged.
        For Each lDP In Prehled.DatovaPole
            lSLColumns.Add(lDP.SQL & " as [DA" & lPoradiSloupce & "]")
            lPoradiSloupce += 1
        Next

        ' SLGR is the sum of the column GROUPING flags. For example, it is 0 on a fully detailed
        ' row and 2 when two column aggregations are rolled up. The grid converters and the detail
        ' command read it.
        If lSLGR.Count > 0 Then
            lSLColumns.Add(Join(lSLGR.ToArray, "+") & " AS [SLGR]")
        End If

        lAgregace.AppendLine(Join(lSLColumns.ToArray, ","))

        ' The marker is 22 characters long, so the select list is inserted right after it. The
        ' leading line break added at the start of the select text keeps the SELECT off the
        ' marker's comment line. Without the marker, the select text simply goes before the stored
        ' query.
        If Prehled.SQLDotaz.Contains("--VLOZ SELECT AGREGACE") Then
            Dim lIndex As Integer
            lIndex = Prehled.SQLDotaz.IndexOf("--VLOZ SELECT AGREGACE")
            Dim lTemp As String
            lTemp = Prehled.SQLDotaz.Insert(lIndex + 22, lAgregace.ToString)
            lSQLDotaz.AppendLine(VlozNazvyJoinovanychDatabazi(lTemp))
        Else
            lSQLDotaz.AppendLine(lAgregace.ToString)
            lSQLDotaz.AppendLine(VlozNazvyJoinovanychDatabazi(Prehled.SQLDotaz))
        End If

        ' The first grouping set always holds every column and row aggregation, which gives the
        ' detail rows. The extra subtotal sets are appended later.
        lSQLDotaz.Append("GROUP BY GROUPING SETS ((")

        For Each lSL In Prehled.SloupcoveAgregace
            lSQLDotaz.Append(lOddelovac & lSL.SQL)
            lOddelovac = ", "
        Next

        For Each lRA In Prehled.RadkoveAgregace
            lSQLDotaz.Append(lOddelovac & lRA.SQL)
            lOddelovac = ", "
        Next
        lSQLDotaz.Append(")")

        ' A SortedSet removes duplicate grouping sets that the loops below can produce, and it
        ' puts them in ordinal text order. An empty string becomes the grand-total set ().
        Dim lPoleHodnot As New SortedSet(Of String)

        Dim lHodnoty As New List(Of String)
        Dim lRadkoveHodnoty As New List(Of String)
        Dim lPomList As New List(Of String)
        ' For each column aggregation with ZahrnoutSoucet, one set keeps only the earlier columns
        ' plus all rows, which subtotals this column and the later ones. Then, for each summed row
        ' aggregation, a set keeps the earlier columns and the earlier rows. Example: columns A
        ' (summed) and B, row X (summed), gives the sets "X" and "".
        For Each lSL In Prehled.SloupcoveAgregace
            If lSL.ZahrnoutSoucet Then
                lPomList.AddRange(lHodnoty)
                For inx = 0 To Prehled.RadkoveAgregace.Count - 1
                    lPomList.Add(Prehled.RadkoveAgregace(inx).SQL)
                Next
                lPoleHodnot.Add(Join(lPomList.ToArray, ","))

                lPomList.Clear()
                lRadkoveHodnoty.Clear()
                For Each lRA In Prehled.RadkoveAgregace
                    If lRA.ZahrnoutSoucet Then
                        lPomList.AddRange(lHodnoty)
                        lPomList.AddRange(lRadkoveHodnoty)
                        lPoleHodnot.Add(Join(lPomList.ToArray, ","))
                        lPomList.Clear()
                    End If
                    lRadkoveHodnoty.Add(lRA.SQL)
                Next
            End If
            lHodnoty.Add(lSL.SQL)
        Next

        ' For each row aggregation with ZahrnoutSoucet, this adds a set with all column
        ' aggregations and only the row aggregations before it. That produces subtotal rows for
        ' this row level and every deeper level.
        lRadkoveHodnoty.Clear()
        For Each lRA In Prehled.RadkoveAgregace
            If lRA.ZahrnoutSoucet Then
                For inx = 0 To Prehled.SloupcoveAgregace.Count - 1
                    lPomList.Add(Prehled.SloupcoveAgregace(inx).SQL)
                Next
                lPomList.AddRange(lRadkoveHodnoty)
                lPoleHodnot.Add(Join(lPomList.ToArray, ","))
                lPomList.Clear()
            End If
            lRadkoveHodnoty.Add(lRA.SQL)
        Next

        ' ZahrnoutCelkovyMezisoucet keeps only this one column aggregation plus all rows, and also
        ' one set for each summed row level. Other columns are rolled up while this column stays
        ' split.
        lRadkoveHodnoty.Clear()
        For Each lSL In Prehled.SloupcoveAgregace
            If lSL.ZahrnoutCelkovyMezisoucet Then
                lPomList.Add(lSL.SQL)
                For inx = 0 To Prehled.RadkoveAgregace.Count - 1
                    lPomList.Add(Prehled.RadkoveAgregace(inx).SQL)
                Next
                lPoleHodnot.Add(Join(lPomList.ToArray, ","))
                lPomList.Clear()
                lRadkoveHodnoty.Clear()
                For Each lRA In Prehled.RadkoveAgregace
                    If lRA.ZahrnoutSoucet Then
                        lPomList.Add(lSL.SQL)
                        lPomList.AddRange(lRadkoveHodnoty)
                        lPoleHodnot.Add(Join(lPomList.ToArray, ","))
                        lPomList.Clear()
                    End If
                    lRadkoveHodnoty.Add(lRA.SQL)
                Next
            End If
            lHodnoty.Add(lSL.SQL)
        Next

        ' The join gives ",(set1),(set2)" after the first set. The final ")" then closes the
        ' GROUPING SETS list whether or not extra sets exist.
        If lPoleHodnot.Count > 0 Then
            lSQLDotaz.Append(",(")
            lSQLDotaz.Append(Join(lPoleHodnot.ToArray, "),("))
            lSQLDotaz.Append(")")
        End If
        lSQLDotaz.AppendLine(")")

        If Not Prehled.HavingFiltr Is Nothing AndAlso Prehled.HavingFiltr.Length > 0 Then
            lSQLDotaz.AppendLine(" HAVING " & Prehled.HavingFiltr)
        End If


        ' Each aggregation sorts by its GROUPING flag before its value, so detail rows (0) come
        ' before the subtotal (1) of the same group. DESC applies only to the value. The pivot
        ' below needs this order, because rows with equal SL values must arrive one after another.
        lSQLDotaz.Append("ORDER BY ")
        lOddelovac = ""
        For inx = 1 To Prehled.SloupcoveAgregace.Count
            lSQLDotaz.Append(lOddelovac & "[SL" & inx & "GR], [SL" & inx & "]" & If(Prehled.SloupcoveAgregace(inx - 1).Razeni = SmerRazeni.Sestupne, " DESC", ""))
            lOddelovac = ", "
        Next

        For inx = 1 To Prehled.RadkoveAgregace.Count
            lSQLDotaz.Append(lOddelovac & "[RA" & inx & "GR],[RA" & inx & "]" & If(Prehled.RadkoveAgregace(inx - 1).Razeni = SmerRazeni.Sestupne, " DESC", ""))
            lOddelovac = ", "
        Next

        ' The placeholder is replaced everywhere in the finished text, including inside the stored
        ' query and the inserted select list.
        lSQLDotaz.Replace("%PridejDoWhere%", PridejDoWhere())

        Dim lVysledekAgregace As DataTable
        lVysledekAgregace = clsSQLDatabase.GetDatabase(Prehled.DataBase).SQL(lSQLDotaz.ToString)

        Dim lGridAgregace As StringBuilder
        lGridAgregace = New System.Text.StringBuilder

        ' The grid binds to VysledekPrehleduTabulka. This is why the method raises that property
        ' change at the end.
        lGridAgregace.AppendLine("<DataGrid AutoGenerateColumns=""False"" ItemsSource=""{Binding VysledekPrehleduTabulka}"" IsReadOnly=""True"" CanUserAddRows=""False"" Margin=""1 5 5 0"">")

        lGridAgregace.AppendLine("   <DataGrid.Resources>")
        ' The detail command resource carries this result's mID, so a double-click can find its
        ' way back to this instance.
        lGridAgregace.AppendLine("       <sys:ZobrazDetailPrehleduCommand x:Key=""ZobrazDetail"" IDVysledek=""" & Me.mID.ToString & """/>")
        lGridAgregace.AppendLine("   </DataGrid.Resources>")


        lGridAgregace.AppendLine("   <DataGrid.Columns>")


        Dim lSloupce As ObservableCollection(Of AgregacniSloupec)
        ' CType needs the runtime collection to really be an ObservableCollection(Of
        ' AgregacniSloupec); otherwise it throws InvalidCastException.
        lSloupce = CType(Prehled.SloupcoveAgregace, ObservableCollection(Of AgregacniSloupec))

        For inx = 1 To lSloupce.Count
            Dim lFormatStr As String
            lFormatStr = ""
            If lSloupce(inx - 1).Format <> "" Then
                ' Spaces and braces are escaped with backslashes so the format survives inside the
                ' {Binding ...} markup extension. For example, "{0:N2} Kč" becomes "\{0:N2\}\ Kč".
                lFormatStr = ", StringFormat=" & lSloupce(inx - 1).Format.Replace(" ", "\ ").Replace("{", "\{").Replace("}", "\}")
            End If
            ' A header that starts with "{" gets the "{}" prefix so XAML reads it as text and not
            ' as a markup extension. SecurityElement.Escape protects the XML attribute.
            lGridAgregace.AppendLine("<con:DataGridAggregateColumn Header=""" & If(Left(lSloupce(inx - 1).Nazev, 1) = "{", "{}", "") & System.Security.SecurityElement.Escape(lSloupce(inx - 1).Nazev) & """ Binding=""{Binding Path=SL" & inx & "}""> ")
            lGridAgregace.AppendLine("           <con:DataGridAggregateColumn.CellTemplate>")
            lGridAgregace.AppendLine("               <DataTemplate>")
            ' The converters get SLnGR, so rolled-up cells of this column get their own background
            ' and font weight.
            lGridAgregace.AppendLine("                   <Grid Background=""{Binding Path=SL" & inx & "GR, Converter={con:BlackColorConverter}}"" Margin=""3 0 2 0"">")
            lGridAgregace.AppendLine("                       <TextBlock FontWeight=""{Binding Path=SL" & inx & "GR, Converter={con:FontWeightConverter}}"" Text=""{Binding Path=SL" & inx & lFormatStr & "}"" HorizontalAlignment=""Left"" />")
            lGridAgregace.AppendLine("                   </Grid>")
            lGridAgregace.AppendLine("               </DataTemplate>")
            lGridAgregace.AppendLine("           </con:DataGridAggregateColumn.CellTemplate>")
            lGridAgregace.AppendLine("</con:DataGridAggregateColumn>")
        Next

        ' Row aggregations turn into columns. Each distinct RA key (GROUPING flag plus value) gets
        ' its own group of DA columns, and rows with the same SL values are merged into one row.
        If Prehled.RadkoveAgregace.Count > 0 Then
            Dim lTabulkaHodnot As DataTable
            ' Clone copies only the schema. Removing the RA and DA columns leaves the SL, SLGR and
            ' SLnGR columns, and the per-key value columns are added later.
            lTabulkaHodnot = lVysledekAgregace.Clone

            For inx = 1 To Prehled.RadkoveAgregace.Count
                lTabulkaHodnot.Columns.Remove("RA" & inx)
                lTabulkaHodnot.Columns.Remove("RA" & inx & "GR")
            Next

            For inx = 1 To Prehled.DatovaPole.Count
                lTabulkaHodnot.Columns.Remove("DA" & inx)
            Next

            ' mHodnotyAgregace lists each distinct row-aggregation key once, with a generated
            ' name. The pair of flag and value is needed because a real NULL value and a rolled-up
            ' NULL have to stay apart.
            mHodnotyAgregace = New DataTable
            Dim lKlicSloupce As New List(Of DataColumn)
            Dim lNazvySloupcu As New List(Of String)
            For inx = 1 To Prehled.RadkoveAgregace.Count
                lKlicSloupce.Add(mHodnotyAgregace.Columns.Add("RA" & inx & "GR", lVysledekAgregace.Columns("RA" & inx & "GR").DataType))
                lKlicSloupce.Add(mHodnotyAgregace.Columns.Add("RA" & inx, lVysledekAgregace.Columns("RA" & inx).DataType))
                lNazvySloupcu.Add("RA" & inx & "GR")
                lNazvySloupcu.Add("RA" & inx)
            Next
            mHodnotyAgregace.Columns.Add("Nazev", GetType(String))

            mHodnotyAgregace.PrimaryKey = lKlicSloupce.ToArray

            ' Rolled-up row aggregations return NULL values, so the key columns are set to accept
            ' DBNull after the primary key is assigned.
            For Each lKlicSl In lKlicSloupce
                lKlicSl.AllowDBNull = True
            Next

            'mHodnotyAgregace
            Dim lNovyRadek As DataRow = Nothing
            For Each lRadek As DataRow In lVysledekAgregace.Rows
                Dim lKlice As List(Of Object)
                lKlice = New List(Of Object)
                For inx = 1 To Prehled.RadkoveAgregace.Count
                    lKlice.Add(lRadek("RA" & inx & "GR"))
                    lKlice.Add(lRadek("RA" & inx))
                Next
                Dim lJednaSeKomentar As DataRow
                lJednaSeKomentar = mHodnotyAgregace.Rows.Find(lKlice.ToArray)
                If lJednaSeKomentar Is Nothing Then
                    ' A new key is named KOM plus its position. For example, the third distinct
                    ' key is KOM3, and its value columns become KOM3_DA1, KOM3_DA2 and so on.
                    lKlice.Add("KOM" & (mHodnotyAgregace.Rows.Count + 1))
                    lJednaSeKomentar = mHodnotyAgregace.Rows.Add(lKlice.ToArray)

                    Dim lNazevRadky As String
                    lNazevRadky = lJednaSeKomentar("Nazev")

                    For pinx = 1 To Prehled.DatovaPole.Count
                        lTabulkaHodnot.Columns.Add(lNazevRadky & "_DA" & pinx, lVysledekAgregace.Columns("DA" & pinx).DataType)
                    Next
                End If

                Dim lNazevHodnoty As String
                lNazevHodnoty = lJednaSeKomentar("Nazev")

                ' A pivot row stays open while the SL values and flags match the previous result
                ' row. A change closes it: rolled-up SL cells get CELKEM, the row is added, and a
                ' new row is started.
                If lNovyRadek Is Nothing Then
                    lNovyRadek = lTabulkaHodnot.NewRow
                Else
                    Dim lJeToNovyRadek As Boolean
                    lJeToNovyRadek = False
                    For inx = 1 To Prehled.SloupcoveAgregace.Count
                        ' JsouStejne compares the open row with the current one. A difference in
                        ' any single column value or GROUPING flag starts a new pivot row.
                        If Not JsouStejne(lNovyRadek("SL" & inx), lRadek("SL" & inx)) OrElse Not JsouStejne(lNovyRadek("SL" & inx & "GR"), lRadek("SL" & inx & "GR")) Then
                            lJeToNovyRadek = True
                            Exit For
                        End If
                    Next
                    If lJeToNovyRadek Then
                        For inx = 1 To Prehled.SloupcoveAgregace.Count
                            If lNovyRadek("SL" & inx & "GR") = 1 Then
                                lNovyRadek("SL" & inx) = "CELKEM"
                            End If
                        Next
                        lTabulkaHodnot.Rows.Add(lNovyRadek)
                        lNovyRadek = lTabulkaHodnot.NewRow
                    End If
                End If

                For inx = 1 To Prehled.SloupcoveAgregace.Count
                    lNovyRadek("SL" & inx & "GR") = lRadek("SL" & inx & "GR")
                    lNovyRadek("SL" & inx) = lRadek("SL" & inx)
                Next
                ' SLGR exists only when there is at least one column aggregation, so it is copied
                ' only then.
                If Prehled.SloupcoveAgregace.Count > 0 Then
                    lNovyRadek("SLGR") = lRadek("SLGR")
                End If

                For pinx = 1 To Prehled.DatovaPole.Count
                    lNovyRadek(lNazevHodnoty & "_DA" & pinx) = lRadek("DA" & pinx)
                Next
            Next
            ' The last open row is never closed inside the loop, so it gets the same CELKEM
            ' handling here and is added.
            If Not lNovyRadek Is Nothing Then
                For inx = 1 To Prehled.SloupcoveAgregace.Count
                    If lNovyRadek("SL" & inx & "GR") = 1 Then
                        lNovyRadek("SL" & inx) = "CELKEM"
                    End If
                Next
                lTabulkaHodnot.Rows.Add(lNovyRadek)
            End If
            lVysledekAgregace = lTabulkaHodnot

            Dim lMaSlozeneHodnoty As Boolean
            ' With more than one data field, the data field's name goes into the header so the
            ' columns of one key can be told apart.
            lMaSlozeneHodnoty = (Prehled.DatovaPole.Count > 1)
            Dim lRadky() As DataRow
            ' The keys are sorted by their RAnGR and RAn columns, so the value columns appear in
            ' the same order as the rows would have been sorted, with rolled-up keys after the
            ' detail ones.
            lRadky = mHodnotyAgregace.Select("", Join(lNazvySloupcu.ToArray, ","))
            For Each lRadek In lRadky
                For inx = 1 To Prehled.DatovaPole.Count
                    Dim lDP As DatovePole
                    lDP = Prehled.DatovaPole(inx - 1)
                    Dim lFormatStr As String
                    lFormatStr = ""
                    If lDP.Format <> "" Then
                        lFormatStr = ", StringFormat=" & lDP.Format.Replace(" ", "\ ").Replace("{", "\{").Replace("}", "\}")
                    End If

                    Dim lHodnotyNazvu As List(Of String)
                    lHodnotyNazvu = New List(Of String)
                    Dim lJeCelkem As Boolean
                    lJeCelkem = False
                    ' The header is made of the RA values joined by spaces, with CELKEM for
                    ' rolled-up levels and "null" for DBNull. Example: RA1 = A and RA2 rolled up,
                    ' with two data fields, gives "A CELKEM Suma" and sets lJeCelkem.
                    For ra = 1 To Prehled.RadkoveAgregace.Count
                        If lRadek("RA" & ra & "GR") = 1 Then
                            lHodnotyNazvu.Add("CELKEM")
                            lJeCelkem = True
                        Else
                            lHodnotyNazvu.Add(If(IsDBNull(lRadek("RA" & ra)), "null", lRadek("RA" & ra).ToString))
                        End If
                    Next
                    If lMaSlozeneHodnoty Then
                        lHodnotyNazvu.Add(lDP.Nazev)
                    End If
                    Dim lNazevSl As String
                    lNazevSl = Join(lHodnotyNazvu.ToArray, " ")

                    lGridAgregace.AppendLine("       <con:DataGridAggregateColumn Header=""" & If(lNazevSl.StartsWith("{"), "{}", "") & System.Security.SecurityElement.Escape(lNazevSl) & """ Binding=""{Binding Path=" & lRadek("Nazev") & "_DA" & inx & lFormatStr & "}"">")
                    lGridAgregace.AppendLine("           <con:DataGridAggregateColumn.CellTemplate>")
                    lGridAgregace.AppendLine("               <DataTemplate>")
                    ' A column with any rolled-up row aggregation is drawn with a fixed dark
                    ' background and bold text. Other columns take their look from the row's SLGR.
                    lGridAgregace.AppendLine("                   <Grid " & If(lJeCelkem, " Background=""#212121"" ", " Background=""{Binding Path=SLGR, Converter={con:BlackColorConverter}}"" ") & ">")
                    lGridAgregace.AppendLine("                       <TextBlock Margin=""3 0 2 0"" " & If(lJeCelkem, " FontWeight=""Bold"" ", " FontWeight=""{Binding Path=SLGR, Converter={con:FontWeightConverter}}"" ") & " Text=""{Binding Path=" & lRadek("Nazev") & "_DA" & inx & lFormatStr & "}"" TextAlignment=""" & lDP.Align.ToString & """ />")
                    ' Only columns without a rolled-up row level get the double-click detail
                    ' command. Its parameter holds SLGR, every SLn value and the header text as a
                    ' constant.
                    If Not lJeCelkem Then
                        lGridAgregace.AppendLine("                       <Grid.InputBindings>")
                        lGridAgregace.AppendLine("                           <MouseBinding Gesture=""LeftDoubleClick"" Command=""{StaticResource ZobrazDetail}"" >")
                        lGridAgregace.AppendLine("                               <MouseBinding.CommandParameter>")
                        lGridAgregace.AppendLine("                                   <MultiBinding Converter=""{c:MultiConvList}"">")
                        lGridAgregace.AppendLine("                                       <Binding Path=""SLGR"" />")
                        For sl = 1 To Prehled.SloupcoveAgregace.Count
                            lGridAgregace.AppendLine("                                       <Binding Path=""SL" & sl & """ />")
                        Next
                        ' The header is first escaped for a quoted string inside the ConvConstant
                        ' markup extension (backslash, quote and braces) and then escaped for XML,
                        ' because it sits inside an attribute.
                        lGridAgregace.AppendLine("                                       <Binding Converter=""{c:ConvConstant &quot; " & System.Security.SecurityElement.Escape(lNazevSl.Replace("\", "\\").Replace("""", "\""").Replace("{", "\{").Replace("}", "\}")) & " &quot; }"" />")
                        lGridAgregace.AppendLine("                                   </MultiBinding>")
                        lGridAgregace.AppendLine("                               </MouseBinding.CommandParameter>")
                        lGridAgregace.AppendLine("                           </MouseBinding>")
                        lGridAgregace.AppendLine("                       </Grid.InputBindings>")
                    End If
                    lGridAgregace.AppendLine("                   </Grid>")
                    lGridAgregace.AppendLine("               </DataTemplate>")
                    lGridAgregace.AppendLine("           </con:DataGridAggregateColumn.CellTemplate>")
                    lGridAgregace.AppendLine("       </con:DataGridAggregateColumn>")
                Next
            Next

        Else

            ' With no row aggregations the result is shown as it is. Only the rolled-up SL cells
            ' are overwritten with CELKEM, which works because they were cast to SQL_VARIANT.
            For inx = 1 To Prehled.SloupcoveAgregace.Count
                Dim lRadky() As DataRow
                lRadky = lVysledekAgregace.Select("SL" & inx & "GR = 1", "")
                For Each lRadek In lRadky
                    lRadek("SL" & inx) = "CELKEM"
                Next
            Next


            For inx = 1 To Prehled.DatovaPole.Count
                Dim lDP As DatovePole
                lDP = Prehled.DatovaPole(inx - 1)
                Dim lFormatStr As String
                lFormatStr = ""
                If lDP.Format <> "" Then
                    lFormatStr = ", StringFormat=" & lDP.Format.Replace(" ", "\ ").Replace("{", "\{").Replace("}", "\}")
                End If

                Dim lNazevSl As String
                lNazevSl = lDP.Nazev
                ' Without a pivot, each data field is a single column bound directly to DAn, and
                ' its look follows the row's SLGR.
                lGridAgregace.AppendLine("       <con:DataGridAggregateColumn Header=""" & If(Left(lNazevSl, 1) = "{", "{}", "") & System.Security.SecurityElement.Escape(lNazevSl) & """ Binding=""{Binding Path=DA" & inx & lFormatStr & "}"">")
                lGridAgregace.AppendLine("           <con:DataGridAggregateColumn.CellTemplate>")
                lGridAgregace.AppendLine("               <DataTemplate>")
                lGridAgregace.AppendLine("                   <Grid Background=""{Binding Path=SLGR, Converter={con:BlackColorConverter}}"">")
                lGridAgregace.AppendLine("                       <TextBlock Margin=""3 0 2 0"" FontWeight=""{Binding Path=SLGR, Converter={con:FontWeightConverter}}"" Text=""{Binding Path=DA" & inx & lFormatStr & "}"" HorizontalAlignment=""" & lDP.Align.ToString & """ />")
                lGridAgregace.AppendLine("                   </Grid>")
                lGridAgregace.AppendLine("               </DataTemplate>")
                lGridAgregace.AppendLine("           </con:DataGridAggregateColumn.CellTemplate>")
                lGridAgregace.AppendLine("       </con:DataGridAggregateColumn>")
            Next
        End If

        lGridAgregace.AppendLine("   </DataGrid.Columns>")
        lGridAgregace.AppendLine("</DataGrid>")

        ' DefiniceControlu holds only the markup text. Whatever shows it must provide the sys, con
        ' and c namespace prefixes used above.
        DefiniceControlu = lGridAgregace.ToString

        ' In the pivot branch, the value stored here is the pivoted table and not the raw query
        ' result.
        mVysledekPrehledu = lVysledekAgregace
        OnPropertyChanged("VysledekPrehleduTabulka")
        OnPropertyChanged("Dokument")
    End Sub


End Class
