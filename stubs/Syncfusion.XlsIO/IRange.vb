' Stand-in for Syncfusion.XlsIO's range, its style, font and comment: see ExcelEngine.vb.
Imports System.Drawing
Imports System.Globalization
Imports System.Text
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

''' <summary>A block of cells, rows and columns one-based.</summary>
Public Class IRange
    Private ReadOnly firstRow, firstColumn, lastRow, lastColumn As Integer

    Friend Sub New(ByVal worksheet As IWorksheet, ByVal firstRow As Integer, ByVal firstColumn As Integer, ByVal lastRow As Integer, ByVal lastColumn As Integer)
        Me.Worksheet = worksheet
        Me.firstRow = firstRow
        Me.firstColumn = firstColumn
        Me.lastRow = lastRow
        Me.lastColumn = lastColumn
    End Sub

    Public ReadOnly Property Worksheet As IWorksheet

    ''' <summary>The cells as a reference on their own sheet, such as $C$80:$C$84.</summary>
    Friend ReadOnly Property Address As String
        Get
            Dim text As String = New CellReference(firstRow - 1, firstColumn - 1, True, True).FormatAsString()
            If lastRow = firstRow AndAlso lastColumn = firstColumn Then Return text
            Return text & ":" & New CellReference(lastRow - 1, lastColumn - 1, True, True).FormatAsString()
        End Get
    End Property

    Friend ReadOnly Property AddressGlobal As String
        Get
            Return "'" & Worksheet.Name.Replace("'", "''") & "'!" & Address
        End Get
    End Property

    Friend ReadOnly Property Cells As IEnumerable(Of ICell)
        Get
            Dim all As New List(Of ICell)
            For r As Integer = firstRow - 1 To lastRow - 1
                Dim row As IRow = If(Worksheet.Sheet.GetRow(r), Worksheet.Sheet.CreateRow(r))
                For c As Integer = firstColumn - 1 To lastColumn - 1
                    all.Add(If(row.GetCell(c), row.CreateCell(c)))
                Next
            Next
            Return all
        End Get
    End Property

    ''' <summary>The first cell, or Nothing where it was never written.</summary>
    Private ReadOnly Property FirstCell As ICell
        Get
            Dim row As IRow = Worksheet.Sheet.GetRow(firstRow - 1)
            Return If(row Is Nothing, Nothing, row.GetCell(firstColumn - 1))
        End Get
    End Property

    Private ReadOnly Property Book As NPOI.SS.UserModel.IWorkbook
        Get
            Return Worksheet.Workbook.Book
        End Get
    End Property

    ''' <summary>
    ''' Text that reads as a number, an amount, a date or TRUE/FALSE is stored as such; "=..." is a
    ''' formula and a leading apostrophe keeps the rest as text; a date before 1900, which a sheet
    ''' cannot hold as a date, stays text. A formula cell reads back as its
    ''' formula, a date as its short date.
    ''' </summary>
    Public Property Value As String
        Get
            Dim cell As ICell = FirstCell
            If cell Is Nothing Then Return ""
            Select Case cell.CellType
                Case CellType.String
                    Return cell.StringCellValue
                Case CellType.Boolean
                    Return If(cell.BooleanCellValue, "TRUE", "FALSE")
                Case CellType.Formula
                    Return "=" & cell.CellFormula
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue.Value.ToShortDateString()
                    Return cell.NumericCellValue.ToString(CultureInfo.CurrentCulture)
                Case Else
                    Return ""
            End Select
        End Get
        Set(ByVal value As String)
            For Each cell As ICell In Cells
                Store(cell, value)
            Next
        End Set
    End Property

    Private Sub Store(ByVal cell As ICell, ByVal text As String)
        Dim number As Double
        Dim day As Date
        Dim flag As Boolean
        Dim culture As CultureInfo = CultureInfo.CurrentCulture
        If String.IsNullOrEmpty(text) Then
            cell.SetBlank()
        ElseIf text.StartsWith("=") AndAlso text.Length > 1 Then
            cell.SetCellFormula(text.Substring(1))
        ElseIf text.StartsWith("'") Then
            cell.SetCellValue(text.Substring(1))
        ElseIf Boolean.TryParse(text, flag) Then
            cell.SetCellValue(flag)
        ElseIf Double.TryParse(text, NumberStyles.Float, culture, number) Then
            cell.SetCellValue(number)
        ElseIf text.Contains(culture.NumberFormat.CurrencySymbol) AndAlso Double.TryParse(text, NumberStyles.Currency, culture, number) Then
            cell.SetCellValue(number)
            If cell.CellStyle.DataFormat = 0 Then Worksheet.Range(cell.RowIndex + 1, cell.ColumnIndex + 1).NumberFormat = "$#,##0.00"
        ElseIf (text.Contains("/") OrElse text.Contains("-")) AndAlso Date.TryParse(text, culture, DateTimeStyles.None, day) AndAlso day.Year >= 1900 Then
            cell.SetCellValue(day)
            If cell.CellStyle.DataFormat = 0 Then Worksheet.Range(cell.RowIndex + 1, cell.ColumnIndex + 1).NumberFormat = "m/d/yyyy"
        Else
            cell.SetCellValue(text)
        End If
    End Sub

    ''' <summary>Always stores text.</summary>
    Public WriteOnly Property Text As String
        Set(ByVal value As String)
            For Each cell As ICell In Cells
                cell.SetCellValue(value)
            Next
        End Set
    End Property

    ''' <summary>The value as its number format shows it, formulas evaluated.</summary>
    Public ReadOnly Property DisplayText As String
        Get
            Dim cell As ICell = FirstCell
            If cell Is Nothing Then Return ""
            Dim evaluator As IFormulaEvaluator = Book.GetCreationHelper().CreateFormulaEvaluator()
            Return New DataFormatter(CultureInfo.CurrentCulture).FormatCellValue(cell, evaluator)
        End Get
    End Property

    Public Property Formula As String
        Get
            Dim cell As ICell = FirstCell
            If cell IsNot Nothing AndAlso cell.CellType = CellType.Formula Then Return "=" & cell.CellFormula
            Return Value
        End Get
        Set(ByVal value As String)
            For Each cell As ICell In Cells
                If String.IsNullOrEmpty(value) Then
                    cell.SetBlank()
                Else
                    cell.SetCellFormula(value.TrimStart("="c))
                End If
            Next
        End Set
    End Property

    Public Property NumberFormat As String
        Get
            Return CellStyle.NumberFormat
        End Get
        Set(ByVal value As String)
            CellStyle.NumberFormat = value
        End Set
    End Property

    Public ReadOnly Property CellStyle As IStyle
        Get
            Return New IStyle(Me)
        End Get
    End Property

    Public Property HorizontalAlignment As ExcelHAlign
        Get
            Return CellStyle.HorizontalAlignment
        End Get
        Set(ByVal value As ExcelHAlign)
            CellStyle.HorizontalAlignment = value
        End Set
    End Property

    ''' <summary>Gives each cell of the range the style that change makes of its own.</summary>
    Friend Sub ChangeStyle(ByVal key As String, ByVal change As Action(Of ICellStyle))
        For Each cell As ICell In Cells
            cell.CellStyle = Worksheet.Workbook.ChangedStyle(cell.CellStyle, key, change)
        Next
    End Sub

    Friend ReadOnly Property FirstStyle As ICellStyle
        Get
            Dim cell As ICell = FirstCell
            Return If(cell Is Nothing, Book.GetCellStyleAt(0), cell.CellStyle)
        End Get
    End Property

    ''' <summary>Draws the edges of the block.</summary>
    Public Sub BorderAround(ByVal lineStyle As ExcelLineStyle, ByVal color As Color)
        ' Every line style other than Medium is drawn thin in this stub, unlike Syncfusion, which
        ' draws the style it is given.
        Dim line As BorderStyle = If(lineStyle = ExcelLineStyle.Medium, BorderStyle.Medium, BorderStyle.Thin)
        Dim index As Short = IWorkbook.PaletteIndex(color)
        For Each cell As ICell In Cells
            Dim r As Integer = cell.RowIndex + 1
            Dim c As Integer = cell.ColumnIndex + 1
            Dim key As String = String.Format("border={0},{1},{2}{3}{4}{5}", line, index, r = firstRow, r = lastRow, c = firstColumn, c = lastColumn)
            cell.CellStyle = Worksheet.Workbook.ChangedStyle(cell.CellStyle, key,
                Sub(s)
                    If r = firstRow Then s.BorderTop = line : s.TopBorderColor = index
                    If r = lastRow Then s.BorderBottom = line : s.BottomBorderColor = index
                    If c = firstColumn Then s.BorderLeft = line : s.LeftBorderColor = index
                    If c = lastColumn Then s.BorderRight = line : s.RightBorderColor = index
                End Sub)
        Next
    End Sub

    Public Sub Merge()
        Worksheet.Sheet.AddMergedRegion(New CellRangeAddress(firstRow - 1, lastRow - 1, firstColumn - 1, lastColumn - 1))
    End Sub

    ''' <summary>Height of the range's rows, in points.</summary>
    Public Property RowHeight As Double
        Get
            Dim row As IRow = Worksheet.Sheet.GetRow(firstRow - 1)
            Return If(row Is Nothing, Worksheet.Sheet.DefaultRowHeightInPoints, row.HeightInPoints)
        End Get
        Set(ByVal value As Double)
            For r As Integer = firstRow - 1 To lastRow - 1
                Dim row As IRow = If(Worksheet.Sheet.GetRow(r), Worksheet.Sheet.CreateRow(r))
                row.HeightInPoints = CSng(value)
            Next
        End Set
    End Property

    ''' <summary>Width of the range's columns, in characters.</summary>
    Public Property ColumnWidth As Double
        Get
            Return Worksheet.Sheet.GetColumnWidth(firstColumn - 1) / 256
        End Get
        Set(ByVal value As Double)
            For c As Integer = firstColumn - 1 To lastColumn - 1
                Worksheet.Sheet.SetColumnWidth(c, CInt(value * 256))
            Next
        End Set
    End Property

    Public ReadOnly Property DataValidation As IDataValidation
        Get
            Return Worksheet.Validation(Me)
        End Get
    End Property

    ''' <summary>
    ''' This stub returns nothing, unlike Syncfusion, where AddComment returns the new comment
    ''' shape; here the shape is reached afterwards through Comment. The comment goes on the range's
    ''' first cell only.
    ''' </summary>
    Public Sub AddComment()
        Dim anchor As IClientAnchor = Book.GetCreationHelper().CreateClientAnchor()
        anchor.Row1 = firstRow - 1
        anchor.Col1 = firstColumn
        anchor.Row2 = firstRow + 2
        anchor.Col2 = firstColumn + 3
        Cells.First().CellComment = Worksheet.Drawings.CreateCellComment(anchor)
    End Sub

    Public ReadOnly Property Comment As ICommentShape
        Get
            Dim cell As ICell = FirstCell
            Return If(cell Is Nothing OrElse cell.CellComment Is Nothing, Nothing, New ICommentShape(Book, cell.CellComment))
        End Get
    End Property
End Class

''' <summary>The style of a range: read from its first cell, written to every cell.</summary>
Public Class IStyle
    Private ReadOnly range As IRange

    Friend Sub New(ByVal range As IRange)
        Me.range = range
    End Sub

    Public Property Locked As Boolean
        Get
            Return range.FirstStyle.IsLocked
        End Get
        Set(ByVal value As Boolean)
            range.ChangeStyle("locked=" & value, Sub(s) s.IsLocked = value)
        End Set
    End Property

    ''' <summary>The solid fill colour, the nearest the palette holds.</summary>
    Public Property Color As Color
        Get
            Return IWorkbook.PaletteColor(range.FirstStyle.FillForegroundColor)
        End Get
        Set(ByVal value As Color)
            Dim index As Short = IWorkbook.PaletteIndex(value)
            range.ChangeStyle("fill=" & index,
                Sub(s)
                    s.FillForegroundColor = index
                    s.FillPattern = FillPattern.SolidForeground
                End Sub)
        End Set
    End Property

    Public Property PatternColorIndex As ExcelKnownColors
        Get
            Return CType(range.FirstStyle.FillBackgroundColor, ExcelKnownColors)
        End Get
        Set(ByVal value As ExcelKnownColors)
            range.ChangeStyle("pattern=" & value, Sub(s) s.FillBackgroundColor = CShort(value))
        End Set
    End Property

    ''' <summary>A literal $ is kept quoted, as Excel keeps it: "$0.00" reads back as """$""0.00".</summary>
    Public Property NumberFormat As String
        Get
            Return range.FirstStyle.GetDataFormatString()
        End Get
        Set(ByVal value As String)
            Dim format As Short = range.Worksheet.Workbook.Book.CreateDataFormat().GetFormat(QuoteDollar(value))
            range.ChangeStyle("format=" & format, Sub(s) s.DataFormat = format)
        End Set
    End Property

    Private Shared Function QuoteDollar(ByVal format As String) As String
        Dim result As New StringBuilder()
        Dim quoted As Boolean = False
        Dim bracketed As Boolean = False
        For Each ch As Char In format
            If ch = """"c Then quoted = Not quoted
            If ch = "["c Then bracketed = True
            If ch = "]"c Then bracketed = False
            If ch = "$"c AndAlso Not quoted AndAlso Not bracketed Then
                result.Append("""$""")
            Else
                result.Append(ch)
            End If
        Next
        Return result.ToString()
    End Function

    Public Property HorizontalAlignment As ExcelHAlign
        Get
            Select Case range.FirstStyle.Alignment
                Case NPOI.SS.UserModel.HorizontalAlignment.Center
                    Return ExcelHAlign.HAlignCenter
                Case NPOI.SS.UserModel.HorizontalAlignment.Right
                    Return ExcelHAlign.HAlignRight
                Case Else
                    Return ExcelHAlign.HAlignLeft
            End Select
        End Get
        Set(ByVal value As ExcelHAlign)
            ' Every alignment other than center and right, general included, is written and read
            ' back as left in this stub, unlike Syncfusion, which keeps each ExcelHAlign value it
            ' is given.
            Dim align As NPOI.SS.UserModel.HorizontalAlignment = NPOI.SS.UserModel.HorizontalAlignment.Left
            If value = ExcelHAlign.HAlignCenter Then align = NPOI.SS.UserModel.HorizontalAlignment.Center
            If value = ExcelHAlign.HAlignRight Then align = NPOI.SS.UserModel.HorizontalAlignment.Right
            range.ChangeStyle("align=" & align, Sub(s) s.Alignment = align)
        End Set
    End Property

    Public Property WrapText As Boolean
        Get
            Return range.FirstStyle.WrapText
        End Get
        Set(ByVal value As Boolean)
            range.ChangeStyle("wrap=" & value, Sub(s) s.WrapText = value)
        End Set
    End Property

    Public ReadOnly Property Font As IFontStyle
        Get
            Return New IFontStyle(range)
        End Get
    End Property
End Class

''' <summary>The font of a range's cells.</summary>
Public Class IFontStyle
    Private ReadOnly range As IRange

    Friend Sub New(ByVal range As IRange)
        Me.range = range
    End Sub

    Private ReadOnly Property Current As IFont
        Get
            Return range.FirstStyle.GetFont(range.Worksheet.Workbook.Book)
        End Get
    End Property

    Private Sub Change(ByVal key As String, ByVal change As Action(Of IFont))
        For Each cell As ICell In range.Cells
            Dim font As IFont = range.Worksheet.Workbook.ChangedFont(cell.CellStyle.GetFont(range.Worksheet.Workbook.Book), key, change)
            cell.CellStyle = range.Worksheet.Workbook.ChangedStyle(cell.CellStyle, "font=" & font.Index, Sub(s) s.SetFont(font))
        Next
    End Sub

    Public Property Bold As Boolean
        Get
            Return Current.IsBold
        End Get
        Set(ByVal value As Boolean)
            Change("bold=" & value, Sub(f) f.IsBold = value)
        End Set
    End Property

    ''' <summary>In points.</summary>
    Public Property Size As Double
        Get
            Return Current.FontHeightInPoints
        End Get
        Set(ByVal value As Double)
            Change("size=" & value, Sub(f) f.FontHeightInPoints = value)
        End Set
    End Property

    Public Property FontName As String
        Get
            Return Current.FontName
        End Get
        Set(ByVal value As String)
            Change("name=" & value, Sub(f) f.FontName = value)
        End Set
    End Property

    Public Property Color As ExcelKnownColors
        Get
            Return CType(Current.Color, ExcelKnownColors)
        End Get
        Set(ByVal value As ExcelKnownColors)
            Change("color=" & value, Sub(f) f.Color = CShort(value))
        End Set
    End Property

    ''' <summary>The nearest colour the palette holds.</summary>
    Public Property RGBColor As Color
        Get
            Return IWorkbook.PaletteColor(Current.Color)
        End Get
        Set(ByVal value As Color)
            Dim index As Short = IWorkbook.PaletteIndex(value)
            Change("color=" & index, Sub(f) f.Color = index)
        End Set
    End Property
End Class

Public Class ICommentShape
    Private ReadOnly book As NPOI.SS.UserModel.IWorkbook
    Private ReadOnly comment As IComment

    Friend Sub New(ByVal book As NPOI.SS.UserModel.IWorkbook, ByVal comment As IComment)
        Me.book = book
        Me.comment = comment
    End Sub

    Public Property Text As String
        Get
            Return comment.String.String
        End Get
        Set(ByVal value As String)
            comment.String = book.GetCreationHelper().CreateRichTextString(value)
        End Set
    End Property
End Class
