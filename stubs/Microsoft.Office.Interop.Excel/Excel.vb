' Stand-in for Microsoft.Office.Interop.Excel (Excel's COM interop), which no registry serves and
' which needs Excel itself. The calls that clsExportDoExcelu makes run against plain in-memory
' worksheets (cells, ranges, values); nothing pretends to be Excel: no window opens, no file is written.
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks()
        Public Property Visible As Boolean

        Public Sub Quit()
            Workbooks.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Inherits List(Of Workbook)

        Public Overloads Function Add(Optional ByVal Template As Object = Nothing) As Workbook
            Dim Sesit As New Workbook(Me)
            MyBase.Add(Sesit)
            Return Sesit
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly mWorkbooks As Workbooks

        Friend Sub New(ByVal Workbooks As Workbooks)
            mWorkbooks = Workbooks
            Worksheets.Add(New Worksheet())
        End Sub

        Public ReadOnly Property Worksheets As New Sheets()

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)
            mWorkbooks.Remove(Me)
        End Sub
    End Class

    ''' <summary>The sheets of a workbook, numbered from 1.</summary>
    Public Class Sheets
        Inherits List(Of Object)

        Public Overloads ReadOnly Property Item(ByVal Index As Object) As Object
            Get
                Return MyBase.Item(CInt(Index) - 1)
            End Get
        End Property
    End Class

    ''' <summary>A sheet: its cell values by row and column, from 1.</summary>
    Public Class Worksheet
        Friend ReadOnly Bunky As New Dictionary(Of Tuple(Of Integer, Integer), Object)

        ''' <summary>A range by an address such as "A3", or spanning two cells.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Dim Od As Range = If(TypeOf Cell1 Is Range, DirectCast(Cell1, Range), Adresa(CStr(Cell1)))
                Dim Do_ As Range = Od
                If TypeOf Cell2 Is Range Then
                    Do_ = DirectCast(Cell2, Range)
                ElseIf TypeOf Cell2 Is String Then
                    Do_ = Adresa(CStr(Cell2))
                End If
                Return New Range(Me, Math.Min(Od.Row, Do_.Row), Math.Min(Od.Column, Do_.Column),
                                 Math.Abs(Do_.Row - Od.Row) + 1, Math.Abs(Do_.Column - Od.Column) + 1)
            End Get
        End Property

        ''' <summary>All cells; Cells(row, column) gives one.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, 1048576, 16384)
            End Get
        End Property

        Private Function Adresa(ByVal Text As String) As Range
            Dim M As Match = Regex.Match(Text.Replace("$", ""), "^([A-Za-z]+)(\d+)$")
            If Not M.Success Then Throw New ArgumentException("Bad cell address " & Text & ".")
            Dim Sloupec As Integer = 0
            For Each Znak As Char In M.Groups(1).Value.ToUpperInvariant()
                Sloupec = Sloupec * 26 + (AscW(Znak) - AscW("A"c) + 1)
            Next
            Return New Range(Me, CInt(M.Groups(2).Value), Sloupec, 1, 1)
        End Function
    End Class

    Public Class Font
        Public Property Bold As Object
        Public Property Size As Object
    End Class

    ''' <summary>A block of cells of one sheet.</summary>
    Public Class Range
        Private ReadOnly mList As Worksheet

        Friend Sub New(ByVal List As Worksheet, ByVal Row As Integer, ByVal Column As Integer, ByVal Rows As Integer, ByVal Columns As Integer)
            mList = List
            Me.Row = Row
            Me.Column = Column
            Me.RowCount = Rows
            Me.ColumnCount = Columns
        End Sub

        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer
        Friend ReadOnly Property RowCount As Integer
        Friend ReadOnly Property ColumnCount As Integer
        ''' <summary>
        ''' Each Range from Item, Resize, Range or Cells is a new object, so fonts, alignment and
        ''' MergeCells set on it are not kept with the cells, unlike Excel, where they format the
        ''' sheet.
        ''' </summary>
        Public ReadOnly Property Font As New Font()
        Public Property HorizontalAlignment As Object
        Public Property MergeCells As Boolean

        ''' <summary>The cell at row and column counted from this range's top left, from 1.</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Range
            Get
                ' With ColumnIndex omitted this steps down rows, so Item(2) of A1:C3 is A2; Excel
                ' instead counts cells left to right across each row and gives B1.
                Return New Range(mList, Row + CInt(RowIndex) - 1, Column + If(ColumnIndex Is Nothing, 0, CInt(ColumnIndex) - 1), 1, 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                ' Because Columns is the range itself, Columns(n) gives the cell n-1 rows down,
                ' not the nth whole column as in Excel.
                Return Me
            End Get
        End Property

        Public Function Resize(Optional ByVal RowSize As Object = Nothing, Optional ByVal ColumnSize As Object = Nothing) As Range
            Return New Range(mList, Row, Column, If(RowSize Is Nothing, RowCount, CInt(RowSize)), If(ColumnSize Is Nothing, ColumnCount, CInt(ColumnSize)))
        End Function

        Public Function Merge(Optional ByVal Across As Object = Nothing) As Object
            MergeCells = True
            Return Nothing
        End Function

        Public Function AutoFit() As Object
            Return Nothing
        End Function

        ''' <summary>One cell's value, or a two-dimensional array; set from a value, a row array or a two-dimensional array.</summary>
        Public Property Value As Object
            Get
                If RowCount = 1 AndAlso ColumnCount = 1 Then Return Hodnota(0, 0)
                ' Elements start at index 0 here, while Excel returns arrays whose bounds start at
                ' 1, so Value(1, 1) here is the second row and second column, not the top left
                ' cell as in Excel.
                Dim Pole(RowCount - 1, ColumnCount - 1) As Object
                For r As Integer = 0 To RowCount - 1
                    For s As Integer = 0 To ColumnCount - 1
                        Pole(r, s) = Hodnota(r, s)
                    Next
                Next
                Return Pole
            End Get
            Set(ByVal value As Object)
                Dim Pole As Array = TryCast(value, Array)
                For r As Integer = 0 To RowCount - 1
                    For s As Integer = 0 To ColumnCount - 1
                        Dim V As Object = value
                        If Pole IsNot Nothing AndAlso Pole.Rank = 2 Then
                            ' Where the array is smaller than the range the extra cells get
                            ' Nothing, whereas Excel fills them with #N/A.
                            V = If(r < Pole.GetLength(0) AndAlso s < Pole.GetLength(1), Pole.GetValue(r, s), Nothing)
                        ElseIf Pole IsNot Nothing Then
                            V = If(s < Pole.Length, Pole.GetValue(s), Nothing)
                        End If
                        mList.Bunky(Tuple.Create(Row + r, Column + s)) = V
                    Next
                Next
            End Set
        End Property

        Private Function Hodnota(ByVal r As Integer, ByVal s As Integer) As Object
            Dim V As Object = Nothing
            mList.Bunky.TryGetValue(Tuple.Create(Row + r, Column + s), V)
            Return V
        End Function
    End Class

End Namespace
