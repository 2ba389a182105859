Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Priverio.DataCore.Budget
Imports Spreadsheet

''' <summary>
''' Makes the one call of 003_Spreadsheet that the first argument names, the way a calling
''' application makes it, with the other arguments as its inputs, and prints what it returns.
''' </summary>
Module Program

    Private ReadOnly Usage As String() = {
        "form-new <file> <application name> <logo image> <department name>",
        "form-download <participant id> <blank form> <application name> <logo image> <department name>",
        "form-upload <filled form>",
        "plan-blank <participant id> <template> <start> <end> <budget id> <show codes> <version> <plan name>",
        "plan-download <plan id> <template> <start> <end> <budget id> <show codes> <version> <default dates> <plan name> <budget as current>",
        "plan-upload <file> <participant id> <logon id> <already confirmed> <code dropdowns>",
        "report-download <plan id> <template> <report name>",
        "report-upload <file> <participant id> <login name> <validate codes>"}

    ''' <summary>
    ''' Main runs the call named by args(0) and returns 0 after it. It returns 2, through ShowUsage,
    ''' when there are no arguments or the name matches no Case. Inputs are read by position, so
    ''' each Case must keep the order its Usage line gives.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        ' CDate, CBool and the {3:d} format all follow the current culture, so fixing it to en-US
        ' makes "2/3/2024" always read as February 3 and dates print month first.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        If args.Length = 0 Then Return ShowUsage()
        ' Dropping the call name makes a(0) the first input, matching the order in Usage.
        Dim a As String() = args.Skip(1).ToArray()
        Select Case args(0)
            Case "form-new"
                ' The call's result is printed, then the form's path a(0) is echoed so the caller
                ' sees where the form was written.
                Console.WriteLine(New ParticipantFormMaker().CreateNewForm(a(0), a(1), a(2), a(3)))
                Console.WriteLine(a(0))
            Case "form-download"
                Console.WriteLine(New ParticipantFormDownloader().DownloadPopulatedForm(CInt(a(0)), a(1), a(2), a(3), a(4)))
            Case "form-upload"
                ' The Using block closes the filled form once UploadPopulatedForm has read it.
                Using stream As Stream = File.OpenRead(a(0))
                    Dim participant As Priverio.DataCore.Entities.Participant = New ParticipantFormUploader().UploadPopulatedForm(stream)
                    Console.WriteLine("Participant {0}: {1}, SSN {2}, born {3:d}, {4} employee(s), {5} physician(s)", participant.ParticipantId,
                        participant.FullName, participant.SSNumber, participant.DateOfBirth, participant.Employees.Count, participant.Physicians.Count)
                End Using
            Case "plan-blank"
                ' Inputs are converted in Usage order: participant id, template, start, end,
                ' budget id, show codes, version and plan name. CBool accepts "True" or "False"
                ' here.
                Console.WriteLine(New Spreadsheet.SpendingPlan().DownloadBlankTemplate(CInt(a(0)), a(1), CDate(a(2)), CDate(a(3)), CInt(a(4)), CBool(a(5)), CInt(a(6)), a(7)))
            Case "plan-download"
                Console.WriteLine(New Spreadsheet.SpendingPlan().DownloadSpendingPlan(CInt(a(0)), a(1), CDate(a(2)), CDate(a(3)), CInt(a(4)), CBool(a(5)), CInt(a(6)), CBool(a(7)), a(8), CBool(a(9))))
            Case "plan-upload"
                ' UploadSpendingPlan fills in the plan passed to it, so the empty plan created
                ' here is read afterwards for the Id and Version it was given.
                Dim plan As New Priverio.DataCore.Budget.SpendingPlan()
                Console.WriteLine(New Spreadsheet.SpendingPlan().UploadSpendingPlan(a(0), CInt(a(1)), a(2), plan, CBool(a(3)), CBool(a(4))))
                Console.WriteLine("Spending plan {0}, version {1}", plan.Id, plan.Version)
            Case "report-download"
                ' The approved plan is built from the stored plan, and its participant is taken
                ' from the plan's budget, in the same shape the report tests build by hand.
                Dim plan As Priverio.DataCore.Budget.SpendingPlan = Priverio.DataCore.Budget.SpendingPlan.Retrieve(CInt(a(0)))
                Dim approved As New ApprovedSpendingPlan With {.SpendingPlanId = plan.Id, .BudgetId = plan.BudgetId, .ParticipantId = Budget.Retrieve(plan.BudgetId).ParticipantId,
                    .SpendingPlanStartDate = plan.StartDate, .SpendingPlanEndDate = plan.EndDate, .Version = plan.Version}
                Console.WriteLine(New ExpenditureReport().DownloadExpenditureReport(approved, a(1), a(2)))
            Case "report-upload"
                Console.WriteLine(New ExpenditureReport().UploadExpenditureReport(a(0), CInt(a(1)), a(2), CBool(a(3))))
            ' An unknown call name shows usage and exits with 2, like a run with no arguments.
            Case Else
                Return ShowUsage()
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Usage goes to standard error, so standard output carries only a call's results. Main passes
    ''' the 2 on as the exit code.
    ''' </summary>
    Private Function ShowUsage() As Integer
        Console.Error.WriteLine("Usage: SpreadsheetExample.exe <call> <inputs>, where <call> <inputs> is one of:")
        For Each line As String In Usage
            Console.Error.WriteLine("  " & line)
        Next
        Return 2
    End Function

End Module
