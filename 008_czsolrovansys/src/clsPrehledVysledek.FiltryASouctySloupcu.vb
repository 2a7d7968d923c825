' Holds the column filter and column total settings for a results grid, nested in
' clsPrehledVysledek. Each filter class reads its Filtr text in two ways. Filtruj tests one item
' in memory, and DejRowFiltr builds a DataView row-filter expression around CoBindovatSeZavorkami.
' The text filter accepts comma-separated OR blocks made of semicolon-separated AND conditions,
' while the date and decimal filters accept one comparison prefix. NastaveniSouctuSloupce totals a
' column over the filtered table, or over the result items when there is no table, and formats the
' total through the column's binding.
#Region " Imports "

Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls

#End Region

Partial Public Class clsPrehledVysledek
	Inherits common.clsViewModelBase

#Region " Sub-classes "

#Region " NastaveniFiltruSloupce "

	Partial Public Class NastaveniFiltruSloupceText
		Inherits NastaveniFiltruSloupce

		''' <summary>
		''' Tests one item against the text filter. Commas split the filter into OR blocks and
		''' semicolons split each block into AND conditions. For example, with "a*;&lt;&gt;abc,x"
		''' the cell "ABD" matches "a*" and does not match "abc", so the first block is true and the
		''' item is kept.
		''' </summary>
		Public Overrides Function Filtruj(Item As Object) As Boolean
			If (Me.Filtr = "*") Then Return True

			Dim HodnotaBunky = DejHodnotuProFiltr(Item)
			Dim TextBunky As String

			' Null and DBNull cells are compared as the empty string, so an empty condition
			' matches them.
			If (HodnotaBunky Is Nothing) OrElse IsDBNull(HodnotaBunky) Then
				TextBunky = ""
			Else
				TextBunky = HodnotaBunky.ToString()
			End If

			Dim Negace As Boolean = False
			Dim DotazovanaHodnota As String = Me.Filtr
			Dim VysledekFiltru As Boolean = False

			' VysledekFiltru starts False, so a filter whose blocks all fail rejects the item.
			For Each pcast As String In DotazovanaHodnota.Split(","c)
				Dim VysledekBloku As Boolean = True

				' Each block starts True and is ANDed with its conditions. The loop stops at the
				' first condition that fails.
				For Each Podminka As String In pcast.Split(";"c)
					Podminka = Podminka.Trim()
					Negace = False

					' The "<>" prefix is stripped before the operator checks, so "<>>=b" still
					' reaches the ">=" branch.
					If (Podminka.StartsWith("<>")) Then
						Negace = True
						Podminka = Podminka.Substring(2)
					End If

					If (Podminka.StartsWith(">=")) Then	' >= musí byt první, protož > to obsahuje
						Podminka = Podminka.Substring(2)
						' The comparison is done on lower-cased copies of the cell text and the
						' condition text.
						VysledekBloku = VysledekBloku AndAlso (TextBunky.ToLower() >= Podminka.ToLower())
					ElseIf (Podminka.StartsWith("<=")) Then
						Podminka = Podminka.Substring(2)
						VysledekBloku = VysledekBloku AndAlso (TextBunky.ToLower() <= Podminka.ToLower())
					ElseIf (Podminka.StartsWith(">")) Then
						Podminka = Podminka.Substring(1)
						VysledekBloku = VysledekBloku AndAlso (TextBunky.ToLower() > Podminka.ToLower())
					ElseIf (Podminka.StartsWith("<")) Then
						Podminka = Podminka.Substring(1)
						VysledekBloku = VysledekBloku AndAlso (TextBunky.ToLower() < Podminka.ToLower())
					ElseIf (Podminka = "") Then		' '=""  => è. '<>"" => !. '="" => prázdné æi null. '<>" => nenullové neprázdné
						If (Negace) Then
							VysledekBloku = VysledekBloku AndAlso (TextBunky <> "")
						Else
							VysledekBloku = VysledekBloku AndAlso (TextBunky = "")
						End If
					Else
						' Only "*" is turned into a regex wildcard. Every other character in the
						' condition keeps its regex meaning, and the anchors force the whole cell
						' text to match.
						Podminka = "^" + Podminka.Replace("*", ".*") + "$"		' Hvìzdičku nahradí za jakýkoliv znak, a hledá pøesnou shodu.

						Try
							If (Negace) Then
								VysledekBloku = VysledekBloku AndAlso Not Regex.IsMatch(TextBunky, Podminka, RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
							Else
								VysledekBloku = VysledekBloku AndAlso Regex.IsMatch(TextBunky, Podminka, RegexOptions.CultureInvariant Or RegexOptions.IgnoreCase)
							End If
						Catch ex As ArgumentException
							common.clsLogError.LogError(ex)
							Return True
						End Try
					End If

					If Not VysledekBloku Then Exit For
				Next

				' When one block is true the remaining blocks are skipped, because the OR result
				' can no longer change.
				VysledekFiltru = VysledekFiltru OrElse VysledekBloku

				If VysledekFiltru Then Exit For
			Next

			Return VysledekFiltru
		End Function

		''' <summary>
		''' Builds the row-filter text from the same OR/AND grammar that Filtruj uses. "*" gives the
		''' always-true "1=1", and an empty filter matches an empty or NULL column.
		''' </summary>
		Public Overrides Function DejRowFiltr() As String
			If (Filtr = "*") Then Return "1=1"
			If (Filtr = "") Then Return "((" + CoBindovatSeZavorkami + " = '') OR (" + CoBindovatSeZavorkami + " IS NULL))"

			Dim Negace As Boolean = False
			Dim DotazovanaHodnota As String = Me.Filtr
			Dim BlockyORPodminek As New List(Of String)

			For Each Cast As String In DotazovanaHodnota.Split(","c)
				Dim BlokORPodminek As New List(Of String)

				For Each Podminka As String In Cast.Split(";"c)
					Podminka = Podminka.Trim()
					Negace = False
					' Single quotes are doubled so the condition stays inside the quoted string
					' literal of the expression.
					Podminka = Podminka.Replace("'", "''")

					If (Podminka.StartsWith("<>")) Then
						Negace = True
						Podminka = Podminka.Substring(2)
					End If

					If (Podminka.StartsWith(">=")) Then	' >= musí byt první, protož > to obsahuje
						Podminka = Podminka.Substring(2)
						BlokORPodminek.Add(CoBindovatSeZavorkami + " >= '" + Podminka + "'")
					ElseIf (Podminka.StartsWith("<=")) Then
						Podminka = Podminka.Substring(2)
						BlokORPodminek.Add(CoBindovatSeZavorkami + " <= '" + Podminka + "'")
					ElseIf (Podminka.StartsWith(">")) Then
						Podminka = Podminka.Substring(1)
						BlokORPodminek.Add(CoBindovatSeZavorkami + " > '" + Podminka + "'")
					ElseIf (Podminka.StartsWith("<")) Then
						Podminka = Podminka.Substring(1)
						BlokORPodminek.Add(CoBindovatSeZavorkami + " < '" + Podminka + "'")
					Else
						' '=""  => è. '<>"" => !. '="" => prázdné æi null. '<>" => nenullové neprázdné
						BlokORPodminek.Add(CoBindovatSeZavorkami + If(Negace, "NOT", "") + " LIKE '" + Podminka.Replace("*", "%") + "'")
					End If
				Next

				' A block with one condition gets one pair of parentheses, and a block with more
				' gets its conditions joined with AND. For example, "a*,>=m" on column expression
				' C gives "((C LIKE 'a%') OR (C >= 'm'))".
				If (BlokORPodminek.Count = 1) Then
					BlockyORPodminek.Add("(" + BlokORPodminek(0) + ")")
				ElseIf (BlokORPodminek.Count > 1) Then
					BlockyORPodminek.Add("((" + Join(BlokORPodminek.ToArray(), ") AND (") + "))")
				End If
			Next

			If (BlockyORPodminek.Count = 1) Then
				Return BlockyORPodminek(0)
			ElseIf (BlockyORPodminek.Count = 0) Then
				Return "1=1"
			Else
				Return "(" + Join(BlockyORPodminek.ToArray(), " OR ") + ")"
			End If
		End Function

	End Class

	Public Class NastaveniFiltruSloupceDatum
		Inherits NastaveniFiltruSloupce

		Friend Sub New(Vysledek As clsPrehledVysledek, Sloupec As DataGridColumn)
			MyBase.New(Vysledek, Sloupec)
		End Sub

		''' <summary>
		''' All '&gt;', '=' and '&lt;' characters are removed before parsing, and the original
		''' prefix then picks the operator. "&gt;=" and "&lt;&gt;" are tested before "&gt;" and
		''' "&lt;" because they share the first character. With "&gt;=1.1.2020" the text "1.1.2020"
		''' is parsed and the test becomes hodnota &gt;= that date.
		''' </summary>
		Public Overrides Function Filtruj(Item As Object) As Boolean
			' An empty filter, and also a filter that fails to parse as a date, lets every item
			' through.
			If (Me.Filtr = "") Then Return True

			Try
				Dim novyFiltr = Me.Filtr.Replace(">", "").Replace("=", "").Replace("<", "")
				Dim filtrDate As Date

				If Not DateTime.TryParse(novyFiltr, filtrDate) Then Return True

				' The cell value is converted to Date implicitly. If the conversion fails, the
				' catch below logs it and keeps the item.
				Dim hodnota As Date = DejHodnotuProFiltr(Item)

				If (Me.Filtr.StartsWith(">=")) Then
					Return (hodnota >= filtrDate)
				ElseIf (Me.Filtr.StartsWith("<=")) Then
					Return (hodnota <= filtrDate)
				ElseIf (Me.Filtr.StartsWith("<>")) Then
					Return (hodnota <> filtrDate)
				ElseIf (Me.Filtr.StartsWith("<")) Then
					Return (hodnota < filtrDate)
				ElseIf (Me.Filtr.StartsWith(">")) Then
					Return (hodnota > filtrDate)
				Else
					Return (hodnota = filtrDate)
				End If
			Catch ex As Exception
				common.clsLogError.LogError(ex)
				Return True
			End Try
		End Function

		''' <summary>
		''' Builds the same comparison as Filtruj, with the parsed date written back by CStr inside
		''' single quotes. An empty or unparsable filter returns the Boolean True instead of a
		''' comparison.
		''' </summary>
		Public Overrides Function DejRowFiltr() As String
			If (Me.Filtr = "") Then Return True

			Try
				Dim novyFiltr = Me.Filtr.Replace(">", "").Replace("=", "").Replace("<", "")
				Dim filtrDate As Date

				If Not DateTime.TryParse(novyFiltr, filtrDate) Then Return True

				Dim porovnavana = "'" + CStr(filtrDate) + "'"

				If (Me.Filtr.StartsWith(">=")) Then
					Return CoBindovatSeZavorkami + ">=" + porovnavana
				ElseIf (Me.Filtr.StartsWith("<=")) Then
					Return CoBindovatSeZavorkami + "<=" + porovnavana
				ElseIf (Me.Filtr.StartsWith("<>")) Then
					Return CoBindovatSeZavorkami + "<>" + porovnavana
				ElseIf (Me.Filtr.StartsWith("<")) Then
					Return CoBindovatSeZavorkami + "<" + porovnavana
				ElseIf (Me.Filtr.StartsWith(">")) Then
					Return CoBindovatSeZavorkami + ">" + porovnavana
				Else
					Return CoBindovatSeZavorkami + "=" + porovnavana
				End If
			Catch ex As Exception
				common.clsLogError.LogError(ex)
				Return True
			End Try

		End Function

	End Class

	Public Class NastaveniFiltruSloupceDecimal
		Inherits NastaveniFiltruSloupce

		Friend Sub New(Vysledek As clsPrehledVysledek, Sloupec As DataGridColumn)
			MyBase.New(Vysledek, Sloupec)
		End Sub

		''' <summary>
		''' Follows the same prefix rules as the date filter, but parses the filter text as a
		''' Decimal.
		''' </summary>
		Public Overrides Function Filtruj(Item As Object) As Boolean
			If (Me.Filtr = "") Then Return True

			Try
				Dim novyFiltr = Me.Filtr.Replace(">", "").Replace("=", "").Replace("<", "")
				Dim filtrDecimal As Decimal

				If Not Decimal.TryParse(novyFiltr, filtrDecimal) Then Return True

				Dim hodnota As Object = DejHodnotuProFiltr(Item)
				Dim hodnotaDecimal As Decimal = Nothing

				' A cell that cannot be converted leaves hodnotaDecimal at 0. For example, an
				' empty cell against ">=10" gives 0 >= 10, which is False.
				Try
					hodnotaDecimal = hodnota
				Catch ex As Exception
				End Try

				If (Me.Filtr.StartsWith(">=")) Then
					Return (hodnotaDecimal >= filtrDecimal)
				ElseIf (Me.Filtr.StartsWith("<=")) Then
					Return (hodnotaDecimal <= filtrDecimal)
				ElseIf (Me.Filtr.StartsWith("<>")) Then
					Return (hodnotaDecimal <> filtrDecimal)
				ElseIf (Me.Filtr.StartsWith("<")) Then
					Return (hodnotaDecimal < filtrDecimal)
				ElseIf (Me.Filtr.StartsWith(">")) Then
					Return (hodnotaDecimal > filtrDecimal)
				Else
					Return (hodnotaDecimal = filtrDecimal)
				End If
			Catch ex As Exception
				common.clsLogError.LogError(ex)
				Return True
			End Try

		End Function

		Public Overrides Function DejRowFiltr() As String
			If (Me.Filtr = "") Then Return True

			Try
				Dim novyFiltr = Me.Filtr.Replace(">", "").Replace("=", "").Replace("<", "")
				Dim filtrDecimal As Decimal

				If Not Decimal.TryParse(novyFiltr, filtrDecimal) Then Return True

				' CStr uses the current culture, so a decimal comma is turned into a dot for the
				' expression. For example, 12,5 becomes "12.5".
				Dim porovnavana As String = CStr(filtrDecimal).Replace(",", ".")	' C nul by se desetinná teèka psala anglicky!

				If (Me.Filtr.StartsWith(">=")) Then
					Return CoBindovatSeZavorkami + ">=" + porovnavana
				ElseIf (Me.Filtr.StartsWith("<=")) Then
					Return CoBindovatSeZavorkami + "<=" + porovnavana
				ElseIf (Me.Filtr.StartsWith("<>")) Then
					Return CoBindovatSeZavorkami + "<>" + porovnavana
				ElseIf (Me.Filtr.StartsWith("<")) Then
					Return CoBindovatSeZavorkami + "<" + porovnavana
				ElseIf (Me.Filtr.StartsWith(">")) Then
					Return CoBindovatSeZavorkami + ">" + porovnavana
				Else
					Return CoBindovatSeZavorkami + "=" + porovnavana
				End If
			Catch ex As Exception
				common.clsLogError.LogError(ex)
				Return "1=1"
			End Try

		End Function

	End Class

	''' <summary>
	''' A filter whose Filtruj accepts every item, so it never removes rows in memory.
	''' </summary>
	Public Class NastaveniFiltruSloupceSkryty
		Inherits NastaveniFiltruSloupce

		Friend Sub New(Vysledek As clsPrehledVysledek, Sloupec As DataGridColumn)
			MyBase.New(Vysledek, Sloupec)

			' The constructor starts this filter with a fixed non-empty text instead of leaving it
			' empty.
			Me.mFiltr = "Já tu nejsem"
		End Sub

		Public Overrides Function Filtruj(Item As Object) As Boolean
			Return True
		End Function
	End Class

#End Region

#Region " NastaveniSouctu "

	''' <summary>
	''' Holds the total for one column, which the grid shows only while ZobrazitSoucet is on.
	''' </summary>
	Public Class NastaveniSouctuSloupce
		Inherits common.clsViewModelBase

#Region " Members "

		Private mZobrazitSoucet As Boolean

		Private mVysledek As clsPrehledVysledek
		Private mSloupec As DataGridColumn

#End Region

#Region " Constructor "

		Friend Sub New(Vysledek As clsPrehledVysledek, Sloupec As DataGridColumn, ZobrazitSoucet As Boolean)
			MyBase.New()

			mVysledek = Vysledek
			mSloupec = Sloupec
			mZobrazitSoucet = ZobrazitSoucet
		End Sub

#End Region

#Region " Callbacks "

		''' <summary>
		''' Raises change notifications for Text and Soucet only while the total is shown, so hidden
		''' totals are not recalculated.
		''' </summary>
		Friend Sub OnSoucetChanged()
			If ZobrazitSoucet Then
				OnPropertyChanged("Text")
				OnPropertyChanged("Soucet")
			End If
		End Sub

#End Region

#Region " Properties "

		Public Property ZobrazitSoucet() As Boolean
			Get
				Return mZobrazitSoucet
			End Get
			Set(value As Boolean)
				mZobrazitSoucet = value
			End Set
		End Property

		''' <summary>
		''' When the table exists, DataTable.Compute sums CoBindovat using the view's current
		''' RowFilter, so the total covers only the visible rows. A NULL result, such as from no
		''' matching rows, stays 0.
		''' </summary>
		Public ReadOnly Property Soucet() As Decimal
			Get
				If (ZobrazitSoucet) Then
					Dim celkem As Decimal = 0
					Dim dt = mVysledek.VysledekPrehleduTabulka

					If (dt IsNot Nothing) Then
						Dim nej = dt.Compute("SUM(" + Me.CoBindovat + ")", dt.DefaultView.RowFilter)

						If Not (nej Is Nothing OrElse IsDBNull(nej)) Then
							celkem = nej

						End If
					Else
						' When there is no table, each item's value is added on its own. An item
						' whose value cannot be added is skipped.
						For Each r In mVysledek.VysledekPrehledu
							Try
								celkem += DejHodnotuProFiltr(r)
							Catch ex As Exception
							End Try
						Next
					End If

					Return celkem
				Else
					Return 0
				End If
			End Get
		End Property

		''' <summary>
		''' Requires Sloupec to be a DataGridBoundColumn whose Binding is a Data.Binding. A
		''' converter on that binding takes priority over its StringFormat.
		''' </summary>
		Public ReadOnly Property Text() As String
			Get
				If Not ZobrazitSoucet Then Return ""

				Dim col As DataGridBoundColumn = Sloupec
				Dim binding As String = CType(col.Binding, System.Windows.Data.Binding).Path.Path
				Dim conv As System.Windows.Data.IValueConverter = CType(col.Binding, System.Windows.Data.Binding).Converter
				Dim format As String = CType(col.Binding, System.Windows.Data.Binding).StringFormat

				Dim soucet As Decimal = Me.Soucet

				If Not (conv Is Nothing) Then
					Return conv.Convert(soucet, GetType(String), Nothing, Nothing)
				Else
					Return common.clsGlobalTools.StringDoPrehledu(soucet, format)
				End If
			End Get
		End Property

		Public ReadOnly Property Sloupec() As DataGridColumn
			Get
				Return mSloupec
			End Get
		End Property

		''' <summary>
		''' The column expression used in the SUM and as the path for reading each item's value.
		''' </summary>
		Public Property CoBindovat As String

#Region " Virtual methods "

		''' <summary>
		''' The default reads the item's value through the shared
		''' clsPrehledVysledek.DejHodnotuProFiltr with CoBindovat, and subclasses can override how
		''' the value is read.
		''' </summary>
		Protected Overridable Function DejHodnotuProFiltr(Item As Object) As Object
			Return clsPrehledVysledek.DejHodnotuProFiltr(Item, CoBindovat)
		End Function

#End Region

#End Region

	End Class


#End Region

#Region " Delegates "

	''' <summary>
	''' The handler receives only the name of the changed parameter, not a sender or event
	''' arguments.
	''' </summary>
	<CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2217")>
	Delegate Sub ZmenaParametruEventHandler(NazevParametru As String)

#End Region

#Region " Structures "

	''' <summary>
	''' Groups a column's converter, string format and text alignment together with the
	''' PrimoZTabulky flag.
	''' </summary>
	Private Structure VlastnostiSloupce
		Dim PrimoZTabulky As Boolean
		Dim Converter As System.Windows.Data.IValueConverter
		Dim StringFormat As String
		Dim TextAlignment As TextAlignment

	End Structure

#End Region

#End Region

End Class
