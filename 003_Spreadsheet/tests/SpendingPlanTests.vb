Imports Priverio.DataCore.Budget
Imports StoredPlan = Priverio.DataCore.Budget.SpendingPlan
Imports Syncfusion.XlsIO
Imports Xunit

''' <summary>
''' Each test downloads a spending plan for participant 1, fills it by row and column, and checks
''' the message and the stored plan, budget and items from UploadSpendingPlan.
''' </summary>
Public Class SpendingPlanTests
    Inherits TestData

    ''' <summary>
    ''' Start to Finish covers 182 days, counting both ends: 31 + 29 (2024 is a leap year) + 31 + 30
    ''' + 31 + 30.
    ''' </summary>
    Private Shared ReadOnly Start As New Date(2024, 1, 1)
    Private Shared ReadOnly Finish As New Date(2024, 6, 30)

    ''' <summary>
    ''' A budgetId of 0 gives a template with no budget. codes adds the Item Codes and Service Codes
    ''' sheets.
    ''' </summary>
    Private Function Blank(Optional ByVal budgetId As Integer = 1, Optional ByVal codes As Boolean = False) As String
        Return New Spreadsheet.SpendingPlan().DownloadBlankTemplate(1, Template("plan.xls"), Start, Finish, budgetId, codes, 1, "Plan 2024")
    End Function

    ''' <summary>Fills one personal care line, one goods line and the taxes, as a user would.</summary>
    Private Function Fill(ByVal file As String, Optional ByVal serviceCode As String = "T1019") As String
        Dim book As IWorkbook = Open(file)
        Dim sheet As IWorksheet = book.Worksheets(0)
        sheet.Range(17, 1).Value = serviceCode
        sheet.Range(17, 4).Value = "12.50"
        sheet.Range(17, 5).Value = "10"
        sheet.Range(24, 1).Value = "G100"
        sheet.Range(24, 6).Value = "40"
        sheet.Range(28, 6).Value = "7.25"
        book.SaveAs(WorkFile("filled.xls"))
        Return WorkFile("filled.xls")
    End Function

    ''' <summary>
    ''' The plan passed in is returned with the message, so a test can read the Id and Version that
    ''' the upload gave it. An unconfirmed plan keeps Id 0.
    ''' </summary>
    Private Shared Function Upload(ByVal file As String, Optional ByVal participantId As Integer = 1, Optional ByVal confirmed As Boolean = False) As (Message As String, Plan As StoredPlan)
        Dim plan As New StoredPlan()
        Dim message As String = New Spreadsheet.SpendingPlan().UploadSpendingPlan(file, participantId, "tester", plan, confirmed, False)
        Return (message, plan)
    End Function

    ''' <summary>
    ''' Returns the item values stored for a plan under one category header id.
    ''' </summary>
    Private Shared Function Items(ByVal planId As Integer, ByVal headerId As Integer) As String()
        Return SpendingPlanItem.ListByCategoryHeader(planId, headerId).Select(Function(i) i.ItemValue).ToArray()
    End Function

    <Fact>
    Public Sub DownloadBlankTemplateWritesHeaderCategoriesAndSummary()
        Dim file As String = Blank(codes:=True)
        Assert.Equal(WorkFile("SpendingPlan(Part(1)).xls"), file)
        Dim book As IWorkbook = Open(file)
        Dim sheet As IWorksheet = book.Worksheets(0)
        Assert.Equal({"Plan 2024", "Item Codes", "Service Codes"}, {book.Worksheets(0).Name, book.Worksheets(1).Name, book.Worksheets(2).Name})
        Dim header As New SpendingPlanHeader(sheet)
        Assert.Equal("Doe, Jane", header.ParticipantName)
        Assert.Equal("(555)444-5555", header.FMSAPhone)
        Assert.Equal("North County Program", header.LocalProgramName)
        Assert.Equal(12000.0F, header.BudgetAmount)
        Assert.Equal(0.0765, header.FMSATaxRate)
        Assert.Equal(1, header.BudgetId)
        Assert.Equal(Finish, header.SpendingPlanEndDate)
        ' DaysInSpendingPlan is the 182 days worked out at Start.
        Assert.Equal("182", sheet.Range("DaysInSpendingPlan").DisplayText)
        Assert.Equal("=D17*E17", sheet.Range(17, 6).Formula)
        Assert.Equal("1/1/2024", sheet.Range("StartDateValues0").Value)
        ' Each category's item code list name refers to that category's own rows on the plan
        ' sheet.
        Assert.Equal("'Plan 2024'!$A$24:$A$25", sheet.Names("ItemCodeValues0").Value)
        Assert.Equal("T1019 - Personal care", sheet.Names("ServiceCodeList").RefersToRange.Worksheet.Range(103, 2).Value)
        ' The plan total adds the category subtotal rows 20, 26 and 28.
        Assert.Equal("=F20+F26+F28", sheet.Range(35, 6).Formula)
        Assert.Equal("$12000.00", sheet.Range(36, 6).DisplayText)
        Assert.False(sheet.Range(17, 4).CellStyle.Locked)
        ' H6 is locked when a budget is given; Unbudgeted shows it unlocked for budgetId 0.
        Assert.True(sheet.Range(6, 8).CellStyle.Locked)
    End Sub

    <Fact>
    Public Sub UploadSpendingPlanSavesTheFilledLinesAsANewPlan()
        Dim result = Upload(Fill(Blank()))
        Assert.Equal("Successfully created Spending Plan.", result.Message)
        Dim stored As StoredPlan = StoredPlan.Retrieve(result.Plan.Id)
        Assert.Equal(1, stored.BudgetId)
        Assert.Equal(1, stored.Version)
        Assert.Equal(Finish, stored.EndDate)
        Assert.Equal({"T1019"}, Items(stored.Id, 11))
        ' The stored amount is the line total, 12.50 × 10 = 125, formatted as currency.
        Assert.Equal({"$125.00"}, Items(stored.Id, 17))
        Assert.Equal({"G100"}, Items(stored.Id, 21))
        Assert.Equal({"$7.25"}, Items(stored.Id, 32))
    End Sub

    <Fact>
    Public Sub DownloadSpendingPlanFillsTheTemplateWithAStoredPlan()
        Dim planId As Integer = Upload(Fill(Blank())).Plan.Id
        Dim file As String = New Spreadsheet.SpendingPlan().DownloadSpendingPlan(planId, Template("plan.xls"), Start, Finish, 1, False, 1, False, "Plan 2024", False)
        ' A stored plan's file is named by plan id, unlike the Part(participant) name of a blank
        ' template.
        Assert.Equal(WorkFile("SpendingPlan(" & planId & ").xls"), file)
        Dim sheet As IWorksheet = Open(file).Worksheets(0)
        Assert.Equal("T1019", sheet.Range(17, 1).Value)
        Assert.Equal("$12.50", sheet.Range(17, 4).DisplayText)
        Assert.Equal("$125.00", sheet.Range(17, 6).DisplayText)
        Assert.Equal("G100", sheet.Range(24, 1).Value)
        Assert.Equal("$7.25", sheet.Range(28, 6).DisplayText)
        Assert.Equal("$172.25", sheet.Range("TotalAmount").DisplayText)
    End Sub

    ''' <summary>A blank template without a budget, whose budget amount the user entered.</summary>
    Private Function Unbudgeted() As String
        ' Without a budget, H6 is open for input, and SpendingPlanHeader writes the user's amount
        ' into the sheet.
        Dim book As IWorkbook = Open(Blank(budgetId:=0))
        Assert.False(book.Worksheets(0).Range(6, 8).CellStyle.Locked)
        Dim header As New SpendingPlanHeader(book.Worksheets(0))
        header.BudgetAmount = 5000
        book.SaveAs(WorkFile("unbudgeted.xls"))
        Return WorkFile("unbudgeted.xls")
    End Function

    <Fact>
    Public Sub UploadOfABlankTemplateWithoutBudgetCreatesTheBudgetFromItsHeader()
        ' The upload creates budget 2 from the header. Its amount is 5000 and it expires on the
        ' plan's end date.
        Dim result = Upload(Fill(Unbudgeted()))
        Assert.Equal("Successfully created budget and Spending Plan.", result.Message)
        Dim created As Budget = Budget.Retrieve(result.Plan.BudgetId)
        Assert.Equal(5000.0, created.BudgetAmount)
        Assert.Equal(1, created.ParticipantId)
        Assert.Equal(Finish, created.ExpirationDate)
        Assert.Equal(2, created.BudgetId)
    End Sub

    <Fact>
    Public Sub UploadAsksToConfirmANewVersionForTheSameDatesAndRefusesAnOverlap()
        Dim file As String = Fill(Blank())
        ' The first upload stores version 1. The second, with the same dates, is not saved: it
        ' asks for confirmation, offers version 2 and keeps Id 0.
        Upload(file)
        Dim unconfirmed = Upload(file)
        Assert.StartsWith("Confirm: ", unconfirmed.Message)
        Assert.Equal(2, unconfirmed.Plan.Version)
        Assert.Equal(0, unconfirmed.Plan.Id)
        Dim confirmed = Upload(file, confirmed:=True)
        Assert.Equal("Successfully created Spending Plan.", confirmed.Message)
        Assert.Equal(2, StoredPlan.Retrieve(confirmed.Plan.Id).Version)

        ' A plan downloaded with its budget as current offers the amount for editing; the new amount is
        ' kept only once the upload is confirmed.
        Dim current As IWorkbook = Open(New Spreadsheet.SpendingPlan().DownloadSpendingPlan(confirmed.Plan.Id, Template("plan.xls"), Start, Finish, 1, False, 2, False, "Plan 2024", True))
        ' A download with its budget as current lets the amount be edited. The unconfirmed upload
        ' leaves budget 1 at 12000, and the confirmed one sets 13000.
        Dim amount As New SpendingPlanHeader(current.Worksheets(0))
        amount.BudgetAmount = 13000
        current.SaveAs(WorkFile("amount.xls"))
        Assert.StartsWith("Confirm: ", Upload(WorkFile("amount.xls")).Message)
        Assert.Equal(12000.0, Budget.Retrieve(1).BudgetAmount)
        Assert.Equal("Successfully created Spending Plan.", Upload(WorkFile("amount.xls"), confirmed:=True).Message)
        Assert.Equal(13000.0, Budget.Retrieve(1).BudgetAmount)

        ' Moving the dates to March–September overlaps the stored January–June plans, which is an
        ' error rather than a new version.
        Dim book As IWorkbook = Open(file)
        Dim header As New SpendingPlanHeader(book.Worksheets(0))
        header.SpendingPlanStartDate = New Date(2024, 3, 1)
        header.SpendingPlanEndDate = New Date(2024, 9, 30)
        book.SaveAs(WorkFile("overlap.xls"))
        Assert.StartsWith("Error: ", Upload(WorkFile("overlap.xls")).Message)
    End Sub

    <Fact>
    Public Sub UploadRefusesAnotherParticipantsFileAndBadHeaderDates()
        Dim file As String = Fill(Blank())
        ' The message names both the file's participant and the uploading participant.
        Dim other As Exception = Assert.Throws(Of Exception)(Function() Upload(file, participantId:=2))
        Assert.Contains("Doe, Jane", other.Message)
        Assert.Contains("Roe, Rita", other.Message)

        Dim book As IWorkbook = Open(file)
        Dim header As New SpendingPlanHeader(book.Worksheets(0))
        header.SpendingPlanEndDate = New Date(2025, 3, 1)
        Assert.False(header.DatesValid())
        Assert.Equal("Spending Plan Dates should be within the budget dates of 1/1/2024 - 12/31/2024", header.DatesErrorMessage)
        ' Both dates now lie outside the budget and the start is after the end, yet the
        ' start-after-end message is reported, so that check wins.
        header.SpendingPlanStartDate = New Date(2025, 6, 1)
        Assert.False(header.DatesValid())
        Assert.Equal("Spending Plan Start Date should not be after end date.", header.DatesErrorMessage)
        ' Clearing H11 leaves no end date, and DatesValid reads the cell again.
        book.Worksheets(0).Range(11, 8).Value = ""
        Assert.False(header.DatesValid())
        Assert.Equal("Invalid Spending Plan End Date.", header.DatesErrorMessage)
        book.SaveAs(WorkFile("dates.xls"))
        ' Bad header dates make the upload throw rather than return a message.
        Assert.Throws(Of Exception)(Function() Upload(WorkFile("dates.xls")))
    End Sub

    <Fact>
    Public Sub UploadWithAnUnknownCodeRemovesThePartialPlanAndItsNewBudget()
        ' An unknown code removes the partly saved plan, its items and the budget 2 made for it,
        ' and budget 1 is kept.
        Dim result = Upload(Fill(Unbudgeted(), serviceCode:="X999"))
        Assert.Equal("Invalid Service/Item Code(s)", result.Message)
        Assert.Null(StoredPlan.Retrieve(result.Plan.Id))
        Assert.Empty(Items(result.Plan.Id, 11))
        Assert.Null(Budget.Retrieve(2))
        Assert.NotNull(Budget.Retrieve(1))
    End Sub

    <Fact>
    Public Sub UploadOfAPlanWithoutAmountsSavesNothing()
        ' A template with no amounts returns a message and stores no plan.
        Dim result = Upload(Blank())
        Assert.Equal("There is no data in this Spending Plan", result.Message)
        Assert.Null(StoredPlan.Retrieve(result.Plan.Id))
    End Sub

    <Fact>
    Public Sub AnXlsxTemplateGivesAnXlsxPlanThatUploads()
        ' An .xlsx template gives an .xlsx file, which NPOI opens as an XSSFWorkbook.
        Dim file As String = New Spreadsheet.SpendingPlan().DownloadBlankTemplate(1, Template("plan.xlsx"), Start, Finish, 1, True, 1, "Plan 2024")
        Assert.Equal(WorkFile("SpendingPlan(Part(1)).xlsx"), file)
        Using stream As IO.Stream = IO.File.OpenRead(file)
            Assert.IsType(Of NPOI.XSSF.UserModel.XSSFWorkbook)(NPOI.SS.UserModel.WorkbookFactory.Create(stream))
        End Using
        Dim book As IWorkbook = Open(file)
        ' The service code is entered as the drop-down text "code - description". With code
        ' dropdowns on, it is accepted and stored as written.
        book.Worksheets(0).Range(17, 1).Value = "T1019 - Personal care"
        book.Worksheets(0).Range(17, 4).Value = "12.50"
        book.Worksheets(0).Range(17, 5).Value = "10"
        book.SaveAs(WorkFile("filled.xlsx"))
        Dim plan As New StoredPlan()
        Assert.Equal("Successfully created Spending Plan.", New Spreadsheet.SpendingPlan().UploadSpendingPlan(WorkFile("filled.xlsx"), 1, "tester", plan, False, True))
        Assert.Equal({"T1019 - Personal care"}, Items(plan.Id, 11))
        Assert.Equal({"$125.00"}, Items(plan.Id, 17))
    End Sub

End Class
