' Builds the T-SQL batch behind an overview result and turns what it returns into the view model's
' result. ParametryDoSQL writes a DECLARE for the user, the terminal and every overview parameter.
' When a parameter has a value it also writes a SET or INSERT. Both processing routines put that
' block before the overview's query, substitute %PridejDoWhere%, run the batch on the overview's
' database, store the outcome in mVysledekPrehledu and raise change notifications. JenCisla and
' JenLiteraly reduce comma lists to numeric or quoted literals before they go into IN lists and
' VALUES rows, and OtevriRadek opens the window of the object behind a result row.
Imports cz.solrovan.common
Partial Public Class clsPrehledVysledek
    Inherits clsViewModelBase
    ''' <summary>
    ''' Each parameter is declared whatever its value, so the query can always reference its
    ''' variables. An empty Hodnota skips only the assignment, which leaves a scalar variable NULL
    ''' and a table variable empty.
    ''' </summary>
    Private Sub ParametryDoSQL(ByVal SB As System.Text.StringBuilder)
        SB.AppendLine("DECLARE @IDUzivatele INT")
        SB.AppendLine("DECLARE @IDTerminaly INT")

        ' In design mode both variables are declared but never assigned, so they stay NULL.
        If Not clsJadroISKAM.GetJadro().DesignMode Then
            SB.AppendLine("SELECT @IDUzivatele=" + clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro().PrihlasenyUzivatel.ID) + ", ")
            SB.AppendLine("   @IDTerminaly=" + clsSQLDatabase.NotNull(clsJadroISKAM.GetJadro().Terminal.ID))
        End If

        ' Variable names are taken from ParametrPrehledu.Nazev as they stand; range types get two
        ' variables, so Nazev "Obdobi" yields @ObdobiZacatek and @ObdobiKonec.
        For Each Parametr In Parametry
            Select Case Parametr.ParametrPrehledu.Typ
                Case ParametrPrehledu.Typy.CeleCislo
                    'jedináček, pokud není zadaný Zpříjemníme mu to
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " AS INTEGER")
                    If Parametr.Hodnota <> "" Then
                        SB.AppendLine("SET @" + Parametr.ParametrPrehledu.Nazev + "=" + clsSQLDatabase.NotNull(Parametr.HodnotaInt))
                    End If
                ' All three single-date types assign the start of the parsed value,
                ' HodnotaDatumZacatek.
                Case ParametrPrehledu.Typy.DateTimeJeden, ParametrPrehledu.Typy.DateMesic, ParametrPrehledu.Typy.DateJeden
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " AS DATETIME")
                    If Parametr.Hodnota <> "" Then
                        SB.AppendLine("SET @" + Parametr.ParametrPrehledu.Nazev + "=" + clsSQLDatabase.NotNull(Parametr.HodnotaDatumZacatek))
                    End If
                Case ParametrPrehledu.Typy.DateRozsah, ParametrPrehledu.Typy.DateTimeRozsah
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + "Zacatek AS DATETIME")
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + "Konec AS DATETIME")
                    If Parametr.Hodnota <> "" Then
                        Dim pZac As Date = Parametr.HodnotaDatumZacatek
                        Dim pKon As Date = Parametr.HodnotaDatumKonec
                        ' An end value with no time part is widened to the last second of that
                        ' day, so midnight becomes 23:59:59 of the same date and the whole day
                        ' falls inside the range; an end that already carries a time is kept.
                        If pKon.Date = pKon Then
                            pKon = pKon.AddDays(1).AddSeconds(-1)
                        End If
                        SB.AppendLine("SET @" + Parametr.ParametrPrehledu.Nazev + "Zacatek=" + clsSQLDatabase.NotNull(pZac))
                        SB.AppendLine("SET @" + Parametr.ParametrPrehledu.Nazev + "Konec=" + clsSQLDatabase.NotNull(pKon))
                    End If

                Case ParametrPrehledu.Typy.Money
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " AS DECIMAL(12,4)")
                    If Parametr.Hodnota <> "" Then
                        SB.AppendLine("SET @" + Parametr.ParametrPrehledu.Nazev + "=" + clsSQLDatabase.NotNull(Parametr.HodnotaMoney))
                    End If
                Case ParametrPrehledu.Typy.Logicke
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " AS BIT")
                    If Parametr.Hodnota <> "" Then
                        ' The bit is written as a literal 1 or 0 instead of going through NotNull.
                        SB.AppendLine("SET @" + Parametr.ParametrPrehledu.Nazev + "=" + If(Parametr.HodnotaLogicke, "1", "0"))
                    End If

                Case ParametrPrehledu.Typy.StavovaciProvozy,
                     ParametrPrehledu.Typy.Bloky,
                     ParametrPrehledu.Typy.SkladoveProvozy
                    ' The table variable is filled with ID and Nazev of the Provozy rows whose ID
                    ' is in the list. JenCisla drops non-numeric items, and if none remain the
                    ' condition becomes IN (NULL), which matches no row and leaves the table
                    ' empty.
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " TABLE(ID SMALLINT,Nazev VARCHAR(40))")
                    If Parametr.Hodnota <> "" Then
                        SB.AppendLine("INSERT INTO @" + Parametr.ParametrPrehledu.Nazev + "(ID,Nazev) ")
                        SB.AppendLine("SELECT ID, Nazev  ")
                        SB.AppendLine("FROM SyvaZa4.dbo.Provozy T")
                        SB.AppendLine("WHERE T.ID IN (" + JenCisla(Parametr.Hodnota) + ")")
                    End If
                Case ParametrPrehledu.Typy.Provozy
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " TABLE(ID SMALLINT,Nazev VARCHAR(40))")
                    If Parametr.Hodnota <> "" Then
                        SB.AppendLine("INSERT INTO @" + Parametr.ParametrPrehledu.Nazev + "(ID,Nazev) ")
                        SB.AppendLine("SELECT ID, Nazev  ")
                        SB.AppendLine("FROM SyvaZa4.dbo.Provozy T")
                        SB.AppendLine("WHERE T.ID IN (" + JenCisla(Parametr.Hodnota) + ")")
                    End If
                Case ParametrPrehledu.Typy.Terminaly
                    ' Same pattern as the operation lists, but looked up in Terminaly with a
                    ' 20-character name column.
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " TABLE(ID SMALLINT,Nazev VARCHAR(20))")
                    If Parametr.Hodnota <> "" Then
                        SB.AppendLine("INSERT INTO @" + Parametr.ParametrPrehledu.Nazev + "(ID,Nazev) ")
                        SB.AppendLine("SELECT ID, Nazev  ")
                        SB.AppendLine("FROM SyvaZa4.dbo.Terminaly T")
                        SB.AppendLine("WHERE T.ID IN (" + JenCisla(Parametr.Hodnota) + ")")
                    End If


                Case ParametrPrehledu.Typy.Text
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " AS VARCHAR(1000)")
                    If Parametr.Hodnota <> "" Then
                        SB.AppendLine("SET @" + Parametr.ParametrPrehledu.Nazev + "=" + clsSQLDatabase.NotNull(Parametr.Hodnota))
                    End If
                    '12.04.2013
                Case ParametrPrehledu.Typy.SQLEnum
                    ' Only IDs that exist in the parameter's table (with database names
                    ' substituted by VlozNazvyJoinovanychDatabazi) end up in the variable;
                    ' JenLiteraly keeps quoted strings as well as numbers, hence the SQL_VARIANT
                    ' column.
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " TABLE(ID SQL_VARIANT)")
                    If Not String.IsNullOrEmpty(Parametr.Hodnota) Then
                        SB.AppendLine("INSERT INTO @" + Parametr.ParametrPrehledu.Nazev + " (ID)")
                        SB.AppendLine("SELECT ID FROM " + VlozNazvyJoinovanychDatabazi(Parametr.ParametrPrehledu.Tabulka) + " WHERE ID IN(" + JenLiteraly(Parametr.Hodnota) + ")")
                    End If
                Case ParametrPrehledu.Typy.IDs
                    SB.AppendLine("DECLARE @" + Parametr.ParametrPrehledu.Nazev + " TABLE(ID SQL_VARIANT)")
                    If Not String.IsNullOrEmpty(Parametr.Hodnota) Then
                        SB.AppendLine("INSERT INTO @" + Parametr.ParametrPrehledu.Nazev + " (ID)")
                        ' A one-character value equal to one of these four letters is inserted as
                        ' a single quoted string row; anything else is treated as a list of
                        ' numbers.
                        If Parametr.Hodnota.Length < 2 AndAlso ("U".Equals(Parametr.Hodnota) OrElse "L".Equals(Parametr.Hodnota) OrElse "R".Equals(Parametr.Hodnota) OrElse "O".Equals(Parametr.Hodnota)) Then
                            SB.AppendLine("VALUES('" & Parametr.Hodnota & "')")
                        Else
                            ' Each number becomes its own row: "1, 2,x,3" is reduced to "1,2,3"
                            ' and then written as VALUES(1),(2),(3). If no number survives,
                            ' JenCisla returns NULL and one NULL row is inserted.
                            SB.AppendLine("VALUES(" & JenCisla(Parametr.Hodnota).Replace(",", "),(") & ")")
                        End If

                    End If
            End Select

        Next
    End Sub
    ''' <summary>
    ''' Splits on commas, trims each item and keeps only those Decimal parses under the invariant
    ''' culture, rewritten in invariant form, so " 5 ,abc, 2.50" gives "5,2.50". Returning "NULL"
    ''' when nothing is left keeps IN (...) and VALUES(...) syntactically valid.
    ''' </summary>
    Private Shared Function JenCisla(ByVal Hodnota As String) As String
        Dim lCisla As New List(Of String)
        For Each lPolozka As String In Hodnota.Split(","c)
            Dim lCislo As Decimal
            If Decimal.TryParse(lPolozka.Trim(), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, lCislo) Then
                lCisla.Add(lCislo.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        If lCisla.Count = 0 Then Return "NULL"
        Return String.Join(",", lCisla)
    End Function
    Private Shared Function JenLiteraly(ByVal Hodnota As String) As String
        Dim lHodnoty As New List(Of String)
        ' Each match is either a quoted string with an optional N prefix, in which doubled quotes
        ' stay inside the literal and commas do not split it, or a run of characters that are
        ' neither comma nor quote; "1,'a,b',N'x'" yields 1, 'a,b' and N'x'.
        For Each lShoda As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Hodnota, "[Nn]?'(?:[^']|'')*'|[^,']+")
            Dim lPolozka As String = lShoda.Value.Trim()
            ' Only the quoted alternative can end with a quote, so such matches are kept verbatim;
            ' every other match must parse as a decimal or is dropped.
            If lPolozka.EndsWith("'") Then
                lHodnoty.Add(lPolozka)
            Else
                Dim lCislo As Decimal
                If Decimal.TryParse(lPolozka, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, lCislo) Then
                    lHodnoty.Add(lCislo.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
            End If
        Next
        If lHodnoty.Count = 0 Then Return "NULL"
        Return String.Join(",", lHodnoty)
    End Function
    ''' <summary>
    ''' After the batch runs, the loaded DataTable is announced through clsSystemSignaler. If
    ''' DatovyTyp has a constructor taking a DataTable, an instance built from the table becomes the
    ''' result; otherwise the raw Rows collection is stored.
    ''' </summary>
    Private Sub ZpracujVysledekPrehleduKolekceSQL()
        Dim lSql As New System.Text.StringBuilder
        ParametryDoSQL(lSql)
        lSql.AppendLine(VlozNazvyJoinovanychDatabazi(Prehled.SQLDotaz))
        ' The replacement runs after the query has been appended, so a placeholder inside
        ' Prehled.SQLDotaz is substituted too.
        lSql.Replace("%PridejDoWhere%", PridejDoWhere)
        Dim oT As DataTable = clsSQLDatabase.GetDatabase(Prehled.DataBase()).SQL(lSql.ToString)
        clsSystemSignaler.GetSignaler.OnNactenaDataProSQLKolekci(New clsSystemSignaler.NactenaDataProSQLKolekciEventArgs(Me, oT))

        Dim lTT = Prehled.DatovyTyp
        Dim lConstructor As System.Reflection.ConstructorInfo = Nothing
        If lTT IsNot Nothing Then
            lConstructor = lTT.GetConstructor(New Type() {GetType(DataTable)})
        End If
        If lConstructor Is Nothing Then
            mVysledekPrehledu = oT.Rows
        Else
            mVysledekPrehledu = lConstructor.Invoke(New Object() {oT})
        End If

        OnPropertyChanged("VysledekPrehledu")
        OnPropertyChanged("Dokument")
    End Sub
    ''' <summary>
    ''' Dots become underscores, so "Zakaznik.Nazev" gives "Zakaznik_Nazev".
    ''' </summary>
    Private Function DejNazevSloupce(ByVal CoBindovat As String) As String
        Return CoBindovat.Replace(".", "_")
    End Function
    Private Sub ZpracujVysledekPrehleduSQLTabulka()
        Dim lSql As New System.Text.StringBuilder
        ParametryDoSQL(lSql)
        lSql.AppendLine(VlozNazvyJoinovanychDatabazi(Prehled.SQLDotaz))
        lSql.Replace("%PridejDoWhere%", PridejDoWhere)

        ' Unlike the collection variant, the DataTable itself is the result, with no signal and no
        ' constructor lookup.
        Dim lT As DataTable = clsSQLDatabase.GetDatabase(Prehled.DataBase()).SQL(lSql.ToString)
        'pouze pokud má DatovyTyp a tím sloupce ID
        'Pokud má i sloupec zmeneno a je uzpůsobný tak je ve formátu DataTable+String Zmeeno+ObjectStav (string nebo 2 množiny)
        If Prehled.DatovyTyp IsNot Nothing AndAlso lT.Columns.Contains("ID") AndAlso lT.Columns.Contains("Zmeneno") Then
            lT.ExtendedProperties.Add("RowDoubleClickCommand", DejCommand())
        End If
        mVysledekPrehledu = lT
        OnPropertyChanged("VysledekPrehleduTabulka")
        OnPropertyChanged("Dokument")

        ' Existing column filter settings are applied again to the newly stored table.
        If mNastaveniFiltruSloupcu IsNot Nothing Then ObnovFiltr()

    End Sub
    ''' <summary>
    ''' Wraps OtevriRadek as the delegate stored in the table's extended properties.
    ''' </summary>
    Private Function DejCommand() As Action(Of DataRow)
        Return New Action(Of DataRow)(AddressOf OtevriRadek)
    End Function

    ''' <summary>
    ''' Otevře okno objektu řádku výsledku: položka se najde podle sloupce ID přes clsTypeInfo typu
    ''' položek kolekce DatovyTyp.
    ''' </summary>
    Private Sub OtevriRadek(ByVal Radek As DataRow)
        If Radek Is Nothing OrElse Prehled.DatovyTyp Is Nothing OrElse Not Radek.Table.Columns.Contains("ID") Then Exit Sub
        Dim Typ As Type = Prehled.DatovyTyp
        ' Walks up from DatovyTyp to the first generic type with exactly two type arguments; the
        ' first argument is used as the item type, and if no such type exists nothing opens.
        While Typ IsNot Nothing AndAlso Not (Typ.IsGenericType AndAlso Typ.GetGenericArguments.Length = 2)
            Typ = Typ.BaseType
        End While
        If Typ Is Nothing Then Exit Sub
        Dim Info As clsTypeInfo = clsTypeInfo.GetTypeInfo(Typ.GetGenericArguments(0))
        ' Both DejItem and DejURL are required; the row's ID is passed as text, and a row whose
        ' item is not found opens nothing.
        If Info.DejItem Is Nothing OrElse Info.DejURL Is Nothing Then Exit Sub
        Dim Polozka As Object = Info.DejItem(CStr(Radek("ID")))
        If Polozka IsNot Nothing Then clsJadroISKAM.GetJadro.ZobrazOkno(Info.DejURL(Polozka), False)
    End Sub

    ''' <summary>Detail vybraného řádku (DataRowView, DataRow nebo objekt s clsTypeInfo).</summary>
    Private Sub ZobrazDetailProved(ByVal Parametr As Object)
        ' A view row is unwrapped to its DataRow so both reach the same row handling.
        If TypeOf Parametr Is DataRowView Then
            OtevriRadek(CType(Parametr, DataRowView).Row)
        ElseIf TypeOf Parametr Is DataRow Then
            OtevriRadek(CType(Parametr, DataRow))
        ElseIf Parametr IsNot Nothing Then
            ' Any other object is looked up by its own runtime type and opened only if that type
            ' provides DejURL.
            Dim Info As clsTypeInfo = clsTypeInfo.GetTypeInfo(Parametr.GetType)
            If Info.DejURL IsNot Nothing Then clsJadroISKAM.GetJadro.ZobrazOkno(Info.DejURL(Parametr), False)
        End If
    End Sub

    ''' <summary>
    ''' Clears every column filter and then reapplies the filter once; does nothing when no filter
    ''' settings exist.
    ''' </summary>
    Private Sub SmazFiltryProved(ByVal Parametr As Object)
        If mNastaveniFiltruSloupcu Is Nothing Then Exit Sub
        For Each Filtr As NastaveniFiltruSloupce In mNastaveniFiltruSloupcu
            Filtr.SmazFiltr()
        Next
        ObnovFiltr()
    End Sub

    ''' <summary>Hledá položku SQL výčtu podle hodnoty z parametru (ID porovnané jako text).</summary>
    Friend Class PorovnaniHodnoty
        Public Hodnota As String

        ''' <summary>
        ''' Compares the trimmed text of the item's ID with the trimmed Hodnota, so ID 5 matches " 5
        ''' "; a missing item or ID gives False.
        ''' </summary>
        Public Function Porovnej(ByVal Polozka As ParametrPrehledu.clsSQLEnum) As Boolean
            Return Polozka IsNot Nothing AndAlso Polozka.ID IsNot Nothing AndAlso CStr(Polozka.ID).Trim = Hodnota.Trim
        End Function
    End Class

End Class
