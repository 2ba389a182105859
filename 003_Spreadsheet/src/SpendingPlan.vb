' Builds spending-plan workbooks from an Excel template with Syncfusion XlsIO and reads filled-in
' workbooks back into plan items. Both download methods work the same way. They open the template
' and may add code-list sheets. The header object then writes the top of sheet one, and each
' category is written below it in turn. Every category writer returns its last row, and the next
' one starts from that row. The writers record subtotal formulas in summaryTable and summaryList,
' which WriteSummarySection turns into summary rows. Upload walks the same categories with
' ReadCategory using mirrored row offsets, saves an item per filled cell, and rolls the plan back
' when a code is rejected or no data is found.
Imports System.Drawing
Imports Priverio.DataCore.LookupTables
Imports Priverio.DataCore.Entities
Imports Priverio.DataCore.Budget
Imports Syncfusion.XlsIO

''' <summary>
''' Per-run layout state lives in the fields below, and each public entry point sets totalColumn
''' before it writes or reads any row.
''' </summary>
Public Class SpendingPlan

    ''' <summary>
    ''' Maps each category display name to the formula text of its subtotal cell. The category
    ''' writers fill it, and WriteSummarySection reads it.
    ''' </summary>
    Private summaryTable As New Hashtable()
    ''' <summary>
    ''' Keeps category names in the order they were first added, because the Hashtable above has no
    ''' ordering. Summary rows follow this list.
    ''' </summary>
    Private summaryList As ArrayList = New ArrayList
    ''' <summary>
    ''' Column that holds line totals, category totals and summary amounts. It is set from
    ''' ColumnCount.GetMaxSpendingPlanColumns at the start of each public method.
    ''' </summary>
    Private totalColumn As Integer = 0
    ''' <summary>
    ''' ReadCategory sets this when a currency cell in the ending column holds a positive amount.
    ''' UploadSpendingPlan clears it first and discards the plan if it is still False after every
    ''' category has been read.
    ''' </summary>
    Private isDataFlag As Boolean = False

    ''' <summary>
    ''' AddServiceAndItemCodes fills this with the LookupIdAndDescription text of each service code,
    ''' and fills the next field the same way for item codes.
    ''' </summary>
    Private serviceCodeValidateList As String()
    Private itemCodeValidateList As String()

    ''' <summary>
    ''' Produces an empty spending plan for a participant and returns the saved file path. It
    ''' returns an empty string when participantId is zero or the template path is empty.
    ''' </summary>
    Public Function DownloadBlankTemplate(participantId As Integer, template As String, spendingPlanStartDate As Date, spendingPlanEndDate As Date, budgetId As Integer, showServiceAndItemCodes As Boolean, version As Integer, spendingPlanName As String) As String

        ' An Integer compared with Nothing is compared with 0, so a zero participant id ends the
        ' call here before any workbook is opened.
        If participantId = Nothing Or template = "" Then
            Return ""
        End If

        Dim excelEngine1 As New ExcelEngine
        Dim equalsStr As String = "="
        Dim fileExtension As String = ".xls"

        ' The template's extension chooses both the engine's file format and the output extension.
        ' Any name not ending in xlsx is treated as the older binary format.
        If template.ToLower().EndsWith("xlsx") Then 'Version-"xlsx" Excel 2007 
            excelEngine1.Excel.DefaultVersion = ExcelVersion.Excel2007
            fileExtension = ".xlsx"
        Else
            excelEngine1.Excel.DefaultVersion = ExcelVersion.Excel97to2003 'Version-"xls" Excel 2003
        End If

        ' The output goes beside the template. For example, a template in folder T with
        ' participant 42 gives T\SpendingPlan(Part(42)).xls. An existing file of that name is
        ' deleted below so SaveAs writes a fresh one.
        Dim fileToSave As String = System.IO.Path.GetDirectoryName(template) & "\SpendingPlan(Part(" & CStr(participantId) & "))" & fileExtension
        ' Subtotals left from an earlier run on this instance are cleared, so the summary lists
        ' only the categories written now.
        summaryTable.Clear()
        summaryList.Clear()

        Dim participant As Participant = Participant.Retrieve(participantId)

        ' With budgetId 0, GetBudget returns an unsaved placeholder budget that spans the plan
        ' dates.
        Dim budget As Priverio.DataCore.Budget.Budget = GetBudget(budgetId, spendingPlanStartDate, spendingPlanEndDate)

        If IO.File.Exists(fileToSave) Then
            IO.File.Delete(fileToSave)
        End If

        Dim book1 As IWorkbook = excelEngine1.Excel.Workbooks.Open(template)
        Dim sheet1 As IWorksheet = book1.Worksheets(0)

        ' The code-list sheets and their named ranges must exist before any category is written.
        ' SetDropDownValidation attaches code dropdowns only when those names are already defined.
        If showServiceAndItemCodes Then
            AddServiceAndItemCodes(book1)
        End If

        Dim categoryList As List(Of LuAdminBudgetCategory) = LuAdminBudgetCategory.ListForSpendingPlan

        'First write the categories out and get their row endings
        totalColumn = ColumnCount.GetMaxSpendingPlanColumns
        ' The header writes the top of the sheet and reports the last row it used, which becomes
        ' the starting row for the first category.
        Dim header As New SpendingPlanHeader(sheet1, participant, budget, spendingPlanStartDate, spendingPlanEndDate, version, spendingPlanName, False) 'PRIVERIO-125, added Version
        Dim lastRow As Integer = header.LastHeaderRow
        Dim idx As Integer
        ' Each category starts from the row the previous one returned, and that row's cell in
        ' totalColumn is appended to the grand total. For example, categories returning rows 14,
        ' 20 and 23 give an equals sign followed by those three cell names joined with plus signs.
        For idx = 0 To categoryList.Count - 1
            lastRow = WriteBlankCategory(sheet1, lastRow, categoryList(idx), spendingPlanStartDate, spendingPlanEndDate)
            If idx > 0 Then equalsStr &= "+" 'add the last row for the next subtotal
            equalsStr &= SpendingPlanHeader.GetCellName(lastRow, totalColumn)
        Next
        ' The summary block goes below the last category and receives the grand-total formula
        ' built above.
        WriteSummarySection(sheet1, lastRow, equalsStr)
        sheet1.Name = spendingPlanName
        book1.SaveAs(fileToSave)
        book1.Close()
        excelEngine1.Dispose()
        Return fileToSave

    End Function

    ''' <summary>
    ''' Returns the stored budget for a positive id. Otherwise it builds an unsaved budget with id
    ''' 0, amount 0, the default budget period and the plan's start and end dates, so the header can
    ''' still be written when no budget exists.
    ''' </summary>
    Private Function GetBudget(budgetId As Integer, spStartDate As Date, spEndDate As Date) As Priverio.DataCore.Budget.Budget

        Dim newBudget As Priverio.DataCore.Budget.Budget
        If budgetId > 0 Then
            newBudget = Priverio.DataCore.Budget.Budget.Retrieve(budgetId)
        Else
            newBudget = New Priverio.DataCore.Budget.Budget
            newBudget.BudgetId = 0
            newBudget.BudgetAmount = 0D
            newBudget.BudgetPeriodId = LuBudgetPeriod.RetrieveDefaultBudgetPeriodId
            newBudget.EffectiveDate = spStartDate
            newBudget.ExpirationDate = spEndDate
        End If
        Return newBudget

    End Function

    ''' <summary>
    ''' Puts the item and service code lists on the second and third sheets, reusing template sheets
    ''' when they exist. With a one-sheet template both sheets are created. With a two-sheet
    ''' template the second sheet is renamed Item Codes and Service Codes is created as a third.
    ''' </summary>
    Private Sub AddServiceAndItemCodes(book As IWorkbook)

        Dim serviceCodeList As ArrayList
        Dim itemCodeList As ArrayList
        Dim itemCodeSheet As IWorksheet
        Dim serviceCodeSheet As IWorksheet

        If book.Worksheets.Count > 1 Then
            itemCodeSheet = book.Worksheets(1)
            itemCodeSheet.Name = "Item Codes"
        Else
            itemCodeSheet = book.Worksheets.Create("Item Codes")
        End If
        ' This count is taken after the item sheet may have been created, so a newly created item
        ' sheet is never picked up as the service sheet.
        If book.Worksheets.Count > 2 Then
            serviceCodeSheet = book.Worksheets(2)
            serviceCodeSheet.Name = "Service Codes"
        Else
            serviceCodeSheet = book.Worksheets.Create("Service Codes")
        End If

        serviceCodeList = LuServiceCode.ListAllArrayList
        itemCodeList = LuItemCode.ListAllArrayList
        ReDim serviceCodeValidateList(serviceCodeList.Count)
        ReDim itemCodeValidateList(itemCodeList.Count)
        For idx As Integer = 0 To serviceCodeList.Count() - 1
            serviceCodeValidateList(idx) = CType(serviceCodeList(idx), Priverio.DataCore.ILookup).LookupIdAndDescription
        Next idx
        For idx As Integer = 0 To itemCodeList.Count - 1
            itemCodeValidateList(idx) = CType(itemCodeList(idx), Priverio.DataCore.ILookup).LookupIdAndDescription
        Next idx

        ' Each list is written twice: onto its own sheet, and into hidden rows of the first sheet
        ' where the dropdowns' named range is defined.
        LoadDropDownsIntoWorkSheet(serviceCodeSheet, serviceCodeList, "ServiceCodeList", "Service Code")
        LoadDropDownsIntoWorkSheet(itemCodeSheet, itemCodeList, "ItemCodeList", "Item Code")

    End Sub

    ''' <summary>
    ''' Writes a lookup list as a titled column on its own sheet, plus a hidden copy on the first
    ''' sheet, then names that copy so data validation can refer to it. The service copy uses column
    ''' 2 of the first sheet and the item copy uses column 4, so the two copies never share cells.
    ''' </summary>
    Private Sub LoadDropDownsIntoWorkSheet(ByVal sht As IWorksheet, ByVal lst As ArrayList, ByVal rangeName As String, ByVal displayName As String)
        Dim range As IRange
        Dim headerCol As Integer
        ' On the list sheet, row 1 holds the title, row 2 the Description heading, and values
        ' start at row 3 in column 2.
        Dim firstDataRow As Integer = 3
        Dim lastDataRow As Integer = firstDataRow + lst.Count
        Dim firstDataCol As Integer = 2
        ' This offset is added to list-sheet rows to place the hidden copy on the first sheet.
        Dim shift As Integer = 100
        Dim mainSheet As IWorksheet = sht.Workbook.Worksheets(0)

        If rangeName.StartsWith("ServiceCode") Then
            headerCol = 2
        Else
            headerCol = 4
        End If
        sht.Range(1, firstDataCol).Value = "List of " & sht.Name ' assign header.
        sht.Range(1, firstDataCol).CellStyle.Font.Bold = True 'bold the header .
        sht.Range(2, firstDataCol).Value = "Description"
        sht.Range(2, firstDataCol).CellStyle.Font.Bold = True

        ' The named range covers rows 102 through 102 plus the list count, while values are
        ' written from row 103 onward. For example, five codes give a range over rows 102 to 107
        ' with values in rows 103 to 107.
        range = mainSheet.Range(firstDataRow + shift - 1, headerCol, lastDataRow + shift - 1, headerCol)
        For idx As Integer = 0 To lst.Count() - 1
            Dim lookup As Priverio.DataCore.ILookup = CType(lst(idx), Priverio.DataCore.ILookup)
            sht.Range(idx + 3, firstDataCol).Value = lookup.LookupIdAndDescription
            mainSheet.Range(idx + 3 + shift, headerCol).Value = lookup.LookupIdAndDescription
        Next idx

        ' we use the Named range feature available in excel.
        mainSheet.Names.Add(rangeName, range)
        ' A zero row height hides every row of the copy on the first sheet, while the validation
        ' lists still read from it.
        range.RowHeight = 0
    End Sub

    'PRIVERIO-93.  Allow user to download blank spending plan, with or without actuals, and with or without version history.
    'Made bSetBudgetAsCurrent parameter which will tell if sp was not modified and it's budget is the current.  In that case, set the budget as well.
    Public Function DownloadSpendingPlan(spendingPlanId As Integer, template As String, startDate As Date, endDate As Date, budgetId As Integer, showServiceAndItemCodes As Boolean, version As Integer, setDefaultItemDates As Boolean, spendingPlanName As String, bSetBudgetAsCurrent As Boolean) As String

        Dim excelEngine1 As New ExcelEngine
        Dim equalsStr As String = "="
        Dim fileExtension As String = ".xls"
        ' Here the template must end in .xlsx, including the dot, to be written in the newer
        ' format.
        If template.ToLower().EndsWith(".xlsx") Then
            excelEngine1.Excel.DefaultVersion = ExcelVersion.Excel2007
            fileExtension = ".xlsx"
        Else
            excelEngine1.Excel.DefaultVersion = ExcelVersion.Excel97to2003
        End If

        ' The file is named after the plan id, so a second download of the same plan replaces the
        ' first: any existing file is deleted before saving.
        Dim fileToSave As String = System.IO.Path.GetDirectoryName(template) & "\SpendingPlan(" & spendingPlanId & ")" & fileExtension

        If IO.File.Exists(fileToSave) Then
            IO.File.Delete(fileToSave)
        End If

        Dim existingPlan As Priverio.DataCore.Budget.SpendingPlan = Priverio.DataCore.Budget.SpendingPlan.Retrieve(spendingPlanId)

        ' When the plan is to be shown with its own budget and no budget was chosen, the plan's
        ' stored budget id is used. GetBudget then retrieves that budget instead of making a
        ' placeholder.
        If bSetBudgetAsCurrent And budgetId = 0 Then
            budgetId = existingPlan.BudgetId
        End If

        Dim budget As Priverio.DataCore.Budget.Budget = GetBudget(budgetId, startDate, endDate)
        Dim participant As Participant
        ' The participant comes from the chosen budget when there is one. A placeholder budget has
        ' no participant set, so in that case the participant is taken from the budget the saved
        ' plan belongs to.
        If budgetId > 0 Then
            participant = Participant.Retrieve(budget.ParticipantId)
        Else
            Dim tmpbudget As Priverio.DataCore.Budget.Budget
            tmpbudget = Priverio.DataCore.Budget.Budget.Retrieve(existingPlan.BudgetId)
            participant = Participant.Retrieve(tmpbudget.ParticipantId)
        End If

        totalColumn = ColumnCount.GetMaxSpendingPlanColumns
        Dim book1 As IWorkbook = excelEngine1.Excel.Workbooks.Open(template)

        ' Code lists are added before the categories are written, because dropdowns are attached
        ' only to names that already exist.
        If showServiceAndItemCodes Then
            AddServiceAndItemCodes(book1)
        End If

        Dim sheet1 As IWorksheet = book1.Worksheets(0)

        'First write the categories out and get their row endings
        Dim categoryList As List(Of LuAdminBudgetCategory) = LuAdminBudgetCategory.ListForSpendingPlan()
        Dim header As New SpendingPlanHeader(sheet1, participant, budget, startDate, endDate, version, spendingPlanName, bSetBudgetAsCurrent) 'PRIVERIO-125, added Version
        Dim lastRow As Integer = header.LastHeaderRow
        Dim idx As Integer
        For idx = 0 To categoryList.Count - 1
            ' WriteCategory fills data cells from the saved plan items. Row chaining and
            ' grand-total building are the same as in the blank download.
            lastRow = WriteCategory(sheet1, lastRow, categoryList(idx), existingPlan.SpendingPlanId, startDate, endDate, setDefaultItemDates)
            If idx > 0 Then equalsStr &= "+" 'add the last row for the next subtotal
            equalsStr &= SpendingPlanHeader.GetCellName(lastRow, totalColumn)
        Next
        WriteSummarySection(sheet1, lastRow, equalsStr)
        sheet1.Name = spendingPlanName
        book1.SaveAs(fileToSave)
        book1.Close()
        book1 = Nothing
        excelEngine1.Dispose()
        excelEngine1 = Nothing
        Return fileToSave

    End Function


    ''' <summary>
    ''' Writes one summary row per recorded category subtotal, then a Total Cost cell named
    ''' TotalAmount, an Amount Remaining cell beneath it, and a footnote. UploadSpendingPlan later
    ''' reads TotalAmount to decide whether the workbook holds any data.
    ''' </summary>
    Private Sub WriteSummarySection(sheet1 As IWorksheet, currentRow As Integer, totalCostFormula As String)

        ' Three rows below the last category are skipped before the summary title.
        currentRow = currentRow + 3
        sheet1.Range(currentRow, 1).Value = "Summary of Spending Plan"
        SpendingPlanHeader.SetHeaderStyle(sheet1.Range(currentRow, 1))

        currentRow = currentRow + 1
        Dim formula As String
        Dim name As String

        ' Rows follow summaryList, so they appear in the order categories were first written. Each
        ' row reuses the subtotal formula text recorded for its category, so it computes the same
        ' sum.
        For Each name In summaryList
            formula = CType(summaryTable(name), String)
            sheet1.Range(currentRow, 1).Value = name
            sheet1.Range(currentRow, totalColumn).Formula = formula
            ' The category name spans every column up to the one before totalColumn, and the
            ' amount sits alone in totalColumn.
            sheet1.Range(currentRow, 1, currentRow, totalColumn - 1).Merge()
            sheet1.Range(currentRow, 1, currentRow, totalColumn).BorderAround(ExcelLineStyle.Medium, Color.Black)
            sheet1.Range(currentRow, 7, currentRow, totalColumn).BorderAround(ExcelLineStyle.Medium, Color.Black)
            sheet1.Range(currentRow, totalColumn).CellStyle.Font.Bold = True
            sheet1.Range(currentRow, totalColumn).CellStyle.NumberFormat = "$0.00"
            sheet1.Range(currentRow, totalColumn).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
            sheet1.Range(currentRow, totalColumn).BorderAround(ExcelLineStyle.Medium, Color.Black)
            currentRow = currentRow + 1
        Next
        sheet1.Range(currentRow, totalColumn - 1).Value = "Total Cost:"
        sheet1.Range(currentRow, totalColumn - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
        sheet1.Range(currentRow, totalColumn - 1).CellStyle.Font.Bold = True

        ' The grand total adds the totalColumn cell of each row the category writers returned.
        sheet1.Range(currentRow, totalColumn).Formula = totalCostFormula
        sheet1.Range(currentRow, totalColumn).CellStyle.NumberFormat = "$0.00"
        ' UploadSpendingPlan locates the total through this name, so the name must stay on this
        ' cell.
        sheet1.Names.Add("TotalAmount", sheet1.Range(currentRow, totalColumn))
        sheet1.Range(currentRow, totalColumn).BorderAround(ExcelLineStyle.Medium, Color.Black)

        sheet1.Range(currentRow + 1, totalColumn - 1).Value = "Amount Remaining*:"
        sheet1.Range(currentRow + 1, totalColumn - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
        sheet1.Range(currentRow + 1, totalColumn - 1).CellStyle.Font.Bold = True
        ' Amount Remaining subtracts the total from the fixed cell at row 6, column 8, which the
        ' footnote below calls the Budget Amount.
        sheet1.Range(currentRow + 1, totalColumn).Formula = "=" & SpendingPlanHeader.GetCellName(6, 8) & "-" & SpendingPlanHeader.GetCellName(currentRow, totalColumn)
        sheet1.Range(currentRow + 1, totalColumn).CellStyle.NumberFormat = "$0.00"
        sheet1.Range(currentRow + 1, totalColumn).BorderAround(ExcelLineStyle.Medium, Color.Black)

        currentRow = currentRow + 2
        sheet1.Range(currentRow, 1).Value = "* Budget Amount - Total Monthly Costs = Amount Remaining"
        sheet1.Range(currentRow, 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignLeft
        sheet1.Range(currentRow, 1).CellStyle.Font.Bold = True

    End Sub


    ''' <summary>
    ''' Writes one category of an empty plan below currentRow and returns the last row used. A
    ''' category with lines gets a title, a row of column headings, and NumberOfLines data rows
    ''' holding formulas or unlocked entry cells, followed by a total row. A category without lines
    ''' gets a single editable amount in totalColumn. Both kinds record a subtotal for the summary.
    ''' </summary>
    Private Function WriteBlankCategory(sheet1 As IWorksheet, currentRow As Integer, category As LuAdminBudgetCategory, spendingPlanStartDate As Date, spendingPlanEndDate As Date)

        Dim bRow As Integer
        Dim eRow As Integer
        Dim r As IRange
        Dim col As Integer

        ' Start and end date columns are prefilled with the plan dates when their named ranges are
        ' added at the end.
        Dim namesList As New NamedRangeHolder
        namesList.AddDefaultValue("Start Date", spendingPlanStartDate.ToShortDateString)
        namesList.AddDefaultValue("End Date", spendingPlanEndDate.ToShortDateString)

        col = 1
        Dim dataRow As Integer

        If category.NumberOfLines > 0 Then

            ' For an incoming row R, the title goes at R+2, headings at R+3, and data rows run
            ' from R+4 to R+3+NumberOfLines. bRow is the heading row and eRow is the last data
            ' row.
            currentRow = currentRow + 2
            bRow = currentRow + 1
            sheet1.Range(currentRow, 1).Value = category.DisplayName
            SpendingPlanHeader.SetHeaderStyle(sheet1.Range(currentRow, 1))
            currentRow = currentRow + 1
            eRow = currentRow + category.NumberOfLines
            Dim spendingPlanCategoryHeader As List(Of LuAdminBudgetCategoryHeader) = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, True)
            For catHeaderIdx As Integer = 0 To spendingPlanCategoryHeader.Count - 1
                ' The last heading is moved to totalColumn regardless of the spans before it, so
                ' the line total always lands in that column. For example, spans 1, 2 and 1 with
                ' totalColumn 8 use column 1, columns 2 to 3, and column 8.
                If catHeaderIdx = spendingPlanCategoryHeader.Count - 1 Then
                    col = totalColumn
                End If
                r = sheet1.Range(currentRow, col)
                r.Value = spendingPlanCategoryHeader(catHeaderIdx).DisplayName
                ' Lets the holder note this heading's column. The entries it keeps become named
                ' ranges once all columns are placed.
                namesList.CheckNamedRange(spendingPlanCategoryHeader(catHeaderIdx).DisplayName, col)
                If spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan > 1 Then
                    sheet1.Range(currentRow, col, currentRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1).Merge()
                    SpendingPlanHeader.SetCategoryHeaderStyle(sheet1.Range(currentRow, col, currentRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1))
                Else
                    SpendingPlanHeader.SetCategoryHeaderStyle(r)
                End If
                sheet1.Rows(currentRow - 1).RowHeight = 40

                ' Each data row in this heading's column gets a border, merged across the span
                ' when the heading is wider than one column.
                For dataRow = currentRow + 1 To eRow
                    If spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan > 1 Then
                        sheet1.Range(dataRow, col, dataRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1).Merge()
                        sheet1.Range(dataRow, col, dataRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1).BorderAround(ExcelLineStyle.Medium, Color.Black)
                    Else
                        sheet1.Range(dataRow, col).BorderAround(ExcelLineStyle.Medium, Color.Black)
                    End If
                    ' Formula headings get one formula per row from SpendingPlanHeader.GetFormula,
                    ' which resolves names already on the sheet. The first heading never gets a
                    ' formula here. Any failure is rethrown with the heading name so the faulty
                    ' column setup can be identified.
                    If spendingPlanCategoryHeader(catHeaderIdx).IsInFormula And catHeaderIdx > 0 Then
                        Try
                            sheet1.Range(dataRow, col).Formula = SpendingPlanHeader.GetFormula(spendingPlanCategoryHeader, catHeaderIdx, dataRow, sheet1.Names)
                        Catch ex As Exception
                            Throw New Exception("Mismatch found when creating the spending plan formula for " & spendingPlanCategoryHeader(catHeaderIdx).DisplayName & ".  Please ask your administrator to validate the spreadsheet setup.")
                        End Try
                    Else
                        ' Entry cells are unlocked and white, so they remain editable input cells
                        ' when the sheet is protected.
                        sheet1.Range(dataRow, col).CellStyle.Locked = False
                        sheet1.Range(dataRow, col).CellStyle.Color = Color.White
                    End If
                    ' ItemFormat picks the number format. Any other value leaves the cell's format
                    ' as it was in the template.
                    Select Case spendingPlanCategoryHeader(catHeaderIdx).ItemFormat
                        Case "currency"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "$0.00"
                        Case "decimal"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "0.00"
                        Case "integer"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "0"
                        Case "date"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "mm/dd/yyyy"
                        Case Else
                    End Select
                Next

                col = col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan
            Next
            ' After the loop, col is one past the last heading; for example, 9 when the last
            ' heading spans one column at 8. The label then goes in col-2, and the sum of column
            ' col-1 from bRow to eRow goes in col-1. When col is 2 or less, no total row is
            ' written.
            If col > 2 Then
                currentRow = currentRow + category.NumberOfLines + 1
                sheet1.Range(currentRow, col - 2).Value = "Total " & category.DisplayName & ":"
                sheet1.Range(currentRow, col - 2).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, col - 2).CellStyle.Font.Bold = True

                sheet1.Range(currentRow, col - 1).BorderAround(ExcelLineStyle.Medium, Color.Black)
                ' bRow is the heading row, whose text SUM ignores, so the sum covers only the data
                ' rows.
                sheet1.Range(currentRow, col - 1).Formula = String.Format("=SUM({0}:{1})", SpendingPlanHeader.GetCellName(bRow, col - 1), SpendingPlanHeader.GetCellName(eRow, col - 1))
                sheet1.Range(currentRow, col - 1).CellStyle.NumberFormat = "$0.00"
                ' Only the first category with a given display name records a subtotal. A later
                ' category with the same name is left out of the summary rows, although its
                ' returned row still joins the grand total.
                If Not summaryTable.ContainsKey(category.DisplayName) Then
                    'add to subtotals
                    summaryTable.Add(category.DisplayName, sheet1.Range(currentRow, col - 1).Formula)
                    summaryList.Add(category.DisplayName)
                End If

            End If

        Else
            ' A category without lines becomes one input cell in totalColumn, two rows below
            ' currentRow and prefilled with 0. Its subtotal is a plain reference to that cell.
            col = totalColumn
            If col > 2 Then
                currentRow = currentRow + category.NumberOfLines + 2
                sheet1.Range(currentRow, col - 1).Value = category.DisplayName & ":"
                sheet1.Range(currentRow, col - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, col - 1).CellStyle.Font.Bold = True
                sheet1.Range(currentRow, col).BorderAround(ExcelLineStyle.Medium, Color.Black)
                sheet1.Range(currentRow, col).CellStyle.Locked = False
                sheet1.Range(currentRow, col).CellStyle.Color = Color.White
                sheet1.Range(currentRow, col).CellStyle.NumberFormat = "$0.00"
                sheet1.Range(currentRow, col).Value = "0"
                If Not summaryTable.ContainsKey(category.DisplayName) Then
                    'add to subtotal table
                    summaryTable.Add(category.DisplayName, String.Format("={0}", SpendingPlanHeader.GetCellName(currentRow, col)))
                    summaryList.Add(category.DisplayName)
                End If
            End If
        End If

        ' Each noted column gets a named range over the data rows from bRow+1 to eRow.
        For idx As Integer = 0 To namesList.Count - 1
            AddNamedRange(sheet1, namesList.Item(idx), bRow + 1, eRow)
        Next
        ' Normally this is the total row, or the single amount row for a category without lines.
        ' The caller reads totalColumn of this row for the grand total.
        Return currentRow

    End Function

    ''' <summary>
    ''' Names one column of data rows with the holder's base name plus the lowest unused number. It
    ''' fills the range with the holder's default value, if any, and attaches validation chosen by
    ''' the base name. For example, if the name with suffix 0 already exists from an earlier
    ''' category, this range gets suffix 1.
    ''' </summary>
    Private Sub AddNamedRange(sht As IWorksheet, rangeHolder As NamedRangeHolder.RangeValue, beginrow As Integer, endrow As Integer)
        Dim i As Integer = 0
        Dim baseName As String = rangeHolder.RangeName
        Dim col As Integer = rangeHolder.ColumnNumber
        While (Not sht.Names(baseName & i) Is Nothing)
            i += 1
        End While
        Dim r As IRange = sht.Range(beginrow, col, endrow, col)

        ' A non-empty default is written to every cell of the range, replacing whatever the caller
        ' wrote there before.
        If Not String.IsNullOrEmpty(rangeHolder.DefaultValue) Then
            r.Value = rangeHolder.DefaultValue
        End If

        sht.Names.Add(baseName & i, r)

        ' Validation is chosen from the base name without its number.
        SetDropDownValidation(baseName, r)

    End Sub
    ''' <summary>
    ''' Attaches a list dropdown to service or item code columns when the matching list name exists.
    ''' Start and end date columns get a between-dates rule bounded by the sheet's plan start and
    ''' end dates. Names that start with none of the four checked prefixes get no validation.
    ''' </summary>
    Private Sub SetDropDownValidation(rangename As String, range As IRange)

        'Create the DataValidation for dropdown box.
        Dim validate As IDataValidation
        ' The code-list names exist only after AddServiceAndItemCodes has run, so without them
        ' code columns stay free text.
        If rangename.StartsWith("ServiceCode") And Not range.Worksheet.Names("ServiceCodeList") Is Nothing Then
            validate = range.DataValidation
            validate.PromptBoxTitle = "Select Service Code"
            validate.ShowPromptBox = True
            validate.PromptBoxText = "Service Code"
            validate.CompareOperator = ExcelDataValidationComparisonOperator.Between
            ' The list is read from the hidden named copy on the first sheet, not from the code
            ' sheets.
            validate.IsListInFormula = True
            validate.DataRange = range.Worksheet.Names("ServiceCodeList").RefersToRange
            validate.AllowType = ExcelDataType.User
            validate.IsPromptBoxVisible = True
            validate.IsSuppressDropDownArrow = False
            validate.IsEmptyCellAllowed = True
            validate.ErrorBoxText = "Please select a code that is in the list."
            validate.ErrorBoxTitle = "Invalid Service Code"
            validate.ShowErrorBox = True
            validate.ShowPromptBox = True

        ElseIf rangename.StartsWith("ItemCode") And Not range.Worksheet.Names("ItemCodeList") Is Nothing Then
            validate = range.DataValidation
            validate.PromptBoxTitle = "Item Code"
            validate.ShowPromptBox = True
            validate.PromptBoxText = "Select Item Code"
            validate.CompareOperator = ExcelDataValidationComparisonOperator.Between
            validate.IsListInFormula = True
            validate.DataRange = range.Worksheet.Names("ItemCodeList").RefersToRange
            validate.AllowType = ExcelDataType.User
            validate.IsPromptBoxVisible = True
            validate.IsSuppressDropDownArrow = False
            validate.IsEmptyCellAllowed = True
            validate.ErrorBoxText = "Please select a code that is in the list."
            validate.ErrorBoxTitle = "Invalid Item Code"
            validate.ShowErrorBox = True
            validate.ShowPromptBox = True

        ElseIf rangename.StartsWith("StartDate") Then
            validate = range.DataValidation
            validate.AllowType = ExcelDataType.Date
            validate.PromptBoxTitle = "Enter Item Start Date"
            validate.ShowPromptBox = True
            validate.PromptBoxText = "Start Date"
            validate.CompareOperator = ExcelDataValidationComparisonOperator.Between
            ' These date branches read SpendingPlanStartDate and SpendingPlanEndDate without
            ' checking that they exist, so both names must already be on the sheet when date
            ' ranges are added.
            validate.FirstDateTime = Convert.ToDateTime(range.Worksheet.Names("SpendingPlanStartDate").RefersToRange.Value)
            validate.SecondDateTime = Convert.ToDateTime(range.Worksheet.Names("SpendingPlanEndDate").RefersToRange.Value)
            validate.IsPromptBoxVisible = True
            ' The error text shows the allowed range, built from the same two dates.
            validate.ErrorBoxText = "Please enter a valid date within the spending plan date range of " & validate.FirstDateTime.ToShortDateString() & " - " & validate.SecondDateTime.ToShortDateString()
            validate.ErrorBoxTitle = "Invalid Item Start Date"
            validate.ShowErrorBox = True
            validate.ShowPromptBox = True

        ElseIf rangename.StartsWith("EndDate") Then
            validate = range.DataValidation
            validate.AllowType = ExcelDataType.Date
            validate.PromptBoxTitle = "Enter Item End Date"
            validate.ShowPromptBox = True
            validate.PromptBoxText = "End Date"
            validate.CompareOperator = ExcelDataValidationComparisonOperator.Between
            validate.FirstDateTime = Convert.ToDateTime(range.Worksheet.Names("SpendingPlanStartDate").RefersToRange.Value)
            validate.SecondDateTime = Convert.ToDateTime(range.Worksheet.Names("SpendingPlanEndDate").RefersToRange.Value)
            validate.IsPromptBoxVisible = True
            validate.ErrorBoxText = "Please enter a valid date within the spending plan date range of " & validate.FirstDateTime.ToShortDateString() & " - " & validate.SecondDateTime.ToShortDateString()
            validate.ErrorBoxTitle = "Invalid Item End Date"
            validate.ShowErrorBox = True
            validate.ShowPromptBox = True
        End If

    End Sub

    ''' <summary>
    ''' Writes one category of a saved plan in the blank layout, filling entry cells with the plan's
    ''' stored item values in row order, and returns the last row used. Date columns get the plan
    ''' dates as defaults only when setDefaultDates is set.
    ''' </summary>
    Private Function WriteCategory(sheet1 As IWorksheet, currentRow As Integer, category As LuAdminBudgetCategory, spendingPlanID As Integer, spendingPlanStartDate As Date, spendingPlanEndDate As Date, setDefaultDates As Boolean)

        Dim bRow As Integer
        Dim eRow As Integer
        Dim r As IRange
        Dim col As Integer
        Dim spendingPlanItems As New List(Of SpendingPlanItem)

        ' bRow is taken from the incoming row before any offset. With an incoming row R, bRow is
        ' R+1 and the data rows begin at bRow+3.
        bRow = currentRow + 1
        col = 0

        Dim namesList As New NamedRangeHolder
        If setDefaultDates Then
            namesList.AddDefaultValue("Start Date", spendingPlanStartDate.ToShortDateString)
            namesList.AddDefaultValue("End Date", spendingPlanEndDate.ToShortDateString)
        End If

        currentRow = currentRow + 2
        col = 1
        Dim rowIdx As Integer
        Dim dataRow As Integer
        If category.NumberOfLines > 0 Then
            sheet1.Range(currentRow, 1).Value = category.DisplayName
            SpendingPlanHeader.SetHeaderStyle(sheet1.Range(currentRow, 1))
            currentRow = currentRow + 1
            eRow = currentRow + category.NumberOfLines
            Dim spendingPlanCategoryHeader As List(Of LuAdminBudgetCategoryHeader) = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, True)
            For catHeaderIdx As Integer = 0 To spendingPlanCategoryHeader.Count - 1
                ' As in the blank writer, the last heading jumps to totalColumn.
                If catHeaderIdx = spendingPlanCategoryHeader.Count - 1 Then
                    col = totalColumn
                End If
                ' Items are fetched separately for each heading. The n-th item fills the n-th data
                ' row, so items beyond NumberOfLines are not written and missing items leave cells
                ' empty.
                spendingPlanItems = SpendingPlanItem.ListByCategoryHeader(spendingPlanID, spendingPlanCategoryHeader(catHeaderIdx).BudgetCategoryHeaderId)
                namesList.CheckNamedRange(spendingPlanCategoryHeader(catHeaderIdx).DisplayName, col)
                r = sheet1.Range(currentRow, col)
                r.Value = spendingPlanCategoryHeader(catHeaderIdx).DisplayName
                If spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan > 1 Then
                    sheet1.Range(currentRow, col, currentRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1).Merge()
                    SpendingPlanHeader.SetCategoryHeaderStyle(sheet1.Range(currentRow, col, currentRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1))
                Else
                    SpendingPlanHeader.SetCategoryHeaderStyle(r)
                End If
                sheet1.Rows(currentRow - 1).RowHeight = 40
                rowIdx = 0
                For dataRow = currentRow + 1 To eRow
                    If spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan > 1 Then
                        sheet1.Range(dataRow, col, dataRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1).Merge()
                        sheet1.Range(dataRow, col, dataRow, col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan - 1).BorderAround(ExcelLineStyle.Medium, Color.Black)
                    Else
                        sheet1.Range(dataRow, col).BorderAround(ExcelLineStyle.Medium, Color.Black)
                    End If
                    ' Unlike the blank writer, the first heading can also receive a formula here
                    ' when it is marked as a formula column.
                    If Not spendingPlanCategoryHeader(catHeaderIdx).IsInFormula Then
                        sheet1.Range(dataRow, col).CellStyle.Locked = False
                        sheet1.Range(dataRow, col).CellStyle.Color = Color.White
                        If spendingPlanItems.Count > rowIdx Then
                            sheet1.Range(dataRow, col).Value = spendingPlanItems(rowIdx).ItemValue
                        End If
                    Else
                        Try
                            sheet1.Range(dataRow, col).Formula = SpendingPlanHeader.GetFormula(spendingPlanCategoryHeader, catHeaderIdx, dataRow, sheet1.Names)
                        Catch e As Exception
                            Throw New Exception("Mismatch found when creating the spending plan formula for " & spendingPlanCategoryHeader(catHeaderIdx).DisplayName & ".  Please ask your administrator to validate the spreadsheet setup.")
                        End Try
                    End If

                    rowIdx += 1
                    Select Case spendingPlanCategoryHeader(catHeaderIdx).ItemFormat
                        Case "currency"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "$0.00"
                        Case "decimal"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "0.00"
                        Case "integer"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "0"
                        Case "date"
                            sheet1.Range(dataRow, col).CellStyle.NumberFormat = "mm/dd/yyyy"
                        Case Else
                    End Select
                Next
                col = col + spendingPlanCategoryHeader(catHeaderIdx).ColumnSpan
            Next
            ' The label and sum go directly in totalColumn-1 and totalColumn. The sum still reads
            ' column col-1, the one just before col's value after the loop. A failed sum
            ' assignment is ignored, and the row is still recorded below.
            If col > 2 Then
                currentRow = currentRow + category.NumberOfLines + 1
                sheet1.Range(currentRow, totalColumn - 1).Value = "Total " & category.DisplayName & ":"
                sheet1.Range(currentRow, totalColumn - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, totalColumn - 1).CellStyle.Font.Bold = True
                sheet1.Range(currentRow, totalColumn).BorderAround(ExcelLineStyle.Medium, Color.Black)
                Try
                    sheet1.Range(currentRow, totalColumn).Formula = String.Format("=SUM({0}:{1})", SpendingPlanHeader.GetCellName(bRow, col - 1), SpendingPlanHeader.GetCellName(eRow, col - 1))
                Catch ex As Exception

                End Try
                sheet1.Range(currentRow, totalColumn).CellStyle.NumberFormat = "$0.00"
                If Not summaryTable.ContainsKey(category.DisplayName) Then
                    'add to subtotals
                    summaryTable.Add(category.DisplayName, sheet1.Range(currentRow, totalColumn).Formula)
                    summaryList.Add(category.DisplayName)
                End If

            End If
        Else
            col = totalColumn
            If col > 2 Then
                ' For a category without lines, items are fetched for every heading, but only the
                ' list from the last heading is kept to supply the amount.
                Dim spendingPlanCategoryHeader As List(Of LuAdminBudgetCategoryHeader) = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, True)
                For catHeaderIdx As Integer = 0 To spendingPlanCategoryHeader.Count - 1
                    spendingPlanItems = SpendingPlanItem.ListByCategoryHeader(spendingPlanID, spendingPlanCategoryHeader(catHeaderIdx).BudgetCategoryHeaderId)
                Next
                ' The amount row is currentRow as already advanced by two above, matching the
                ' blank writer's position.
                sheet1.Range(currentRow, col - 1).Value = category.DisplayName & ":"
                sheet1.Range(currentRow, col - 1).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, col - 1).CellStyle.Font.Bold = True
                sheet1.Range(currentRow, col).BorderAround(ExcelLineStyle.Medium, Color.Black)
                sheet1.Range(currentRow, col).CellStyle.HorizontalAlignment = ExcelHAlign.HAlignRight
                sheet1.Range(currentRow, col).CellStyle.Locked = False
                sheet1.Range(currentRow, col).CellStyle.Color = Color.White
                sheet1.Range(currentRow, col).CellStyle.PatternColorIndex = ExcelKnownColors.White
                sheet1.Range(currentRow, col).CellStyle.NumberFormat = "$0.00"
                ' The first stored item gives the amount; when there are no items, 0 is written.
                If spendingPlanItems.Count > 0 Then
                    sheet1.Range(currentRow, col).Value = spendingPlanItems(0).ItemValue
                Else
                    sheet1.Range(currentRow, col).Value = "0"
                End If
                If Not summaryTable.ContainsKey(category.DisplayName) Then
                    'add to subtotals
                    summaryTable.Add(category.DisplayName, String.Format("={0}", SpendingPlanHeader.GetCellName(currentRow, col)))
                    summaryList.Add(category.DisplayName)
                End If
            End If
        End If

        For idx As Integer = 0 To namesList.Count - 1
            ' Date defaults and validation cover the rows from the first data row, bRow+3, to
            ' eRow.
            AddNamedRange(sheet1, namesList.Item(idx), bRow + 3, eRow)
        Next

        Return currentRow

    End Function

    ''' <summary>
    ''' Reads one category from an uploaded sheet and saves a SpendingPlanItem for each non-empty
    ''' cell. It returns the last data row, or 0 when a service or item code is not in the lookup
    ''' lists. The offsets assume currentRow is one row above where the writer started, so each
    ''' returned row is one less than the writer's and the next call lines up again.
    ''' </summary>
    Private Function ReadCategory(sheet1 As IWorksheet, currentRow As Integer, category As LuAdminBudgetCategory, spendingPlanID As Integer, bItemServiceCodeDropdowns As Boolean)

        Dim col As Integer = 1
        Dim r As IRange
        Dim eRow As Integer
        Dim category_ending_column As Integer = totalColumn
        Dim spendingPlanCategoryHeaders As List(Of LuAdminBudgetCategoryHeader)
        Dim catHeaderIdx As Integer
        Dim itemCode As LuItemCode
        Dim itemcodes As List(Of LuItemCode)
        Dim servicecode As LuServiceCode
        Dim servicecodes As List(Of LuServiceCode)
        Dim headingname As String

        ' Worked example with a writer start of 10, so currentRow is 9. A category without lines
        ' reads only row 12 in totalColumn and returns 11. A category with 3 lines reads rows 14
        ' to 16 and returns 16, one less than the writer's total row of 17.
        If category.NumberOfLines = 0 Then
            col = category_ending_column
            currentRow = currentRow + 3
            eRow = currentRow + category.NumberOfLines
        Else
            col = 1
            currentRow = currentRow + 5
            eRow = currentRow + category.NumberOfLines - 1
        End If

        spendingPlanCategoryHeaders = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, True)
        ' Codes are checked against the lookup tables only when the sheet was built without
        ' dropdowns. With dropdowns the lists are not loaded and every code is accepted.
        If bItemServiceCodeDropdowns = False Then
            itemcodes = LuItemCode.ListAll
            servicecodes = LuServiceCode.ListAll
        Else
            servicecodes = Nothing
            itemcodes = Nothing
        End If
        For catHeaderIdx = 0 To spendingPlanCategoryHeaders.Count - 1

            r = sheet1.Range(currentRow, col)
            ' The last heading is read from totalColumn, matching the writers.
            If catHeaderIdx = spendingPlanCategoryHeaders.Count - 1 Then
                col = category_ending_column
            End If
            ' The heading text comes from the row above the data. It decides whether this column
            ' is checked as service codes or item codes.
            headingname = sheet1.Range(currentRow - 1, col).Value
            For row As Integer = currentRow To eRow

                Dim item_is_onlist As Boolean = True
                ' Empty cells produce no item.
                If sheet1.Range(row, col).Value <> Nothing Then

                    Dim sp As SpendingPlanItem = SpendingPlanItem.GetNew()
                    sp.SpendingPlanId = spendingPlanID
                    sp.BudgetCategoryHeaderId = spendingPlanCategoryHeaders(catHeaderIdx).BudgetCategoryHeaderId
                    Dim sNumberFormat As String = sheet1.Range(row, col).CellStyle.NumberFormat
                    ' The number format read back decides how the display text is stored. A
                    ' currency cell is recognised only when its format reads back with the dollar
                    ' sign in quotes.
                    If sNumberFormat = """$""0.00" Then
                        Dim df As Single
                        df = CType(sheet1.Range(row, col).DisplayText, Single)
                        ' Only a positive currency amount in the ending column marks the plan as
                        ' having data.
                        If df > 0 And col = category_ending_column Then
                            isDataFlag = True
                        End If
                        ' Currency is stored as formatted text: for example, 1234.5 becomes
                        ' $1,234.50 and -3 becomes -$3.00.
                        sp.ItemValue = df.ToString("$#,##0.00;-$#,##0.00")
                    ElseIf sNumberFormat = "0.00" Then
                        sp.ItemValue = sheet1.Range(row, col).DisplayText
                    ElseIf sNumberFormat = "0" Then
                        sp.ItemValue = sheet1.Range(row, col).DisplayText
                    ElseIf sNumberFormat = "mm/dd/yyyy" Then
                        sp.ItemValue = String.Format("{0:d}", sheet1.Range(row, col).DisplayText)
                    Else
                        sp.ItemValue = sheet1.Range(row, col).DisplayText
                    End If

                    ' The sheet row number is kept as the item number.
                    sp.BudgetItemNumber = row
                    If bItemServiceCodeDropdowns = False Then
                        If headingname = "Service Code" Then
                            item_is_onlist = False
                            For Each servicecode In servicecodes
                                ' The code must equal the lookup's code exactly as stored in
                                ' ItemValue. The whole list is scanned even after a match.
                                If servicecode.ServiceCode = sp.ItemValue Then
                                    item_is_onlist = True
                                End If
                            Next
                        End If
                        If headingname = "Item Code" Then
                            item_is_onlist = False
                            For Each itemCode In itemcodes
                                If itemCode.ItemCode = sp.ItemValue Then
                                    item_is_onlist = True
                                End If
                            Next
                        End If
                    End If
                    ' A rejected code stops the read at once. Items already saved for this plan
                    ' remain until the caller removes the partial plan.
                    If item_is_onlist = False Then
                        Return 0
                    End If
                    ' Each item is saved as soon as it is read.
                    sp.Persist()
                End If
            Next
            col = col + spendingPlanCategoryHeaders(catHeaderIdx).ColumnSpan
        Next
        ' Both branches step back one row from the current position.
        If category.NumberOfLines = 0 Then
            currentRow = currentRow + category.NumberOfLines - 1
        Else
            currentRow = currentRow + category.NumberOfLines - 1
        End If
        Return currentRow

    End Function

    ''' <summary>
    ''' Reads an uploaded workbook into a new spending plan for the given participant and returns a
    ''' message. The message starts with Confirm: when dates need the user's approval, or Error: for
    ''' date errors; otherwise it is a plain success or failure text. Participant mismatches,
    ''' invalid header dates and bad budget fields are thrown as exceptions instead. The plan passed
    ''' in is filled and handed back through returnSpendingPlan.
    ''' </summary>
    Public Function UploadSpendingPlan(spendingPlanFilename As String, inputParticipantId As Integer, logonId As String, ByRef returnSpendingPlan As Priverio.DataCore.Budget.SpendingPlan, bAlreadyConfirmed As Boolean, bItemServiceDropdowns As Boolean) As String

        Dim msg As String = ""
        Dim excelEngine1 As New ExcelEngine
        Dim book1 As IWorkbook
        Dim equalsStr As String = "="
        Dim lastRow As Integer
        Dim budget As Priverio.DataCore.Budget.Budget
        Dim idx As Integer
        Dim budgetIdFromSpendingPlan As Integer
        Dim check_dates_valid As Priverio.DataCore.Budget.SpendingPlan.DateValidationType
        Dim participantIDFromSpendingPlan As Integer
        Dim participant As Participant
        Dim currentParticipant As Participant
        Dim categoryList As List(Of LuAdminBudgetCategory)
        Dim sPlan As Priverio.DataCore.Budget.SpendingPlan
        Dim sheet1 As IWorksheet
        Dim sph As SpendingPlanHeader
        Dim budgetNote As String = ""
        Dim bIsBudgetChanged As Boolean = False
        Dim bSuccess As Boolean
        Dim bWasBudgetCreated As Boolean
        Dim budgetdatemodified_before_create As Date
        Dim budgetdatemodified_after_create As Date

        ' Both values are reset here because ReadCategory uses them as shared instance state.
        isDataFlag = False
        totalColumn = ColumnCount.GetMaxSpendingPlanColumns

        If spendingPlanFilename.ToLower().EndsWith(".xlsx") Then
            excelEngine1.Excel.DefaultVersion = ExcelVersion.Excel2007
        Else
            excelEngine1.Excel.DefaultVersion = ExcelVersion.Excel97to2003
        End If

        book1 = excelEngine1.Excel.Workbooks.Open(spendingPlanFilename)
        Try
            sheet1 = book1.Worksheets(0)
            ' Building the header from a sheet reads its values back. Invalid plan dates stop the
            ' upload with the header's own message.
            sph = New SpendingPlanHeader(sheet1)
            If Not sph.DatesValid() Then Throw New Exception(sph.DatesErrorMessage)
            budgetIdFromSpendingPlan = sph.BudgetId 'Should be non zero.
            participantIDFromSpendingPlan = sph.ParticipantId
            participant = Participant.Retrieve(participantIDFromSpendingPlan)
            ' A workbook made for a different participant is refused, and the message names both
            ' participants.
            If participantIDFromSpendingPlan <> inputParticipantId Then
                currentParticipant = Participant.Retrieve(inputParticipantId)

                msg = "The Spending plan spreadsheet file is for a participant named " & participant.FullName() & ".  You are currently working with " & currentParticipant.FullName() & ".  Upload has been canceled."
                Throw New Exception(msg)
            End If
            ' A budget id of 0 means the sheet has no stored budget, so an unsaved budget is built
            ' from the header fields. It is saved only after the date checks pass.
            If budgetIdFromSpendingPlan = 0 Then
                budget = InsertBudget(sph, logonId)
                budgetNote = String.Format(".  PLEASE NOTE: Budget Amount of {0} will be associated with all spending plan versions.", sph.BudgetAmount.ToString)
            Else
                budget = Priverio.DataCore.Budget.Budget.Retrieve(budgetIdFromSpendingPlan)
                If budget.ParticipantId <> inputParticipantId Then
                    msg = "The budget in the Spending plan spreadsheet file does not belong to " & participant.FullName() & ".  Upload has been canceled."
                    Throw New Exception(msg)
                End If
                ' The new amount is saved only once the plan has been read, so it stays as it was when
                ' the upload returns for confirmation or with an error.
                If sph.BudgetAmount <> budget.BudgetAmount And sph.IsBudgetEditable Then
                    bIsBudgetChanged = True
                    budgetNote = String.Format(".  PLEASE NOTE: Budget Amount will be modified from {0} to {1} for all spending plan versions.", budget.BudgetAmount.ToString, sph.BudgetAmount.ToString)
                    budget.BudgetAmount = sph.BudgetAmount
                End If
            End If
            ' TotalAmount is the name WriteSummarySection placed on the grand total. Non-numeric
            ' text there ends the upload before anything is saved.
            Dim totalAmountText = sheet1.Names("TotalAmount").RefersToRange.DisplayText
            If Not IsNumeric(totalAmountText) Then
                Return "This report does not have any data."
            End If
            ' The caller's plan object is filled in place with a fixed status id, the current
            ' time, the user as creator and modifier, and the header's plan dates.
            sPlan = returnSpendingPlan
            sPlan.SpendingPlanStatusId = 25001
            sPlan.DateCreated = Date.Now()
            sPlan.DateModified = Date.Now()
            sPlan.CreatedBy = logonId
            sPlan.LastModified = logonId
            sPlan.StartDate = sph.SpendingPlanStartDate
            sPlan.EndDate = sph.SpendingPlanEndDate

            ' The value left in idx becomes the plan's version. idx is then reused below as the
            ' category loop counter.
            check_dates_valid = sPlan.CheckDatesValid(participantIDFromSpendingPlan, msg, idx)
            sPlan.Version = idx
            returnSpendingPlan = sPlan

            ' Valid and Invalid both go on to saving. Confirmation is requested only when it has
            ' not already been given, with any budget-change note appended. Error and warning
            ' results stop the upload.
            Select Case check_dates_valid
                Case Priverio.DataCore.Budget.SpendingPlan.DateValidationType.Valid
                Case Priverio.DataCore.Budget.SpendingPlan.DateValidationType.Invalid
                Case Priverio.DataCore.Budget.SpendingPlan.DateValidationType.NeedsUserConfirmation
                    If Not bAlreadyConfirmed Then
                        If bIsBudgetChanged Then
                            msg = msg & "  " & budgetNote
                        End If
                        Return "Confirm: " & msg
                    End If
                Case Priverio.DataCore.Budget.SpendingPlan.DateValidationType.ErrorMessage
                    Return "Error: " & msg
                Case Priverio.DataCore.Budget.SpendingPlan.DateValidationType.Warning
                    Return "Error: " & msg
            End Select

            ' Reading starts one row above the writer's start row, which matches the offsets in
            ' ReadCategory.
            lastRow = sph.LastHeaderRow - 1

            ' A new budget counts as created only when Persist(True) leaves its DateModified
            ' unchanged. Only such a budget is removed again if the plan is rolled back.
            bWasBudgetCreated = False
            Try
                If budgetIdFromSpendingPlan = 0 Then
                    budgetdatemodified_before_create = budget.DateModified
                    budget.Persist(True)
                    budgetdatemodified_after_create = budget.DateModified
                    If budgetdatemodified_before_create.Equals(budgetdatemodified_after_create) Then
                        bWasBudgetCreated = True
                    End If

                    If Not String.IsNullOrEmpty(budget.ErrorMessage) Then
                        msg = "Error creating budget: " & budget.ErrorMessage
                        Return msg
                    End If
                End If
            Catch ex As Exception
                msg = "Error Creating Budget: " & ex.Message
                Return msg
            End Try

            ' The plan is saved before its items so that ReadCategory can attach each item to the
            ' plan's id.
            sPlan.BudgetId = budget.BudgetId
            sPlan.Persist()

            categoryList = LuAdminBudgetCategory.ListForSpendingPlan()
            For idx = 0 To categoryList.Count - 1
                lastRow = ReadCategory(sheet1, lastRow, categoryList.Item(idx), sPlan.SpendingPlanId, bItemServiceDropdowns)
                ' A result of 0 from ReadCategory means a code was rejected. The plan, its
                ' already-saved items, and any budget created here are removed.
                If lastRow = 0 Then
                    RemovePartialSpendingPlan(sPlan.Id, budget, bWasBudgetCreated)
                    msg = "Invalid Service/Item Code(s)"
                    Return msg
                End If
            Next
            ' When no category had a positive amount in its total column, the upload is rolled
            ' back the same way.
            If Not isDataFlag Then
                RemovePartialSpendingPlan(sPlan.Id, budget, bWasBudgetCreated)
                msg = "There is no data in this Spending Plan"
                Return msg
            Else
                bSuccess = SpendingPlanItem.CleanUpIncompleteItems(sPlan.Id)
                If bIsBudgetChanged Then budget.Persist()
                ' The success message reports whether a budget was also created, based on the
                ' budget id found in the sheet.
                If budgetIdFromSpendingPlan = 0 Then
                    msg = "Successfully created budget and Spending Plan."
                    Return msg
                Else
                    msg = "Successfully created Spending Plan."
                    Return msg
                End If
            End If
        Finally
            ' This runs on every return and on exceptions, so the workbook is always closed and
            ' the engine disposed.
            book1.Close()
            excelEngine1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Validates the header's budget fields and returns a new, unsaved budget for the sheet's
    ''' participant. Any problem, including the list of bad fields, is rethrown with the prefix
    ''' Error inserting Budget.
    ''' </summary>
    Private Function InsertBudget(sph As SpendingPlanHeader, logonId As String) As Priverio.DataCore.Budget.Budget
        Dim budget As New Priverio.DataCore.Budget.Budget
        Dim sb As System.Text.StringBuilder
        Dim budgetErrorFieldDelimiter As String
        Try
            sb = New System.Text.StringBuilder
            budgetErrorFieldDelimiter = ""
            ' Problems are collected into a comma-separated list. For example, a bad start date
            ' and a zero amount give Budget Start Date,Budget Amount.
            If Not IsDate(sph.BudgetEffectiveDate) Then
                sb.Append(budgetErrorFieldDelimiter)
                sb.Append("Budget Start Date")
                budgetErrorFieldDelimiter = ","
            End If
            If Not IsDate(sph.BudgetEndDate) Then
                sb.Append(budgetErrorFieldDelimiter)
                sb.Append("Budget End Date")
                budgetErrorFieldDelimiter = ","
            End If
            ' The amount must be numeric and greater than zero.
            If Not IsNumeric(sph.BudgetAmount) Then
                sb.Append(budgetErrorFieldDelimiter)
                sb.Append("Budget Amount")
                budgetErrorFieldDelimiter = ","
            ElseIf sph.BudgetAmount <= 0 Then
                sb.Append(budgetErrorFieldDelimiter)
                sb.Append("Budget Amount")
                budgetErrorFieldDelimiter = ","
            End If

            If Not String.IsNullOrEmpty(sb.ToString) Then
                Throw New Exception("The Following Fields are incomplete/improperly formatted for the Budget: " & sb.ToString)
            End If

            budget.BudgetPeriodId = LuBudgetPeriod.RetrieveDefaultBudgetPeriodId
            'If spendingplan has budget amount given then use that.
            If sph.BudgetAmount > 0 Then
                ' After the checks above, the amount is always positive at this point, so it is
                ' always copied.
                budget.BudgetAmount = CDbl(sph.BudgetAmount)
            Else
            End If
            budget.EffectiveDate = sph.BudgetEffectiveDate
            budget.ExpirationDate = sph.BudgetEndDate
            budget.DateModified = DateTime.Now()
            budget.LastModified = logonId
            budget.ParticipantId = sph.ParticipantId
            ' Nothing is saved here; UploadSpendingPlan persists the budget after its date checks.
            Return budget
        Catch ex As Exception
            Throw New Exception("Error inserting Budget: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a partly saved plan: first its items, then the plan itself, then the budget when
    ''' isBudgetInserted is set. It returns True whatever the removal calls report.
    ''' </summary>
    Public Function RemovePartialSpendingPlan(spendingPlanId As Integer, Budget As Priverio.DataCore.Budget.Budget, isBudgetInserted As Boolean) As Boolean
        Dim success As Boolean
        success = SpendingPlanItem.RemoveByID(spendingPlanId)
        success = Priverio.DataCore.Budget.SpendingPlan.RemoveByID(spendingPlanId)
        If (isBudgetInserted) Then
            Budget.Remove()
        End If
        Return True
    End Function
End Class
