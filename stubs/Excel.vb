' Stand-in for Excel (Microsoft.Office.Interop.Excel), a host program with no COM here. It holds only
' the types and members that MainForm calls, and does their work on the file through NPOI.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks()

        ''' <summary>
        ''' Quit has an empty body in this stub, whereas Excel's Application.Quit ends the Excel
        ''' process.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        ''' <summary>Reads the file into memory, .xls or .xlsx by its content, so Save can write over it.</summary>
        Public Function Open(Filename As String) As Workbook
            ' The stream is closed as soon as the workbook is read, so the file is not held open,
            ' unlike Excel, which keeps an opened workbook's file in use until it is closed.
            Using stream = File.OpenRead(Filename)
                Return New Workbook(WorkbookFactory.Create(stream), Filename)
            End Using
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Book As IWorkbook
        Private ReadOnly Path As String
        Private ReadOnly Styles As New Dictionary(Of String, ICellStyle)
        ''' <summary>Evaluates formula cells; its cached results are dropped once a value or formula is set.</summary>
        Friend ReadOnly Evaluator As IFormulaEvaluator
        Friend Changed As Boolean

        Friend Sub New(book As IWorkbook, path As String)
            Me.Book = book
            Me.Path = path
            Evaluator = book.GetCreationHelper().CreateFormulaEvaluator()
        End Sub

        Public ReadOnly Property Worksheets(Index As Object) As Worksheet
            Get
                ' Only a sheet name is accepted here: a number is turned into text and looked up
                ' as a name, unlike Excel, where an integer index picks the sheet by its 1-based
                ' position.
                Dim sheet = Book.GetSheet(CStr(Index))
                If sheet Is Nothing Then Throw New ArgumentException("No sheet named " & CStr(Index))
                Return New Worksheet(Me, sheet)
            End Get
        End Property

        Public Sub Save()
            For Each sheet As ISheet In Book
                sheet.ForceFormulaRecalculation = True
            Next
            Using stream = File.Create(Path)
                Book.Write(stream, True)
            End Using
        End Sub

        Public Sub Close()
            Book.Close()
        End Sub

        ''' <summary>A style like the given one with another fill and/or number format, made once for each kind.</summary>
        Friend Function Restyle(old As ICellStyle, fill As Color?, format As String) As ICellStyle
            Dim key = old.Index & "|" & If(fill.HasValue, fill.Value.ToArgb().ToString(), "") & "|" & format
            Dim style As ICellStyle = Nothing
            If Styles.TryGetValue(key, style) Then Return style
            style = Book.CreateCellStyle()
            style.CloneStyleFrom(old)
            If fill.HasValue Then
                Dim c = fill.Value
                style.FillPattern = FillPattern.SolidForeground
                If TypeOf style Is XSSFCellStyle Then
                    DirectCast(style, XSSFCellStyle).SetFillForegroundColor(New XSSFColor(New Byte() {c.R, c.G, c.B}))
                Else
                    style.FillForegroundColor = DirectCast(Book, HSSFWorkbook).GetCustomPalette().FindSimilarColor(c.R, c.G, c.B).Indexed
                End If
            End If
            If format IsNot Nothing Then style.DataFormat = Book.CreateDataFormat().GetFormat(format)
            Styles(key) = style
            Return style
        End Function

        ''' <summary>The fill of a style as an OLE colour; 16777215 (white) where there is none.</summary>
        Friend Function FillOf(style As ICellStyle) As Double
            If style Is Nothing OrElse style.FillPattern <> FillPattern.SolidForeground Then Return 16777215.0
            Dim rgb As Byte()
            If TypeOf style Is XSSFCellStyle Then
                Dim c = DirectCast(style, XSSFCellStyle).FillForegroundXSSFColor
                If c Is Nothing Then Return 16777215.0
                rgb = c.RGB
            Else
                Dim c = DirectCast(Book, HSSFWorkbook).GetCustomPalette().GetColor(style.FillForegroundColor)
                If c Is Nothing Then Return 16777215.0
                rgb = c.RGB
            End If
            Return ColorTranslator.ToOle(Color.FromArgb(rgb(0), rgb(1), rgb(2)))
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Friend ReadOnly Sheet As ISheet

        Friend Sub New(book As Workbook, sheet As ISheet)
            Me.Book = book
            Me.Sheet = sheet
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Dim version = Book.Book.SpreadsheetVersion
                Return New Range(Me, 1, version.MaxRows, 1, version.MaxColumns, "C"c)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                ' This range always starts at column 1, unlike Excel's UsedRange, which starts at
                ' the first used column.
                Return New Range(Me, Sheet.FirstRowNum + 1, Sheet.LastRowNum + 1, 1, LastColumn, "C"c)
            End Get
        End Property

        ''' <summary>The last column (1-based) that holds a cell in any row.</summary>
        Friend Function LastColumn() As Integer
            Dim last = 0
            For Each row As IRow In Sheet
                last = Math.Max(last, CInt(row.LastCellNum))
            Next
            Return last
        End Function
    End Class

    ''' <summary>
    ''' A block of cells, rows Top..Bottom and columns Left..Right (1-based). Kind says what its
    ''' default Item gives: "C" a cell by row and column, "R" a row, "K" a column.
    ''' </summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly WS As Worksheet
        Private ReadOnly Top, Bottom, Left, Right As Integer
        Private ReadOnly Kind As Char

        Friend Sub New(ws As Worksheet, top As Integer, bottom As Integer, left As Integer, right As Integer, kind As Char)
            Me.WS = ws
            Me.Top = top
            Me.Bottom = bottom
            Me.Left = left
            Me.Right = right
            Me.Kind = kind
        End Sub

        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Select Case Kind
                    Case "R"c
                        Dim r = Top + CInt(RowIndex) - 1
                        Return New Range(WS, r, r, Left, Right, "C"c)
                    Case "K"c
                        Dim c = If(TypeOf RowIndex Is String, CellReference.ConvertColStringToIndex(CStr(RowIndex)) + 1, CInt(RowIndex)) + Left - 1
                        Return New Range(WS, Top, Bottom, c, c, "C"c)
                    Case Else
                        Dim r = Top + CInt(RowIndex) - 1, c = Left + CInt(ColumnIndex) - 1
                        Return New Range(WS, r, r, c, c, "C"c)
                End Select
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(WS, Top, Bottom, Left, Right, "R"c)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(WS, Top, Bottom, Left, Right, "K"c)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(WS, 1, WS.Book.Book.SpreadsheetVersion.MaxRows, Left, Right, "K"c)
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Left
            End Get
        End Property

        ''' <summary>The number of columns of a column range, else of rows.</summary>
        Public ReadOnly Property Count As Integer
            Get
                ' For a range of cells this counts its rows rather than its cells, unlike Excel,
                ' where Count of a multi-column cell range counts every cell.
                Return If(Kind = "K"c, Right - Left + 1, Bottom - Top + 1)
            End Get
        End Property

        ''' <summary>Row after row for a row range, as the form walks it.</summary>
        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For n = 1 To Count
                Yield Item(n)
            Next
        End Function

        ''' <summary>Only columns up to the last used one are touched, so the file gains no entry for the rest.</summary>
        Public WriteOnly Property Hidden As Boolean
            Set(value As Boolean)
                For c = Left To Math.Min(Right, WS.LastColumn())
                    If WS.Sheet.IsColumnHidden(c - 1) <> value Then WS.Sheet.SetColumnHidden(c - 1, value)
                Next
            End Set
        End Property

        Public Sub AutoFit()
            For c = Left To Math.Min(Right, WS.LastColumn())
                WS.Sheet.AutoSizeColumn(c - 1)
            Next
        End Sub

        ''' <summary>The top-left cell; made when missing if create is set, taking its row's style as Excel does.</summary>
        Private Function Cell(create As Boolean) As ICell
            ' Value, Formula and NumberFormat act on this top-left cell only, whereas Excel
            ' applies them to every cell of the range.
            Dim row = WS.Sheet.GetRow(Top - 1)
            If row Is Nothing Then
                If Not create Then Return Nothing
                row = WS.Sheet.CreateRow(Top - 1)
            End If
            Dim result = row.GetCell(Left - 1)
            If result Is Nothing AndAlso create Then
                result = row.CreateCell(Left - 1)
                If row.RowStyle IsNot Nothing Then result.CellStyle = row.RowStyle
            End If
            Return result
        End Function

        Public Property Value As Object
            Get
                Dim c = Cell(False)
                If c Is Nothing Then Return Nothing
                Dim type = c.CellType
                If type = CellType.Formula Then
                    If WS.Book.Changed Then WS.Book.Evaluator.ClearAllCachedResultValues()
                    WS.Book.Changed = False
                    Dim result = WS.Book.Evaluator.Evaluate(c)
                    Select Case result.CellType
                        Case CellType.Numeric : Return NumberOf(c, result.NumberValue)
                        Case CellType.String : Return result.StringValue
                        Case CellType.Boolean : Return result.BooleanValue
                        Case CellType.Error : Return -2146826288 + result.ErrorValue
                        Case Else : Return Nothing
                    End Select
                End If
                Select Case type
                    Case CellType.Numeric : Return NumberOf(c, c.NumericCellValue)
                    Case CellType.String : Return If(c.StringCellValue = "", Nothing, c.StringCellValue)
                    Case CellType.Boolean : Return c.BooleanCellValue
                    Case CellType.Error : Return -2146826288 + c.ErrorCellValue
                    Case Else : Return Nothing
                End Select
            End Get
            Set(value As Object)
                Dim c = Cell(True)
                WS.Book.Changed = True
                ' A value set on a formula cell replaces the formula, not only its cached result.
                If c.CellType = CellType.Formula Then c.SetBlank()
                If value Is Nothing OrElse TypeOf value Is String AndAlso CStr(value) = "" Then
                    c.SetBlank()
                ElseIf TypeOf value Is String Then
                    ' Text is stored as text as given, unlike Excel, which turns text that reads
                    ' as a number or date into a number when it is set as a value.
                    c.SetCellValue(CStr(value))
                ElseIf TypeOf value Is Date Then
                    c.SetCellValue(CDate(value))
                ElseIf TypeOf value Is Boolean Then
                    c.SetCellValue(CBool(value))
                Else
                    c.SetCellValue(CDbl(value))
                End If
            End Set
        End Property

        Private Shared Function NumberOf(c As ICell, number As Double) As Object
            If DateUtil.IsADateFormat(c.CellStyle.DataFormat, c.CellStyle.GetDataFormatString()) Then Return DateUtil.GetJavaDate(number)
            Return number
        End Function

        Public Property Formula As String
            Get
                Dim c = Cell(False)
                If c Is Nothing Then Return ""
                Select Case c.CellType
                    Case CellType.Formula : Return "=" & c.CellFormula
                    Case CellType.Numeric : Return c.NumericCellValue.ToString(Globalization.CultureInfo.InvariantCulture)
                    Case CellType.String : Return c.StringCellValue
                    Case CellType.Boolean : Return If(c.BooleanCellValue, "TRUE", "FALSE")
                    Case Else : Return ""
                End Select
            End Get
            Set(value As String)
                If value IsNot Nothing AndAlso value.StartsWith("=") Then
                    Cell(True).SetCellFormula(value.Substring(1))
                    WS.Book.Changed = True
                Else
                    Me.Value = value
                End If
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                Dim c = Cell(False)
                Return If(c Is Nothing, "General", c.CellStyle.GetDataFormatString())
            End Get
            Set(value As Object)
                Dim c = Cell(True)
                c.CellStyle = WS.Book.Restyle(c.CellStyle, Nothing, CStr(value))
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        ''' <summary>Fills the cell or, for a whole row, every cell of it and the row's own style.</summary>
        Friend Sub Fill(color As Color)
            ' Only a range spanning every column counts as a row here; any other range, even a
            ' whole column, fills just its top-left cell, unlike Excel, which fills every cell of
            ' the range.
            If Left = 1 AndAlso Right = WS.Book.Book.SpreadsheetVersion.MaxColumns Then
                Dim row = If(WS.Sheet.GetRow(Top - 1), WS.Sheet.CreateRow(Top - 1))
                For Each c In row.Cells
                    c.CellStyle = WS.Book.Restyle(c.CellStyle, color, Nothing)
                Next
                row.RowStyle = WS.Book.Restyle(If(row.RowStyle, WS.Book.Book.GetCellStyleAt(0)), color, Nothing)
            Else
                Dim c = Cell(True)
                c.CellStyle = WS.Book.Restyle(c.CellStyle, color, Nothing)
            End If
        End Sub

        Friend Function FillColor() As Double
            Dim c = Cell(False)
            If c IsNot Nothing Then Return WS.Book.FillOf(c.CellStyle)
            Dim row = WS.Sheet.GetRow(Top - 1)
            Return WS.Book.FillOf(If(row Is Nothing, Nothing, row.RowStyle))
        End Function

        Public ReadOnly Property Comment As Comment
            Get
                Dim c = Cell(False)
                If c Is Nothing OrElse c.CellComment Is Nothing Then Return Nothing
                Return New Comment(c.CellComment, WS.Book.Book)
            End Get
        End Property

        Public Function AddComment() As Comment
            Dim c = Cell(True)
            Dim drawing = If(WS.Sheet.DrawingPatriarch, WS.Sheet.CreateDrawingPatriarch())
            Dim anchor = WS.Book.Book.GetCreationHelper().CreateClientAnchor()
            ' A comment already on the cell is replaced here, unlike Excel, where AddComment fails
            ' on a cell that already has one.
            anchor.Col1 = Left
            anchor.Row1 = Top - 1
            anchor.Col2 = Left + 3
            anchor.Row2 = Top + 3
            c.CellComment = drawing.CreateCellComment(anchor)
            Return New Comment(c.CellComment, WS.Book.Book)
        End Function
    End Class

    Public Class Interior
        Private ReadOnly Owner As Range

        Friend Sub New(owner As Range)
            Me.Owner = owner
        End Sub

        ''' <summary>Set with a System.Drawing.Color or an OLE colour number; get gives an OLE colour.</summary>
        Public Property Color As Object
            Get
                Return Owner.FillColor()
            End Get
            Set(value As Object)
                Owner.Fill(If(TypeOf value Is Color, CType(value, Color), ColorTranslator.FromOle(CInt(value))))
            End Set
        End Property
    End Class

    Public Class Comment
        Private ReadOnly Note As IComment
        Private ReadOnly Book As IWorkbook

        Friend Sub New(note As IComment, book As IWorkbook)
            Me.Note = note
            Me.Book = book
        End Sub

        Public Function Text(Optional Value As Object = Nothing) As String
            If Value IsNot Nothing Then Note.String = Book.GetCreationHelper().CreateRichTextString(CStr(Value))
            Return If(Note.String Is Nothing, "", Note.String.String)
        End Function
    End Class

End Namespace
