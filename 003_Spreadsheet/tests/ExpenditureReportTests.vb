Imports Priverio.DataCore.Budget
Imports Syncfusion.XlsIO
Imports Xunit

''' <summary>
''' Each test downloads the payment sheet for one approved plan, fills cells by row and column as a
''' user would, and checks what the upload stores. It uses Template, WorkFile and Open from
''' TestData.
''' </summary>
Public Class ExpenditureReportTests
    Inherits TestData

    Private ReadOnly approved As ApprovedSpendingPlan

    ''' <summary>The approved plan 1 of the participant's budget 1.</summary>
    Public Sub New()
        ' Persist stores the plan so that plan.Id is set before the approved plan copies it.
        Dim plan As New Priverio.DataCore.Budget.SpendingPlan With {.BudgetId = 1, .StartDate = New Date(2024, 1, 1), .EndDate = New Date(2024, 6, 30), .Version = 1}
        plan.Persist()
        approved = New ApprovedSpendingPlan With {.SpendingPlanId = plan.Id, .BudgetId = 1, .ParticipantId = 1,
            .SpendingPlanStartDate = plan.StartDate, .SpendingPlanEndDate = plan.EndDate, .Version = 1}
    End Sub

    ''' <summary>
    ''' The downloaded file is named after the participant, so every call writes
    ''' ExpenditureReport(Part(1)).xls again.
    ''' </summary>
    Private Function Download() As String
        Return New Spreadsheet.ExpenditureReport().DownloadExpenditureReport(approved, Template("report.xls"), "Report Jan")
    End Function

    ''' <summary>Two personal care payments, one without a date of service, a goods payment and the taxes.</summary>
    Private Function Fill(ByVal file As String, Optional ByVal serviceCode As String = "T1019") As String
        ' Only dated payments count. Row 18 has no date of service, so it adds 0. Row 19 adds
        ' 12.50 × 4 = 50, which gives the $50.00 subtotal. The goods payment of 40 and the taxes
        ' of 5 bring TotalAmount to 50 + 40 + 5 = 95.
        Dim book As IWorkbook = Open(file)
        Dim sheet As IWorksheet = book.Worksheets(0)
        sheet.Range(18, 1).Value = "T1019"
        sheet.Range(18, 2).Value = "10"
        sheet.Range(18, 3).Value = "1"
        sheet.Range(19, 1).Value = serviceCode
        sheet.Range(19, 2).Value = "12.50"
        sheet.Range(19, 3).Value = "4"
        sheet.Range(19, 4).Value = "2/3/2024"
        sheet.Range(25, 1).Value = "G100"
        sheet.Range(25, 2).Value = "2/10/2024"
        sheet.Range(25, 5).Value = "40"
        sheet.Range(30, 4).Value = "2/28/2024"
        sheet.Range(30, 5).Value = "5"
        book.SaveAs(WorkFile("filled.xls"))
        Return WorkFile("filled.xls")
    End Function

    ''' <summary>
    ''' Items returns the stored item values of one plan under one category header id, in the order
    ''' ListByCategoryHeader gives them.
    ''' </summary>
    Private Shared Function Items(ByVal planId As Integer, ByVal headerId As Integer) As String()
        Return ExpenditureReportItem.ListByCategoryHeader(planId, headerId).Select(Function(i) i.ItemValue).ToArray()
    End Function

    <Fact>
    Public Sub DownloadExpenditureReportWritesThePaymentSheetForTheApprovedPlan()
        Dim file As String = Download()
        Assert.Equal(WorkFile("ExpenditureReport(Part(1)).xls"), file)
        Dim book As IWorkbook = Open(file)
        Dim sheet As IWorksheet = book.Worksheets(0)
        Assert.Equal("Report Jan", sheet.Name)
        Assert.Equal("Instructions", book.Worksheets(1).Name)
        Assert.Equal("Personal Care Payments", sheet.Range(16, 1).Value)
        ' Each line's amount stays 0 until its date of service is filled, and the subtotal adds
        ' only dated lines, so an undated payment never reaches the total.
        Assert.Equal("=IF(D18>0,B18*C18,0)", sheet.Range(18, 5).Formula)
        Assert.Equal("=IF(D18>0,E18,0)+IF(D19>0,E19,0)+IF(D20>0,E20,0)", sheet.Range(21, 5).Formula)
        Assert.Equal("Please enter Date of Service for this payment to be saved.", sheet.Range(18, 5).Comment.Text)
        Assert.Equal("=IF(D30>0,E30,0)", sheet.Range(36, 5).Formula)
        Assert.Equal(1, New SpendingPlanHeader(sheet).SpendingPlanId)
        Assert.False(sheet.Range(18, 4).CellStyle.Locked)

        ' Filling the downloaded sheet checks that its formulas give the totals worked out in
        ' Fill.
        Dim filled As IWorksheet = Open(Fill(file)).Worksheets(0)
        Assert.Equal("$50.00", filled.Range(21, 5).DisplayText)
        Assert.Equal("$95.00", filled.Range("TotalAmount").DisplayText)
    End Sub

    <Fact>
    Public Sub UploadExpenditureReportSavesThePaymentsThatHaveADateOfServiceOnceThroughARoundTrip()
        ' The first upload saves the dated payments, the goods payment and the taxes.
        Assert.Equal("1", New Spreadsheet.ExpenditureReport().UploadExpenditureReport(Fill(Download()), 1, "tester", True))
        ' The report downloaded with its saved payments, uploaded with the goods payment cleared, holds the plan's payments.
        Dim book As IWorkbook = Open(Download())
        ' Clearing A25:E25 removes the goods payment, so the second upload must drop it from the
        ' stored plan.
        book.Worksheets(0).Range(25, 1, 25, 5).Value = ""
        book.SaveAs(WorkFile("cleared.xls"))
        Assert.Equal("1", New Spreadsheet.ExpenditureReport().UploadExpenditureReport(WorkFile("cleared.xls"), 1, "tester", True))
        ' After the round trip only the dated personal care payment, its $50.00 amount and its
        ' date, and the $5.00 taxes remain. The goods header ids hold nothing.
        Assert.Equal({"T1019"}, Items(1, 11))
        Assert.Equal({"$50.00"}, Items(1, 17))
        Assert.Equal({"02/03/2024"}, Items(1, 16))
        Assert.Empty(Items(1, 21))
        Assert.Empty(Items(1, 23))
        Assert.Equal({"$5.00"}, Items(1, 32))
        ' On download the saved payment moves up to row 18, and the undated row is gone. The total
        ' is now 50 + 5 = 55.
        Dim again As IWorksheet = Open(Download()).Worksheets(0)
        Assert.Equal("T1019", again.Range(18, 1).Value)
        Assert.Equal("", again.Range(19, 1).Value)
        Assert.Equal("", again.Range(25, 1).Value)
        Assert.Equal("02/28/2024", again.Range(30, 4).DisplayText)
        Assert.Equal("$55.00", again.Range("TotalAmount").DisplayText)
    End Sub

    <Fact>
    Public Sub UploadRefusesAnotherParticipantsReportAndUnknownCodesAndKeepsNoEmptyRows()
        Dim report As New Spreadsheet.ExpenditureReport()
        Dim file As String = Download()
        ' A report for participant 1 uploaded for participant 2 is refused, and the message names
        ' participant 2.
        Dim other As Exception = Assert.Throws(Of Exception)(Function() report.UploadExpenditureReport(file, 2, "tester", True))
        Assert.Contains("Roe, Rita", other.Message)

        ' An unfilled download uploads without error but stores no payment amounts.
        Assert.Equal("1", report.UploadExpenditureReport(file, 1, "tester", True))
        Assert.Empty(Items(1, 17))

        ' With code validation on, X999 is refused with a message and nothing under that header is
        ' kept. With validation off, the same file stores X999 as it stands.
        Assert.Equal("Invalid Service/Item Code(s)", New Spreadsheet.ExpenditureReport().UploadExpenditureReport(Fill(file, "X999"), 1, "tester", True))
        Assert.Empty(Items(1, 11))
        Assert.Equal("1", New Spreadsheet.ExpenditureReport().UploadExpenditureReport(Fill(file, "X999"), 1, "tester", False))
        Assert.Equal({"X999"}, Items(1, 11))
    End Sub

End Class
