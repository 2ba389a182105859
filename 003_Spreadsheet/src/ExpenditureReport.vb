Imports Priverio.DataCore.Budget
Imports Priverio.DataCore.Entities
Imports Priverio.DataCore.LookupTables
Imports Syncfusion.XlsIO
Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System

''' <summary>
''' Builds an Excel expenditure-report workbook for one approved spending plan, and reads a
''' filled-in copy of that workbook back into stored expenditure items. On download, WriteCategory
''' writes each budget category in list order and returns the row where the next category starts.
''' Along the way it records each category's total formula in summaryTable and summaryList, so that
''' WriteSummarySection can list those totals and a grand-total cell named TotalAmount. On upload,
''' the sheet's header block identifies the participant and the plan, the TotalAmount cell is
''' checked, and the plan's stored items are removed. ReadCategory then walks the same category
''' order and row offsets and persists every non-empty cell. totalColumn and
''' bZeroLineCategoriesFound are instance state shared by the writer and the reader, so totalColumn
''' must be set before any category is written or read.
''' </summary>
Public Class ExpenditureReport
    ''' <summary>
    ''' Maps a category display name to the formula text of that category's total cell;
    ''' WriteCategory fills it and WriteSummarySection reads it.
    ''' </summary>
    Private summaryTable As New Hashtable
    ''' <summary>
    ''' Keeps the category names in insertion order, because enumerating a Hashtable gives no
    ''' defined order; the summary rows therefore follow the category order.
    ''' </summary>
    Private summaryList As New ArrayList
    ''' <summary>
    ''' One more than the maximum expenditure-report column count. The last header of a lined
    ''' category goes in totalColumn - 1, and the cells of a zero-line category are placed to the
    ''' left of totalColumn.
    ''' </summary>
    Private totalColumn As Integer = 0
    ''' <summary>
    ''' Set when the first category without lines is met, so that only that category adds an extra
    ''' spacer row. WriteCategory and ReadCategory apply the same rule, which keeps their row
    ''' positions aligned.
    ''' </summary>
    Private bZeroLineCategoriesFound As Boolean = False

    ''' <summary>
    ''' Downloads an Expenditure Report template for the specified participant.
    ''' </summary>
    ''' <param name="approvedPlan"></param>
    ''' <param name="template"></param>
    ''' <returns>Excel file path and name</returns>
    Public Function DownloadExpenditureReport(ByVal approvedPlan As Priverio.DataCore.Budget.ApprovedSpendingPlan, ByVal template As String, ByVal expenditureReportName As String) As String
        Dim extension As String
        Dim lastColumn As Integer
        ' The instance may already have produced an earlier report, so the summary collections are
        ' emptied first; otherwise summary rows from the previous plan would be written again.
        summaryTable.Clear()
        summaryList.Clear()

        Dim xlApp As New ExcelEngine
        ' The template's extension chooses both the saved file's extension and the engine's
        ' default version. For example, "Plan.XLSX" lowercases to "plan.xlsx", which gives ".xlsx"
        ' and Excel2007; any other ending gives ".xls".
        If template.ToLower.EndsWith("xlsx") Then
            extension = ".xlsx"
            xlApp.Excel.DefaultVersion = ExcelVersion.Excel2007
        Else
            extension = ".xls"
            xlApp.Excel.DefaultVersion = ExcelVersion.Excel97to2003
        End If

        Dim TotalCostFormula As String = "="
        Dim xlBook As IWorkbook
        ' The output is saved beside the template and named from the participant id. For
        ' participant 42 with an .xlsx template, the name is ExpenditureReport(Part(42)).xlsx in
        ' the template's folder.
        Dim filename As String = System.IO.Path.GetDirectoryName(template) & "\ExpenditureReport(Part(" & approvedPlan.ParticipantId & "))" & extension
        Dim Budget As Budget = Budget.Retrieve(approvedPlan.BudgetId)
        Dim participant As Participant = Priverio.DataCore.Entities.Participant.Retrieve(approvedPlan.ParticipantId)
        'Get Maximum Number of Columns
        totalColumn = Priverio.DataCore.Budget.ColumnCount.GetMaxExpenditureReportColumns + 1
        xlBook = xlApp.Excel.Workbooks.Open(template)
        Dim xlSheet As IWorksheet = xlBook.Worksheets(0)
        Dim categories As List(Of LuAdminBudgetCategory) = LuAdminBudgetCategory.ListForSpendingPlan
        ' Writes the identification block at the top of the first sheet; LastHeaderRow tells where
        ' that block ends, and the categories start one row below it.
        Dim header As New SpendingPlanHeader(xlSheet, participant, Budget, approvedPlan.SpendingPlanStartDate, approvedPlan.SpendingPlanEndDate, approvedPlan.Version, expenditureReportName, False)
        ' The upload path builds a SpendingPlanHeader from the sheet alone and takes
        ' SpendingPlanId from it, which ties an uploaded file back to this plan.
        header.SpendingPlanId = approvedPlan.SpendingPlanId
        Dim currentRow = header.LastHeaderRow + 1
        For i As Integer = 0 To categories.Count - 1
            ' WriteCategory returns the last row it used, and that row becomes the starting row
            ' for the next category. lastColumn comes back ByRef as the column holding the
            ' category total.
            currentRow = WriteCategory(xlSheet, currentRow, lastColumn, categories(i), approvedPlan.SpendingPlanId)
            If i > 0 Then TotalCostFormula += "+"
            TotalCostFormula += SpendingPlanHeader.GetCellName(currentRow, lastColumn)
        Next
        ' Runs after every category has been written, because it needs every entry that
        ' WriteCategory added to summaryTable.
        WriteSummarySection(xlSheet, currentRow, totalColumn, lastColumn, TotalCostFormula)
        ' Protection comes after all cells are written. Under sheet protection, only the cells
        ' whose Locked flag WriteCategory cleared (the white input cells) remain editable.
        xlSheet.Protect("", ExcelSheetProtection.All)
        ' The sheet is renamed before WriteInstructionsWorkSheet runs, because the instructions
        ' text quotes the first sheet's name.
        xlSheet.Name = expenditureReportName
        WriteInstructionsWorkSheet(xlBook)
        xlBook.SaveAs(filename)
        ' The workbook is closed and the engine disposed before the path is returned, so the
        ' caller receives a finished file.
        xlBook.Close()
        xlApp.Dispose()
        Return filename
    End Function
    ''' <summary>
    ''' Reuses the template's second sheet, renamed to Instructions, when one exists, and creates
    ''' one otherwise. The fixed text goes down column A, with empty rows acting as paragraph
    ''' breaks.
    ''' </summary>
    Private Sub WriteInstructionsWorkSheet(ByVal book As IWorkbook)
        Dim sheet As IWorksheet
        If book.Worksheets.Count > 1 Then
            sheet = book.Worksheets(1)
            sheet.Name = "Instructions"
        Else
            sheet = book.Worksheets.Create("Instructions")
        End If
        ' A single wide column lets each instruction line show in full.
        sheet.Range(1, 1).ColumnWidth = 90.0
        sheet.Range(1, 1).Value = "The Spreadsheet file is used to enter individual payments to a single participant, "
        sheet.Range(2, 1).Value = "related to the spending plan that is noted in the top section of the " + book.Worksheets(0).Name + " spreadsheet. "
        sheet.Range(4, 1).Value = "The data in this spreadsheet may only be uploaded for the participant whose name is shown"
        sheet.Range(5, 1).Value = "in the top section of the sheet.  The application will give you an error if you try to submit it for"
        sheet.Range(6, 1).Value = "a different participant."
        sheet.Range(8, 1).Value = "If you wish to enter information for multiple participants at once, consider using the bulk upload option."
        sheet.Range(10, 1).Value = "The shaded cells are for identification purposes at the top and are not editable."
        sheet.Range(11, 1).Value = "The shaded cells in the category sections are formula cells."
        sheet.Range(12, 1).Value = "The white cells in the system are where you enter your data."
        sheet.Range(14, 1).Value = "Important Note on Entering Payment Information:"
        sheet.Range(14, 1).CellStyle.Font.Bold = True
        sheet.Range(15, 1).Value = "For a payment to be successfully uploaded into the CDM system, you will need to enter"
        sheet.Range(16, 1).Value = "a date in the Date of Service Column, there must be a value in the Total Cost column."
        sheet.Range(17, 1).Value = "If Date of Service is not entered, the Payment amount is ignored, and will not be saved in the system when you submit."
    End Sub

    ''' <summary>
    ''' Starts three rows below the last category row. It writes a Summary title, one row per name
    ''' in summaryList carrying that category's total formula in column totalColumn - 1, and then a
    ''' grand-total row whose formula adds all the summary cells.
    ''' </summary>
    Private Sub WriteSummarySection(ByVal sheet1 As IWorksheet, ByVal currentrow As Integer, ByVal totalColumn As Integer, ByVal lastColumn As Integer, ByVal totalCostFormula As String)
        currentrow += 3
        ' Starting the sum from =0 keeps the formula valid when summaryList is empty. Each summary
        ' row then appends "+" and its cell name, so two categories give =0 plus the two summary
        ' cells.
        totalCostFormula = "=0"
        Dim summary As String
        Dim category As String
        sheet1.Range(currentrow, 1).Value = "Summary"
        SpendingPlanHeader.SetHeaderStyle(sheet1.Range(currentrow, 1))
        currentrow += 1
        For Each category In summaryList
            ' The Hashtable returns Object, so the stored formula text is converted back to
            ' String.
            summary = CStr(summaryTable(category))
            sheet1.Range(currentrow, 1).Value = category
            totalCostFormula += "+" + SpendingPlanHeader.GetCellName(currentrow, totalColumn - 1)
            ' The summary cell receives a copy of the category's own total formula rather than a
            ' reference to the total cell, so it recomputes the same sum. For a zero-line category
            ' this is the one-row conditional sum.
            sheet1.Range(currentrow, totalColumn - 1).Formula = summary
            ' The category name spans columns 1 through totalColumn - 2 as one merged cell, which
            ' leaves totalColumn - 1 free for the amount.
            sheet1.Range(currentrow, 1, currentrow, totalColumn - 2).Merge()
            sheet1.Range(currentrow, 1, currentrow, totalColumn - 2).BorderAround(ExcelLineStyle.Medium, Color.Black)
            sheet1.Range(currentrow, 7, currentrow, totalColumn - 1).BorderAround(ExcelLineStyle.Medium, Color.Black)
            sheet1.Range(currentrow, 1).CellStyle.Font.Bold = True
            sheet1.Range(currentrow, totalColumn - 1).CellStyle.NumberFormat = "$0.00"
            sheet1.Range(currentrow, totalColumn - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
            currentrow += 1
        Next
        ' Both branches of WriteCategory set lastColumn to totalColumn - 1, so the grand total
        ' sits in the same column as the category totals, with its label one column to the left.
        sheet1.Range(currentrow, lastColumn - 1).Value = "Total Paid this Period:"
        sheet1.Range(currentrow, lastColumn - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
        sheet1.Range(currentrow, lastColumn - 1).CellStyle.Font.Bold = True
        sheet1.Range(currentrow, lastColumn).Formula = totalCostFormula
        sheet1.Range(currentrow, lastColumn).CellStyle.NumberFormat = "$0.00"
        sheet1.Range(currentrow, lastColumn).BorderAround(ExcelLineStyle.Medium, Color.Black)
        ' UploadExpenditureReport looks up this defined name to decide whether an uploaded sheet
        ' holds any data, so its name and target must stay as they are.
        sheet1.Names.Add("TotalAmount", sheet1.Range(currentrow, lastColumn))
    End Sub

    ''' <summary>
    ''' Restricts a cell to date entries. The prompt and error boxes carry the header's display
    ''' name, so the user sees which field is expected.
    ''' </summary>
    Private Sub SetDateValidation(ByVal dateRange As IRange, ByVal displayName As String)
        Dim validation As IDataValidation
        validation = dateRange.DataValidation
        validation.AllowType = ExcelDataType.Date
        validation.PromptBoxTitle = displayName
        validation.ShowPromptBox = True
        validation.PromptBoxText = "Enter " + displayName
        validation.IsPromptBoxVisible = True
        validation.ErrorBoxText = "Please enter a valid date."
        validation.ErrorBoxTitle = "Invalid Date Entered for " + displayName
        validation.ShowErrorBox = True
        validation.ShowPromptBox = True
    End Sub

    ''' <summary>
    ''' Writes the category to the excel sheets.
    ''' </summary>
    ''' <param name="sheet1">The sheet1.</param>
    ''' <param name="currentRow">The current row.</param>
    ''' <returns>The new current row.</returns>
    Private Function WriteCategory(ByVal sheet1 As IWorksheet, ByVal currentRow As Integer, ByRef lastcolumn As Integer, ByVal category As LuAdminBudgetCategory, ByVal spendingPlanId As Integer)
        ' A category with lines gets a title row, a column-header row, NumberOfLines input rows
        ' and a total row. A category without lines gets one label/date/total row at the right
        ' edge. Both layouts store a total formula under the category name for the summary.
        Dim firstColumnIndex As Integer
        Dim cell As IRange
        Dim firstRow As Integer
        Dim lastRow As Integer
        Dim formula As String
        Dim categoryName As String = ""
        Dim j As Integer
        Dim dateOfServiceColumn As Integer
        Dim collHeaders As List(Of LuAdminBudgetCategoryHeader)
        Dim i As Integer
        Dim itemList As New List(Of Priverio.DataCore.Budget.ExpenditureReportItem)
        Dim dateOfServiceField As String = ""
        ' The expenditure-report display name is preferred, with a fallback to DisplayName when it
        ' is null or empty. The chosen name is also the summaryTable key.
        If (String.IsNullOrEmpty(category.ExpenditureReportDisplayName)) Then
            categoryName = category.DisplayName
        Else
            categoryName = category.ExpenditureReportDisplayName
        End If

        ' Sets the rows for the lined layout. With currentRow = 10 and 5 lines, the title goes on
        ' row 12, headers on 13, input rows on 14 to 18 (firstRow + 3 = 14) and the total on 19,
        ' and 19 is returned.
        firstRow = currentRow + 1

        lastRow = totalColumn

        'Set Names Section & First Row
        currentRow += 2

        'First column of the category
        firstColumnIndex = 1
        'Check whether the current category has line forms.
        'This will ignore the note based categories.
        If category.NumberOfLines > 0 Then
            ' The category title sits two rows below the incoming row, which leaves one blank row
            ' between categories.
            sheet1.Range(currentRow, 1).Value = categoryName
            SpendingPlanHeader.SetHeaderStyle(sheet1.Range(currentRow, 1))
            currentRow += 1
            'Calculate the last row for currenet budget category
            lastRow = currentRow + category.NumberOfLines
            'Get the list of category heades from DOM tool for currenet budget category and column number (merged column)
            collHeaders = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, False)
            'Loop Through Each header from for Currenet Category
            For i = 0 To collHeaders.Count - 1
                'The last header is placed in the final column
                'FinalColumnIndex = totalColumn - 1
                '**HARD CODED ITEM
                If i = collHeaders.Count - 1 Then firstColumnIndex = totalColumn - 1
                'Store The DATE_OF_SERVICE column from DOM tool and store the DateFieldColumn
                If collHeaders(i).IsDateOfService Then
                    ' Records where the date-of-service header sits. The total formula uses its
                    ' column as the condition, and its display name appears in the cell notes. A
                    ' total-cost header listed before it would still see the empty initial values.
                    dateOfServiceColumn = firstColumnIndex
                    dateOfServiceField = collHeaders(i).DisplayName
                End If

                'Call the Expenditure report to get already saved data for that field
                itemList = ExpenditureReportItem.ListByCategoryHeader(spendingPlanId, collHeaders(i).BudgetCategoryHeaderId)

                'BudgetCategoryHeaderId property is set to header id for the second priority. 
                'If no value is entered by the provider before, BudgetCategoryHeaderId will be set to '0' as it comes from this method
                'BudgetCategoryHeaderId For top priority fields are filled before in the upload process.
                'So it has the valid BudgetCategoryHeaderId value

                cell = sheet1.Range(currentRow, firstColumnIndex)
                'Set Column Header Display Name
                cell.Value = collHeaders(i).DisplayName

                'Check Whether the current row the column span greater than 1 than merge that no. of cells as per column span (i.e prepared by email address) [merge three columns]
                If collHeaders(i).ColumnSpan > 1 Then
                    ' A header with ColumnSpan > 1 is merged across its span. For example, span 3
                    ' starting at column 4 merges columns 4 to 6, and firstColumnIndex then moves
                    ' to 7.
                    sheet1.Range(currentRow, firstColumnIndex, currentRow, firstColumnIndex + collHeaders(i).ColumnSpan - 1).Merge()
                    SpendingPlanHeader.SetCategoryHeaderStyle(sheet1.Range(currentRow, firstColumnIndex, currentRow, firstColumnIndex + collHeaders(i).ColumnSpan - 1))
                Else
                    SpendingPlanHeader.SetCategoryHeaderStyle(cell)
                End If

                'Set Column Header height to 40 points for Wrap text property that's set before
                sheet1.Rows(currentRow - 1).RowHeight = 40.0 'Row 1 everthing should be in two cells               

                'Each CurrentRow should be equal to nummber of lines based on current row add number of lines  (1 + No of lines) current row should be +1 
                Dim l As Integer = 0
                ' Fills the NumberOfLines input rows under the header. l counts rows, so the l-th
                ' saved item from ListByCategoryHeader goes on the l-th row, and rows beyond the
                ' saved count stay blank.
                For j = currentRow + 1 To lastRow
                    'Write a border around the cell
                    If collHeaders(i).ColumnSpan > 1 Then
                        sheet1.Range(j, firstColumnIndex, j, firstColumnIndex + collHeaders(i).ColumnSpan - 1).Merge()
                        sheet1.Range(j, firstColumnIndex, j, firstColumnIndex + collHeaders(i).ColumnSpan - 1).BorderAround(ExcelLineStyle.Medium, Color.Black)
                    Else
                        sheet1.Range(j, firstColumnIndex).BorderAround(ExcelLineStyle.Medium, Color.Black)
                    End If

                    'Apply validations to string fields only
                    If Not collHeaders(i).IsInFormula Then
                        ' Unlocking the cell and shading it white marks it as an input cell that
                        ' stays editable after the sheet is protected. Formula cells keep the
                        ' template's locked style.
                        sheet1.Range(j, firstColumnIndex).CellStyle.Locked = False
                        sheet1.Range(j, firstColumnIndex).CellStyle.Color = Color.White
                        If itemList.Count > l Then
                            sheet1.Range(j, firstColumnIndex).Value = itemList(l).ItemValue
                        End If
                    Else
                        ' GetFormula builds the row-j formula from the header list and the sheet's
                        ' defined names. For the total-cost column that formula is passed through
                        ' WrapDateOfService before it is assigned.
                        formula = SpendingPlanHeader.GetFormula(collHeaders, i, j, sheet1.Names)

                        If collHeaders(i).IsTotalCostField Then
                            sheet1.Range(j, firstColumnIndex).Formula = SpendingPlanHeader.WrapDateOfService(collHeaders, i, j, formula)
                        Else
                            sheet1.Range(j, firstColumnIndex).Formula = formula
                        End If
                    End If
                    l += 1
                    'set the number formatting for the cells of the sheet. 

                    Select Case collHeaders(i).ItemFormat
                        ' Maps each header's ItemFormat to a cell number format; unknown formats
                        ' keep the template's format. ReadCategory branches on the number format
                        ' it reads back, so changing these strings changes how uploaded values are
                        ' parsed.
                        Case "currency"
                            sheet1.Range(j, firstColumnIndex).CellStyle.NumberFormat = "$0.00"
                        Case "decimal"
                            sheet1.Range(j, firstColumnIndex).CellStyle.NumberFormat = "0.00"
                        Case "integer"
                            sheet1.Range(j, firstColumnIndex).CellStyle.NumberFormat = "0"
                        Case "date"
                            sheet1.Range(j, firstColumnIndex).CellStyle.NumberFormat = "mm/dd/yyyy"
                            ' Date cells also receive date validation, so Excel rejects entries
                            ' that are not dates.
                            SetDateValidation(sheet1.Range(j, firstColumnIndex), collHeaders(i).DisplayName)
                        Case Else
                    End Select

                    'This add the cell comment for 'Date of service' cell to add cell comment if the column is total cost field
                    If collHeaders(i).IsTotalCostField Then
                        ' Each total-cost cell carries a note telling the user which date field
                        ' must be filled in for the payment to be kept.
                        sheet1.Range(j, firstColumnIndex).AddComment()
                        sheet1.Range(j, firstColumnIndex).Comment.Text = "Please enter " + dateOfServiceField + " for this payment to be saved."
                    End If

                Next
                ' Moving by the span keeps the following headers to the right of merged cells, and
                ' ReadCategory advances by the same amounts.
                firstColumnIndex += collHeaders(i).ColumnSpan
            Next
            'if FirstColumn is greater than 2, write totals.
            If firstColumnIndex > 2 Then
                ' The total row lies right below the last input row: the header row plus
                ' NumberOfLines plus one.
                currentRow += category.NumberOfLines + 1
                sheet1.Range(currentRow, totalColumn - 2).Value = "Total " + categoryName + ":"
                sheet1.Range(currentRow, totalColumn - 2).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, totalColumn - 2).CellStyle.Font.Bold = True
                sheet1.Range(currentRow, totalColumn - 1).BorderAround(ExcelLineStyle.Medium, Color.Black)
                ' Sums the input rows of the last header's column, counting each row only when its
                ' date-of-service cell is greater than zero. In the example above this covers rows
                ' 14 to 18 of column totalColumn - 1.
                sheet1.Range(currentRow, totalColumn - 1).Formula = GetConditionalSumFormula(firstRow + 3, lastRow, firstColumnIndex - 1, dateOfServiceColumn)
                sheet1.Range(currentRow, totalColumn - 1).CellStyle.NumberFormat = "$0.00"
                lastcolumn = totalColumn - 1
                ' The first category with a given display name provides the summary entry; a later
                ' category with the same name keeps its own total row but gets no summary row.
                If Not summaryTable.ContainsKey(categoryName) Then
                    summaryTable.Add(categoryName, sheet1.Range(currentRow, totalColumn - 1).Formula)
                    summaryList.Add(categoryName)
                End If
            End If
        Else
            ' Only the first category without lines moves down a row before writing.
            If Not bZeroLineCategoriesFound Then currentRow += 1
            Dim dateOfServiceValue As String = ""
            Dim totalCostValue As String = "0"
            bZeroLineCategoriesFound = True
            ' Anchoring at totalColumn puts the label in totalColumn - 3, the date in totalColumn
            ' - 2 and the amount in totalColumn - 1, which is the same amount column that lined
            ' categories use.
            firstColumnIndex = totalColumn
            If firstColumnIndex > 2 Then
                'Get the list of category heades from DOM tool for currenet budget category and column number (merged column)
                collHeaders = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, False)
                'Loop Through Each header from for Currenet Category
                For i = 0 To collHeaders.Count - 1
                    ' Only the first saved item of each header is used, because this layout has a
                    ' single row.
                    itemList = ExpenditureReportItem.ListByCategoryHeader(spendingPlanId, collHeaders(i).BudgetCategoryHeaderId)
                    If itemList.Count > 0 Then
                        If collHeaders(i).IsTotalCostField Then
                            totalCostValue = itemList(0).ItemValue
                        ElseIf collHeaders(i).IsDateOfService Then
                            dateOfServiceValue = itemList(0).ItemValue
                        End If
                    End If
                Next
                sheet1.Range(currentRow, firstColumnIndex - 3).Value = categoryName + ":"
                sheet1.Range(currentRow, firstColumnIndex - 3).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, firstColumnIndex - 3).CellStyle.Font.Bold = True
                sheet1.Range(currentRow, firstColumnIndex - 2).BorderAround(ExcelLineStyle.Medium, Color.Black)
                sheet1.Range(currentRow, firstColumnIndex - 2).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignCenter
                sheet1.Range(currentRow, firstColumnIndex - 2).CellStyle.Locked = False
                sheet1.Range(currentRow, firstColumnIndex - 2).CellStyle.Color = Color.White
                sheet1.Range(currentRow, firstColumnIndex - 2).CellStyle.NumberFormat = "mm/dd/yyyy"
                sheet1.Range(currentRow, firstColumnIndex - 2).Value = dateOfServiceValue
                ' The cell above the date cell is checked. If it is not white, which means it is
                ' not an input cell from an earlier single-row category, the Date Of Service and
                ' Total captions are written there.
                Dim cl As Color = sheet1.Range(currentRow - 1, firstColumnIndex - 2).CellStyle.Color
                If Not cl.Equals(Color.White) Then
                    sheet1.Range(currentRow - 1, firstColumnIndex - 2).Value = "Date Of Service"
                    sheet1.Range(currentRow - 1, firstColumnIndex - 2).CellStyle.Font.Bold = True
                    sheet1.Range(currentRow - 1, firstColumnIndex - 1).Value = "Total"
                    sheet1.Range(currentRow - 1, firstColumnIndex - 1).CellStyle.Font.Bold = True
                    sheet1.Range(currentRow - 1, firstColumnIndex - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignCenter
                End If
                sheet1.Range(currentRow, firstColumnIndex - 1).BorderAround(ExcelLineStyle.Medium, Color.Black)
                sheet1.Range(currentRow, firstColumnIndex - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, firstColumnIndex - 1).CellStyle.Locked = False
                sheet1.Range(currentRow, firstColumnIndex - 1).CellStyle.Color = Color.White
                sheet1.Range(currentRow, firstColumnIndex - 1).CellStyle.NumberFormat = "$0.00"
                sheet1.Range(currentRow, firstColumnIndex - 1).Value = totalCostValue
                sheet1.Range(currentRow, firstColumnIndex - 1).AddComment()
                sheet1.Range(currentRow, firstColumnIndex - 1).Comment.Text = "Please enter " + dateOfServiceField + " for this payment to be saved."
                If Not summaryTable.ContainsKey(categoryName) Then
                    ' The summary formula covers only this row: the amount counts when the date
                    ' cell left of it is greater than zero.
                    summaryTable.Add(categoryName, GetConditionalSumFormula(currentRow, currentRow, firstColumnIndex - 1, firstColumnIndex - 2))
                    summaryList.Add(categoryName)
                End If
                ' Reports the amount column, totalColumn - 1, to the caller, the same as the lined
                ' branch does.
                lastcolumn = firstColumnIndex - 1
            End If
        End If
        Return currentRow
    End Function
	
	''' <summary>
	''' Builds one IF term per row, joined by "+". Rows 14 to 15 give
	''' =IF(date14&gt;0,cost14,0)+IF(date15&gt;0,cost15,0). An empty date cell evaluates as 0, so
	''' that row's cost is left out. If firstRow is greater than lastrow, only "=" is returned.
	''' </summary>
	Private Function GetConditionalSumFormula(ByVal firstRow As Integer, ByVal lastrow As Integer, ByVal totalColumn As Integer, ByVal dateOfServiceColumn As Integer) As String
        Dim totalCostFormula As New StringBuilder("=")
        Dim conditionalCriteriaForDateOfService As String
        Dim dataColumn As String
        For i As Integer = firstRow To lastrow
            conditionalCriteriaForDateOfService = SpendingPlanHeader.GetCellName(i, dateOfServiceColumn)
            dataColumn = SpendingPlanHeader.GetCellName(i, totalColumn)
            totalCostFormula.Append(String.Format("IF({0}>0,{1},0)", conditionalCriteriaForDateOfService, dataColumn))
            If i < lastrow Then totalCostFormula.Append("+")
        Next
        Return totalCostFormula.ToString
    End Function

    ''' <summary>
    ''' Reads the category.
    ''' </summary>
    ''' <param name="sheet1">The sheet1.</param>
    ''' <param name="currentRow">The current row.</param>
    ''' <returns>The new current row.</returns>
    Private Function ReadCategory(ByVal sheet1 As IWorksheet, ByVal currentRow As Integer, ByRef lastcolumn As Integer, ByVal category As LuAdminBudgetCategory, ByVal spendingPlanId As Integer, ByVal loginName As String, ByVal dateModified As Date, ByVal bCheckServiceAndItemCodes As Boolean)
        ' Mirrors WriteCategory's layout. The reader starts at LastHeaderRow and adds 5, which
        ' reaches the first input row that the writer placed at LastHeaderRow + 1 + 4. The reader
        ' returns the last input row, and the next category's +5 lands four rows below that
        ' category's total row.
        Dim firstColumn As Integer = 1
        Dim maxColumn As Integer = totalColumn - 1
        Dim lastRow As Integer
        Dim collHeaders As List(Of LuAdminBudgetCategoryHeader)
        Dim i As Integer
        Dim headerDesc As String
        Dim j As Integer
        Dim itemList As List(Of Priverio.DataCore.LookupTables.LuItemCode)
        Dim itemItem As Priverio.DataCore.LookupTables.LuItemCode
        Dim serviceList As List(Of Priverio.DataCore.LookupTables.LuServiceCode)
        Dim serviceItem As Priverio.DataCore.LookupTables.LuServiceCode
        Dim exists As Boolean
        'if there are no rows and it is the first check then set first row to currentrow
        If category.NumberOfLines = 0 Then
            If Not bZeroLineCategoriesFound Then currentRow += 1
            bZeroLineCategoriesFound = True
            ' A category without lines holds one row. Reading starts at the date column,
            ' totalColumn - 2, and takes its headers from the row above.
            firstColumn = maxColumn - 1
            currentRow += 3
            lastRow = currentRow + category.NumberOfLines
        Else
            firstColumn = 1
            currentRow += 5
            lastRow = currentRow + category.NumberOfLines - 1
        End If
        collHeaders = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, False)
        itemList = LuItemCode.ListAll
        serviceList = Priverio.DataCore.LookupTables.LuServiceCode.ListAll
        For i = 0 To collHeaders.Count - 1
            ' Moves right along the header row past empty cells, such as the covered parts of
            ' merged headers, stopping at maxColumn, so that each header in the list lines up with
            ' its column.
            Do While sheet1.Range(currentRow - 1, firstColumn).Value = Nothing And firstColumn < maxColumn
                firstColumn += 1
            Loop
            ' The displayed header caption is compared as exact text to pick out the Service Code
            ' and Item Code columns.
            headerDesc = sheet1.Range(currentRow - 1, firstColumn).DisplayText

            For j = currentRow To lastRow
                exists = True
                Dim field As Priverio.DataCore.Budget.ExpenditureReportItem
                ' Empty cells are skipped, so no item is stored for them.
                If sheet1.Range(j, firstColumn).DisplayText <> Nothing Then
                    field = Priverio.DataCore.Budget.ExpenditureReportItem.GetNew()
                    field.SpendingPlanId = spendingPlanId
                    field.BudgetCategoryHeaderId = collHeaders(i).BudgetCategoryHeaderId
                    'Fix the Preparer address not able to save issue Bug- 5429
                    Select Case sheet1.Range(j, firstColumn).CellStyle.NumberFormat
                        ' Currency cells are parsed to Decimal and stored with thousands
                        ' separators and a leading minus sign. For example, 1234.5 is stored as
                        ' "$1,234.50" and -5 as "-$5.00".
                        Case Is = """$""0.00"
                            Dim amount As Decimal = CDec(sheet1.Range(j, firstColumn).DisplayText)
                            field.ItemValue = amount.ToString("$#,##0.00;-$#,##0.00")
                        Case Is = "0.00"
                            field.ItemValue = sheet1.Range(j, firstColumn).DisplayText
                        Case Is = "0"
                            field.ItemValue = sheet1.Range(j, firstColumn).DisplayText
                        Case Is = "mm/dd/yyyy"
                            ' Formatting a String with {0:d} returns the text unchanged, so the
                            ' stored value is the date exactly as displayed.
                            field.ItemValue = String.Format("{0:d}", sheet1.Range(j, firstColumn).DisplayText)
                        Case Else
                            field.ItemValue = sheet1.Range(j, firstColumn).DisplayText
                    End Select
                    ' The sheet row number serves as the item number.
                    field.ItemNumber = j
                    ' When validation is requested, the value must match an entry in the
                    ' service-code or item-code list loaded for this category; the check scans the
                    ' whole list.
                    If headerDesc = "Service Code" And bCheckServiceAndItemCodes Then
                        exists = False
                        For Each serviceItem In serviceList
                            If serviceItem.ServiceCode = field.ItemValue Then exists = True
                        Next
                    End If
                    If headerDesc = "Item Code" And bCheckServiceAndItemCodes Then
                        exists = False
                        For Each itemItem In itemList
                            If itemItem.ItemCode = field.ItemValue Then exists = True
                        Next
                    End If
                    ' Returning 0 tells UploadExpenditureReport to stop and remove every item
                    ' already stored for the plan, including the items persisted earlier in this
                    ' loop.
                    If Not exists Then Return 0
                    field.DateModified = dateModified
                    field.LastModified = loginName
                    field.Persist()
                End If
            Next
            ' Advances by the header's span, the same step WriteCategory uses, so the next
            ' header's column search starts past any merged cells.
            firstColumn += collHeaders(i).ColumnSpan
        Next
        If category.NumberOfLines = 0 Then
            currentRow += category.NumberOfLines - 1
        Else
            currentRow += category.NumberOfLines - 1
        End If
        lastcolumn = firstColumn - 1
        Return currentRow
    End Function

    ''' <summary>
    ''' Uploads the expenditure report.
    ''' </summary>
    ''' <param name="ExpenditureReportFilename">The excel expenditure report file.</param>
    ''' <returns>The message to show in the confirmation screen</returns>
    Public Function UploadExpenditureReport(ByVal ExpenditureReportFilename As String, ByVal inputParticipantId As Integer, ByVal loginName As String, ByVal bValidateItemAndServiceCode As Boolean) As String
        Dim xlApp As New ExcelEngine
        ' One timestamp is taken for the whole upload, so every item written by it shares the same
        ' DateModified.
        Dim currentDate As Date = DateTime.Now
        'Get Maximum Number of Columns
        totalColumn = Priverio.DataCore.Budget.ColumnCount.GetMaxExpenditureReportColumns + 1
        If ExpenditureReportFilename.ToLower.EndsWith(".xlsx") Then
            xlApp.Excel.DefaultVersion = ExcelVersion.Excel2007
        Else
            xlApp.Excel.DefaultVersion = ExcelVersion.Excel97to2003
        End If
        Dim xlBook As IWorkbook = xlApp.Excel.Workbooks.Open(ExpenditureReportFilename)
        ' The Finally block closes the workbook and disposes the engine on every exit path: the
        ' participant-mismatch exception, the early message returns and success.
        Try

            Dim xlSheet As IWorksheet = xlBook.Worksheets(0)
            Dim currentRow As Integer
            ' Builds the header from the sheet alone and reads the budget, participant and plan
            ' ids from the header block written at download.
            Dim header As New SpendingPlanHeader(xlSheet)
            Dim budgetId As Integer = header.BudgetId
            Dim participantId As Integer = header.ParticipantId
            Dim spendingPlanid As Integer = header.SpendingPlanId
            Dim participant As Participant = Priverio.DataCore.Entities.Participant.Retrieve(participantId)
            Dim budget As Budget = Budget.Retrieve(budgetId)
            ' The participant check comes before anything is removed, so a mismatched file leaves
            ' the stored items untouched.
            If participantId <> inputParticipantId Then
                Dim msg As String = "The Expenditure spreadsheet file is for a participant named " + participant.FullName + ".  You are currently working with " + Priverio.DataCore.Entities.Participant.Retrieve(inputParticipantId).FullName + ".  Upload has been canceled."
                Throw New Exception(msg)
            End If

            'validate if data is availble in spread sheet to upload or not,if the cell name value is not match	Expenditure report with	txtExpenditureFile 
            Dim summarystr As String = xlSheet.Names("TotalAmount").RefersToRange.DisplayText
            If Not IsNumeric(summarystr) Then
                Return "This report does not have any data."
            End If

            ' Starts at LastHeaderRow rather than LastHeaderRow + 1, because ReadCategory's +5
            ' offset already covers the gap.
            currentRow = header.LastHeaderRow
            Dim categories As List(Of LuAdminBudgetCategory) = LuAdminBudgetCategory.ListForSpendingPlan
            Dim lastColumn As Integer
            ' Every stored item for the plan is removed before reading, so an upload replaces the
            ' saved values instead of merging with them. The next download refills rows from what
            ' this upload stores.
            ExpenditureReportItem.RemoveByID(spendingPlanid)
            For i As Integer = 0 To categories.Count - 1
                currentRow = ReadCategory(xlSheet, currentRow, lastColumn, categories(i), spendingPlanid, loginName, currentDate, bValidateItemAndServiceCode)
                ' A row of 0 is ReadCategory's signal for an invalid service or item code; the
                ' partial upload is removed before the message is returned.
                If currentRow = 0 Then
                    RemovePartialExpenditureReport(spendingPlanid)
                    Return "Invalid Service/Item Code(s)"
                End If
            Next

            'Clean incomplete Items Based on Date of Service
            ExpenditureReportItem.CleanUpIncompleteItems(spendingPlanid)

            ' A successful upload returns the plan id as text, while the other outcomes return a
            ' message.
            Return spendingPlanid.ToString
        Finally
            xlBook.Close()
            xlApp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Clean up spending plan in case of canceling upload of expenditure report
    ''' </summary>
    ''' <param name="spendingPlanId">Spending plan id to remove</param>
    ''' <returns>Boolean indicates successful removing data from related tables</returns>
    Public Function RemovePartialExpenditureReport(ByVal spendingPlanId As Integer) As Boolean
        ' Removes every stored expenditure item for the plan; UploadExpenditureReport calls this
        ' after a code check fails.
        Dim result As Boolean = ExpenditureReportItem.RemoveByID(spendingPlanId)
        Return True
    End Function


End Class
