' Lays out and reads back the header block at the top of a spending-plan worksheet, using the
' XlsIO worksheet API. SetNew binds fixed cells to fields and writes the labels, styles, named
' ranges and hidden ID cells. The full constructor then fills those cells from participant and
' budget objects through WriteHeading, which also fetches FMSA, local program, support broker,
' case status and tax rate records. The public properties read and write the same cells as text,
' converting dates, amounts and IDs as they go, so the worksheet is the only store of header
' values. DatesValid checks the date cells after a user has edited them, and the shared helpers
' style cells and build the column formulas for the rows below the header.
Imports Priverio.DataCore
Imports Priverio.DataCore.Entities
Imports Syncfusion.XlsIO
Imports System.Drawing
Imports System.Text

''' <summary>
''' Wraps one worksheet. Every property goes straight to a cell field, and those fields stay Nothing
''' until SetNew runs, so both constructors call it first.
''' </summary>
Public Class SpendingPlanHeader

    ''' <summary>
    ''' The sheet passed to SetNew. SetHeaderLabels and SetInvisibleHeaderValues use it to find
    ''' their cells after SetNew has stored it.
    ''' </summary>
    Private activeSheet As IWorksheet
    ''' <summary>
    ''' Each IRange field points at one fixed cell. SetNew assigns the value cells and
    ''' SetHeaderLabels assigns the label cells, using Range(row, column) with 1-based numbers, so
    ''' Range(1, 6) is F1.
    ''' </summary>
    Private CELL_FMSA_AGENCY_NAME As IRange
    Private CELL_FMSA_ADDRESS As IRange
    Private CELL_FMSA_PHONE As IRange
    Private CELL_LOCAL_PROGRAM_NAME As IRange
    Private CELL_PARTICIPANT_NAME As IRange
    Private CELL_PARTICIPANT_ADDRESS As IRange
    Private CELL_PARTICIPANT_CITYSTATEZIP As IRange
    Private CELL_MEDICAID_NUMBER As IRange
    Private CELL_FILE_STATUS As IRange
    Private CELL_SUPPORTBROKER As IRange
    Private CELL_BUDGETPERIOD_DESCRIPTION As IRange
    Private CELL_BUDGETAMOUNT As IRange
    Private CELL_BUDGET_EFFECTIVEDATE As IRange
    Private CELL_BUDGET_ENDDATE As IRange
    Private CELL_SPENDINGPLAN_STARTDATE As IRange
    Private CELL_SPENDINGPLAN_ENDDATE As IRange
    Private CELL_DAYSINSPENDINGPLAN As IRange
    Private CELL_SPENDINGPLANVERSION As IRange
    Private CELL_MONTHLY_BUDGET_AMOUNT_LABEL As IRange
    Private CELL_PARTICIPANT_NAME_LABEL As IRange
    Private CELL_PARTICIPANT_ADDRESS_LABEL As IRange
    Private CELL_MEDICAID_NUMBER_LABEL As IRange
    Private CELL_SUPPORTBROKER_LABEL As IRange
    Private CELL_BUDGETPERIOD_DESCRIPTION_LABEL As IRange
    Private CELL_BUDGET_EFFECTIVEDATE_LABEL As IRange
    Private CELL_BUDGET_ENDDATE_LABEL As IRange
    Private CELL_SPENDINGPLAN_STARTDATE_LABEL As IRange
    Private CELL_SPENDINGPLAN_ENDDATE_LABEL As IRange
    Private CELL_DAYSINSPENDINGPLAN_LABEL As IRange
    Private CELL_FILE_STATUS_LABEL As IRange
    Private CELL_SPENDINGPLANVERSION_LABEL As IRange
    Private Cell_WORKSHEET_TITLE As IRange
    ''' <summary>
    ''' The four hidden-value cells are assigned only in SetInvisibleHeaderValues, which runs at the
    ''' end of SetHeaderLabels.
    ''' </summary>
    Private CELL_FMSATAX_INVISIBLE As IRange
    Private CELL_PARTICIPANTID_INVISIBLE As IRange
    Private CELL_BUDGETID_INVISIBLE As IRange
    Private CELL_SPENDINGPLAN_ID_INVISIBLE As IRange
    ''' <summary>
    ''' The spending plan version sits on this row, and callers read LastHeaderRow to know where the
    ''' header ends. Moving or adding header cells means updating this value and the fixed addresses
    ''' in SetNew and SetHeaderLabels.
    ''' </summary>
    Const LAST_HEADER_ROW As Integer = 13 'Change if the number of header rows changes.

    ''' <summary>
    ''' Filled only by DatesValid. It stays Nothing until DatesValid has run once.
    ''' </summary>
    Private datesErrorMessageValue As String

    ''' <summary>
    ''' Attaches to a sheet whose header may already be filled. No data is written, but SetNew still
    ''' rewrites the labels, styles, the days formula and the three named ranges.
    ''' </summary>
    Public Sub New(ByVal sht As IWorksheet)
        SetNew(sht)
    End Sub
    ''' <summary>
    ''' The order matters here. The value cells and activeSheet must be set before SetHeaderLabels,
    ''' because that method styles the FMSA cells and writes labels through activeSheet.
    ''' </summary>
    Private Sub SetNew(ByVal sht As IWorksheet)
        activeSheet = sht

        'Setting the cells based on the column, row
        Cell_WORKSHEET_TITLE = sht.Range(1, 10)
        ' The FMSA block occupies F1 to F3 and the title is in J1. The local program name is in
        ' A1, the participant fields are in column B and the budget and plan fields are in column
        ' H.
        CELL_FMSA_AGENCY_NAME = sht.Range(1, 6)
        CELL_FMSA_ADDRESS = sht.Range(2, 6)
        CELL_FMSA_PHONE = sht.Range(3, 6)
        CELL_LOCAL_PROGRAM_NAME = sht.Range(1, 1)
        CELL_PARTICIPANT_NAME = sht.Range(5, 2)
        CELL_PARTICIPANT_ADDRESS = sht.Range(6, 2)
        CELL_PARTICIPANT_CITYSTATEZIP = sht.Range(7, 2)
        CELL_MEDICAID_NUMBER = sht.Range(9, 2)
        ' Formatting this cell as text, together with the apostrophe that the MedicaidNumber
        ' setter adds, keeps Excel from turning the number into a numeric value and dropping
        ' leading zeros.
        CELL_MEDICAID_NUMBER.CellStyle.NumberFormat = "Text"
        CELL_FILE_STATUS = sht.Range(10, 2)
        CELL_SUPPORTBROKER = sht.Range(12, 2)
        CELL_BUDGETPERIOD_DESCRIPTION = sht.Range(5, 8)
        CELL_BUDGETAMOUNT = sht.Range(6, 8)
        CELL_BUDGET_EFFECTIVEDATE = sht.Range(7, 8)
        CELL_BUDGET_ENDDATE = sht.Range(8, 8)
        CELL_SPENDINGPLAN_STARTDATE = sht.Range(10, 8)
        ' The names let GetFormula replace tokens such as [SpendingPlanStartDate] in category
        ' formulas with the name's Value text.
        sht.Names.Add("SpendingPlanStartDate", sht.Range(10, 8))
        CELL_SPENDINGPLAN_ENDDATE = sht.Range(11, 8)
        sht.Names.Add("SpendingPlanEndDate", sht.Range(11, 8))
        CELL_DAYSINSPENDINGPLAN = sht.Range(12, 8)
        ' H10 is the plan start date and H11 is the plan end date. The +1 makes the count
        ' inclusive, so a plan that starts and ends on the same day gives 1, and a plan running
        ' from the 1st to the 31st of a month gives 31.
        CELL_DAYSINSPENDINGPLAN.Formula = "=H11-H10+1"
        CELL_DAYSINSPENDINGPLAN.HorizontalAlignment = ExcelHAlign.HAlignLeft
        sht.Names.Add("DaysInSpendingPlan", sht.Range(12, 8))
        CELL_SPENDINGPLANVERSION = sht.Range(LAST_HEADER_ROW, 8)

        ' This call is placed last because it styles CELL_FMSA_* and Cell_WORKSHEET_TITLE, which
        ' are only set above.
        SetHeaderLabels()
    End Sub

    'Initialize and draw the spending plan header (FMSA name, etc.)
    Public Sub New(ByVal sht As IWorksheet, ByVal participantObject As Participant, ByVal budgetObject As Priverio.DataCore.Budget.Budget, _
       ByVal spendingPlanStartDate As DateTime, ByVal spendingPlanEndDate As Date, ByVal spendingPlanVersion As Integer, ByVal title As String, ByVal bSetBudgetAsCurrent As String)
        ' SetNew must come first, because WriteHeading writes through the property setters and so
        ' through the cell fields.
        SetNew(sht)
        ' bSetBudgetAsCurrent is declared as String here but WriteHeading takes a Boolean. VB
        ' converts it implicitly, so the text must be one that converts to Boolean, such as "True"
        ' or "False".
        WriteHeading(participantObject, budgetObject, spendingPlanStartDate, spendingPlanEndDate, spendingPlanVersion, title, bSetBudgetAsCurrent)
    End Sub

    ''' <summary>
    ''' Callers use this row number to place content below the header, which ends at row 13.
    ''' </summary>
    Public ReadOnly Property LastHeaderRow() As Integer
        Get
            LastHeaderRow = LAST_HEADER_ROW
        End Get
    End Property

    ''' <summary>
    ''' The labels go in column A for the participant fields and column F for the budget and plan
    ''' fields. Each label sits on the same row as its value in column B or H.
    ''' </summary>
    Private Sub SetHeaderLabels()
        CELL_PARTICIPANT_NAME_LABEL = activeSheet.Range(5, 1)
        CELL_PARTICIPANT_NAME_LABEL.Value = "Participant Name"
        CELL_PARTICIPANT_ADDRESS_LABEL = activeSheet.Range(6, 1)
        CELL_PARTICIPANT_ADDRESS_LABEL.Value = "Participant Address"
        CELL_MEDICAID_NUMBER_LABEL = activeSheet.Range(9, 1)
        CELL_MEDICAID_NUMBER_LABEL.Value = "Medicaid Number:"
        CELL_FILE_STATUS_LABEL = activeSheet.Range(10, 1)
        CELL_FILE_STATUS_LABEL.Value = "Participant File Status:"
        CELL_SUPPORTBROKER_LABEL = activeSheet.Range(12, 1)
        CELL_SUPPORTBROKER_LABEL.Value = "Support Broker Name:"
        CELL_BUDGETPERIOD_DESCRIPTION_LABEL = activeSheet.Range(5, 6)
        CELL_BUDGETPERIOD_DESCRIPTION_LABEL.Value = "Budget Period:"
        CELL_MONTHLY_BUDGET_AMOUNT_LABEL = activeSheet.Range(6, 6)
        CELL_MONTHLY_BUDGET_AMOUNT_LABEL.Value = "Budget Amount:"
        CELL_BUDGET_EFFECTIVEDATE_LABEL = activeSheet.Range(7, 6)
        CELL_BUDGET_EFFECTIVEDATE_LABEL.Value = "Budget Effective Date:"
        CELL_BUDGET_ENDDATE_LABEL = activeSheet.Range(8, 6)
        CELL_BUDGET_ENDDATE_LABEL.Value = "Budget End Date:"
        CELL_SPENDINGPLAN_STARTDATE_LABEL = activeSheet.Range(10, 6)
        CELL_SPENDINGPLAN_STARTDATE_LABEL.Value = "Spending Plan Start Date:"
        CELL_SPENDINGPLAN_ENDDATE_LABEL = activeSheet.Range(11, 6)
        CELL_SPENDINGPLAN_ENDDATE_LABEL.Value = "Spending Plan End Date:"
        CELL_DAYSINSPENDINGPLAN_LABEL = activeSheet.Range(12, 6)
        CELL_DAYSINSPENDINGPLAN_LABEL.Value = "Days in Spending Plan:"
        CELL_SPENDINGPLANVERSION_LABEL = activeSheet.Range(LAST_HEADER_ROW, 6)
        CELL_SPENDINGPLANVERSION_LABEL.Value = "Spending Plan Version"

        'Format the header with a bold style
        SetHeaderStyle(CELL_FMSA_AGENCY_NAME)
        SetHeaderStyle(CELL_FMSA_ADDRESS)
        SetHeaderStyle(CELL_FMSA_PHONE)
        SetHeaderStyle(CELL_LOCAL_PROGRAM_NAME)

        'Format the title
        SetPageTitleStyle(Cell_WORKSHEET_TITLE)

        'Set invisible cells
        SetInvisibleHeaderValues()
    End Sub

    ''' <summary>
    ''' Writes nothing. It only binds A2, A3, A4 and B2 and gives them a fixed light RGB font
    ''' colour. The cells are not hidden, so the ID properties can still read and write them.
    ''' </summary>
    Public Sub SetInvisibleHeaderValues()
        CELL_BUDGETID_INVISIBLE = activeSheet.Range(2, 1)
        CELL_BUDGETID_INVISIBLE.CellStyle.Font.RGBColor = Color.FromArgb(&HDD, &HDD, &HDD)
        CELL_PARTICIPANTID_INVISIBLE = activeSheet.Range(3, 1)
        CELL_PARTICIPANTID_INVISIBLE.CellStyle.Font.RGBColor = Color.FromArgb(&HDD, &HDD, &HDD)
        CELL_FMSATAX_INVISIBLE = activeSheet.Range(4, 1)
        CELL_FMSATAX_INVISIBLE.CellStyle.Font.RGBColor = Color.FromArgb(&HDD, &HDD, &HDD)
        CELL_SPENDINGPLAN_ID_INVISIBLE = activeSheet.Range(2, 2)
        CELL_SPENDINGPLAN_ID_INVISIBLE.CellStyle.Font.RGBColor = Color.FromArgb(&HDD, &HDD, &HDD)
    End Sub

    'Properties
    Public Property FMSAAgencyName() As String
        Get
            ' These string properties pass cell text through unchanged, with no trimming or null
            ' handling.
            FMSAAgencyName = CELL_FMSA_AGENCY_NAME.Value
        End Get
        Set(ByVal Value As String)
            CELL_FMSA_AGENCY_NAME.Value = Value
        End Set
    End Property

    Public Property FMSAAddress() As String
        Get
            FMSAAddress = CELL_FMSA_ADDRESS.Value
        End Get
        Set(ByVal Value As String)
            CELL_FMSA_ADDRESS.Value = Value
        End Set
    End Property

    Public Property FMSAPhone() As String
        Get
            FMSAPhone = CELL_FMSA_PHONE.Value
        End Get
        Set(ByVal Value As String)
            CELL_FMSA_PHONE.Value = Value
        End Set
    End Property
    Public Property BudgetAmount() As Single
        Get
            ' Reverses the setter by removing "$" and parsing with the current culture. For
            ' example, 1234.5 is written as "$1,234.50" in a US culture and read back as 1234.5.
            ' This only works when the currency symbol is "$", and text that does not parse raises
            ' an exception.
            BudgetAmount = Convert.ToSingle(CELL_BUDGETAMOUNT.Value.Replace("$", ""))
        End Get
        Set(ByVal Value As Single)
            ' "C" uses the current culture's currency format, which rounds to that culture's
            ' number of currency decimals.
            CELL_BUDGETAMOUNT.Value = Value.ToString("C")
        End Set
    End Property

    Public ReadOnly Property IsBudgetEditable As Boolean
        Get
            ' The answer comes only from the cell's Locked style flag. UnlockCell clears that
            ' flag, which WriteHeading does when there is no budget or when the budget is being
            ' set as current.
            If CELL_BUDGETAMOUNT.CellStyle.Locked Then
                'Not editable
                Return False
            Else
                'Editable
                Return True
            End If
        End Get

    End Property

    Public Property BudgetPeriodDescription As String
        Get
            Return CELL_BUDGETPERIOD_DESCRIPTION.Value
        End Get
        Set(ByVal Value As String)
            CELL_BUDGETPERIOD_DESCRIPTION.Value = Value
        End Set
    End Property
    Public Property BudgetEffectiveDate() As DateTime
        Get
            ' Convert.ToDateTime raises an exception on text that is not a date. DatesValid calls
            ' IsDate on each date cell before it reads these getters.
            BudgetEffectiveDate = Convert.ToDateTime(CELL_BUDGET_EFFECTIVEDATE.Value)
        End Get
        Set(ByVal Value As DateTime)
            ' "d" writes the short date pattern of the current culture, so the getter must run
            ' under the same culture to read it back.
            CELL_BUDGET_EFFECTIVEDATE.Value = Value.ToString("d")
        End Set
    End Property
    Public Property BudgetEndDate() As DateTime
        Get
            BudgetEndDate = Convert.ToDateTime(CELL_BUDGET_ENDDATE.Value)
        End Get
        Set(ByVal Value As DateTime)
            CELL_BUDGET_ENDDATE.Value = Value.ToString("d")
        End Set
    End Property
    Public Property SpendingPlanStartDate() As DateTime
        Get
            SpendingPlanStartDate = Convert.ToDateTime(CELL_SPENDINGPLAN_STARTDATE.Value)
        End Get
        Set(ByVal Value As DateTime)
            CELL_SPENDINGPLAN_STARTDATE.Value = Value.ToString("d")
        End Set
    End Property
    Public Property SpendingPlanEndDate() As DateTime
        Get
            SpendingPlanEndDate = Convert.ToDateTime(CELL_SPENDINGPLAN_ENDDATE.Value)
        End Get
        Set(ByVal Value As DateTime)
            CELL_SPENDINGPLAN_ENDDATE.Value = Value.ToString("d")
        End Set
    End Property
    Public Property SpendingPlanVersion() As Integer
        Get
            ' A blank or non-numeric cell gives 0 instead of an exception. The ID and tax-rate
            ' getters below follow the same pattern.
            Dim iVersion As Integer
            Try
                iVersion = Convert.ToInt32(CELL_SPENDINGPLANVERSION.Value)
            Catch ex As Exception
                iVersion = 0
            End Try
            Return iVersion
        End Get
        Set(ByVal Value As Integer)
            CELL_SPENDINGPLANVERSION.Value = Value.ToString
        End Set
    End Property
    Public Property LocalProgramName As String
        Get
            Return CELL_LOCAL_PROGRAM_NAME.Value
        End Get
        Set(ByVal Value As String)
            CELL_LOCAL_PROGRAM_NAME.Value = Value

        End Set
    End Property
    ''' <summary>
    ''' Current budget ID, which can be 0 if there isn't one. 
    ''' </summary>
    Public Property BudgetId As Integer
        Get
            Dim iBudgetID As Integer
            Try
                ' BudgetId returns 0 both when the hidden cell is empty and when WriteHeading
                ' stored a budget with ID 0. WriteHeading treats a budget ID of 0 as having no
                ' budget.
                iBudgetID = Convert.ToInt32(CELL_BUDGETID_INVISIBLE.Value)
            Catch ex As Exception
                iBudgetID = 0
            End Try
            Return iBudgetID
        End Get
        Set(ByVal Value As Integer)
            CELL_BUDGETID_INVISIBLE.Value = Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Current Spending Plan ID, which can be 0 if there isn't one. 
    ''' </summary>
    Public Property SpendingPlanId As Integer
        Get
            Dim iSpendingPlanID As Integer
            Try
                iSpendingPlanID = Convert.ToInt32(CELL_SPENDINGPLAN_ID_INVISIBLE.Value)
            Catch ex As Exception
                iSpendingPlanID = 0
            End Try
            Return iSpendingPlanID
        End Get
        Set(ByVal Value As Integer)
            CELL_SPENDINGPLAN_ID_INVISIBLE.Value = Value.ToString
        End Set
    End Property

    Public Property ParticipantId As Integer
        Get
            Dim iParticipantID As Integer
            Try
                iParticipantID = Convert.ToInt32(CELL_PARTICIPANTID_INVISIBLE.Value)
            Catch ex As Exception
                iParticipantID = 0
            End Try
            Return iParticipantID
        End Get
        Set(ByVal Value As Integer)
            CELL_PARTICIPANTID_INVISIBLE.Value = Value.ToString
        End Set
    End Property

    Public Property FMSATaxRate As Double
        Get
            Dim dValue As Double
            Try
                ' The rate is stored in A4 as the Double's ToString text and parsed back with the
                ' current culture. Unparsable text gives 0.
                dValue = Convert.ToDouble(CELL_FMSATAX_INVISIBLE.Value)
            Catch ex As Exception
                dValue = 0
            End Try
            Return dValue
        End Get
        Set(ByVal Value As Double)
            CELL_FMSATAX_INVISIBLE.Value = Value.ToString
        End Set
    End Property
    Public Property ParticipantName() As String
        Get
            ParticipantName = CELL_PARTICIPANT_NAME.Value
        End Get
        Set(ByVal Value As String)
            CELL_PARTICIPANT_NAME.Value = Value
        End Set
    End Property
    Public Property ParticipantAddress() As String
        Get
            ParticipantAddress = CELL_PARTICIPANT_ADDRESS.Value
        End Get
        Set(ByVal Value As String)
            CELL_PARTICIPANT_ADDRESS.Value = Value
        End Set
    End Property
    Public Property ParticipantCityStateZip() As String
        Get
            ParticipantCityStateZip = CELL_PARTICIPANT_CITYSTATEZIP.Value
        End Get
        Set(ByVal Value As String)
            CELL_PARTICIPANT_CITYSTATEZIP.Value = Value
        End Set
    End Property
    Public Property MedicaidNumber() As String
        Get
            MedicaidNumber = CELL_MEDICAID_NUMBER.Value
        End Get
        Set(ByVal Value As String)
            ' The leading apostrophe tells Excel to store the value as text. Together with the
            ' "Text" number format set in SetNew, this keeps leading zeros.
            CELL_MEDICAID_NUMBER.Value = "'" & Value
        End Set
    End Property
    Public Property FileStatus() As String
        Get
            FileStatus = CELL_FILE_STATUS.Value
        End Get
        Set(ByVal Value As String)
            CELL_FILE_STATUS.Value = Value
        End Set
    End Property
    Public Property SupportBrokerName() As String
        Get
            SupportBrokerName = CELL_SUPPORTBROKER.Value
        End Get
        Set(ByVal Value As String)
            CELL_SUPPORTBROKER.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' Lets callers change the label text in A12 without changing the value cell in B12.
    ''' </summary>
    Public Property SupportBrokerLabel() As String
        Get
            SupportBrokerLabel = CELL_SUPPORTBROKER_LABEL.Value
        End Get
        Set(ByVal Value As String)
            CELL_SUPPORTBROKER_LABEL.Value = Value
        End Set
    End Property
    ''' <summary>
    ''' This label is in F6, beside the amount in H6.
    ''' </summary>
    Public Property BudgetAmountLabel() As String
        Get
            BudgetAmountLabel = CELL_MONTHLY_BUDGET_AMOUNT_LABEL.Value
        End Get
        Set(ByVal Value As String)
            CELL_MONTHLY_BUDGET_AMOUNT_LABEL.Value = Value
        End Set
    End Property
    Public Property PageTitle() As String
        Get
            PageTitle = Cell_WORKSHEET_TITLE.Value
        End Get
        Set(ByVal Value As String)
            Cell_WORKSHEET_TITLE.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the messages from the last DatesValid call, separated by "; ". It is empty when the
    ''' dates passed.
    ''' </summary>
    Public ReadOnly Property DatesErrorMessage() As String
        Get
            Return datesErrorMessageValue
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when no message was collected. The checks run in stages. First each date
    ''' cell is checked for parseable text. Then start and end are compared within each pair, but
    ''' only when both cells parse, because the date getters would throw otherwise. Last comes the
    ''' plan-inside-budget check, which runs only if nothing failed before. For example, an
    ''' effective date of "abc" and a blank end date give "Invalid Budget Effective Date.; Invalid
    ''' Budget End Date." and return False.
    ''' </summary>
    Public Function DatesValid() As Boolean
        datesErrorMessageValue = ""

        Dim dateError As StringBuilder = New StringBuilder
        ' Stays empty until the first message is added, so the joined text never starts with "; ".
        Dim stringSeparator As String = ""

        If Not IsDate(CELL_BUDGET_EFFECTIVEDATE.Value) Then
            dateError.Append("Invalid Budget Effective Date.")
            stringSeparator = "; "
        End If

        If Not IsDate(CELL_BUDGET_ENDDATE.Value) Then
            dateError.Append(stringSeparator)
            stringSeparator = "; "
            dateError.Append("Invalid Budget End Date.")
        End If

        If IsDate(CELL_BUDGET_ENDDATE.Value) And IsDate(CELL_BUDGET_EFFECTIVEDATE.Value) Then
            ' CompareTo returns a positive value only when the effective date is later than the
            ' end date, so equal dates pass.
            If BudgetEffectiveDate.CompareTo(BudgetEndDate) > 0 Then
                dateError.Append(stringSeparator)
                stringSeparator = "; "
                dateError.Append("Budget Start Date should not be after end date.")
            End If
        End If
        If Not IsDate(CELL_SPENDINGPLAN_STARTDATE.Value) Then
            dateError.Append(stringSeparator)
            stringSeparator = "; "
            dateError.Append("Invalid Spending Plan Start Date.")
        End If
        If Not IsDate(CELL_SPENDINGPLAN_ENDDATE.Value) Then
            dateError.Append(stringSeparator)
            stringSeparator = "; "
            dateError.Append("Invalid Spending Plan End Date.")
        End If

        'Spending plan start date must not be blank
        If (Not IsDate(CELL_SPENDINGPLAN_STARTDATE.Value)) Then
            dateError.Append(stringSeparator)
            stringSeparator = "; "
            dateError.Append("Invalid Spending Plan Start Date.")
        End If

        ' The plan dates follow the same rule: a start date equal to the end date is allowed.
        If IsDate(CELL_SPENDINGPLAN_STARTDATE.Value) And IsDate(CELL_SPENDINGPLAN_ENDDATE.Value) Then
            If SpendingPlanStartDate.CompareTo(SpendingPlanEndDate) > 0 Then
                dateError.Append(stringSeparator)
                stringSeparator = "; "
                dateError.Append("Spending Plan Start Date should not be after end date.")
            End If
        End If

        ' This branch is reached only when every date cell parsed and both pairs are in order, so
        ' the four getters below cannot throw.
        If dateError.ToString.Equals("") Then  'If no errors in the conditions above
            'Check if the SpendingPlan is within the Budget Dates.
            If BudgetEffectiveDate.CompareTo(SpendingPlanStartDate()) > 0 _
                Or SpendingPlanEndDate.CompareTo(BudgetEndDate()) > 0 Then
                ' No separator is needed because the builder is empty here. A plan that starts
                ' before the budget or ends after it adds this single message, which shows the
                ' budget range as short dates.
                dateError.Append(String.Format("Spending Plan Dates should be within the budget dates of {0} - {1}", _
                    BudgetEffectiveDate.ToShortDateString, _
                    BudgetEndDate.ToShortDateString))
            End If
        End If

        datesErrorMessageValue = dateError.ToString
        ' The result depends only on the message text, so every failed check above must append
        ' something.
        If String.IsNullOrEmpty(datesErrorMessageValue) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fills the header cells in a fixed order. It fetches related records by ID, and an ID of 0
    ''' means the related record is absent. Each setter formats its value as described on that
    ''' property.
    ''' </summary>
    Private Sub WriteHeading(ByVal participantObject As Participant, ByVal budgetObject As Priverio.DataCore.Budget.Budget, _
        ByVal planStartDate As DateTime, ByVal planEndDate As Date, ByVal planVersion As Integer, _
        ByVal title As String, ByVal bSetBudgetAsCurrent As Boolean)
        'Avoid an error when the FMSA id is 0, i.e. no relationship to the participant yet

        '1. Page Title
        PageTitle = title

        '2. FMSA 
        If participantObject.FMSAId = 0 Then
            'Not valid
            FMSAAgencyName = "No FMSA Information"
            ' An FMSAId of 0 puts the same placeholder text in all three FMSA cells and no FMSA
            ' record is retrieved.
            FMSAAddress = "No FMSA Information"
            FMSAPhone = "No FMSA Information"
        Else
            Dim fmsaObject As FMSA
            fmsaObject = FMSA.Retrieve(participantObject.FMSAId)
            FMSAAgencyName = fmsaObject.AgencyName
            ' Joins the address parts into one cell as "street city, state zip".
            FMSAAddress = fmsaObject.Address1 & " " & fmsaObject.City & ", " & fmsaObject.State & " " & fmsaObject.Zip
            ' Only a ten-digit number is reformatted. For example, "1234567890" becomes
            ' "(123)456-7890". Any other length is written as stored.
            If fmsaObject.PhoneNumber.Length = 10 Then
                FMSAPhone = String.Format("({0}){1}-{2}", _
                    fmsaObject.PhoneNumber.Substring(0, 3), _
                    fmsaObject.PhoneNumber.Substring(3, 3), _
                    fmsaObject.PhoneNumber.Substring(6, 4))
            Else
                FMSAPhone = fmsaObject.PhoneNumber
            End If
        End If

        '3. Local Program
        If participantObject.LocalProgramId = 0 Then
            ' A LocalProgramId of 0 puts placeholder text in A1 instead of looking up a local
            ' program.
            LocalProgramName = "No Local Program Information"
        Else
            Dim localProgramObject As LocalProgram = LocalProgram.Retrieve(participantObject.LocalProgramId)
            LocalProgramName = localProgramObject.LocalProgramName
        End If

        '4 Participant Name, address, etc.
        ParticipantName = participantObject.FullName
        ParticipantAddress = participantObject.StreetAddress1
        ParticipantCityStateZip = participantObject.StreetAddressCity & ", " & _
                participantObject.StreetAddressState & " " & participantObject.StreetAddressZip
        ' When there is no support broker the B12 cell is left as it was, which is empty on a new
        ' sheet.
        If participantObject.SupportBrokerId > 0 Then
            Dim supportBrokerObject As SupportBroker = SupportBroker.Retrieve(participantObject.SupportBrokerId)
            SupportBrokerName = supportBrokerObject.FullName
        End If
        ' This goes through the MedicaidNumber setter, which adds the text-forcing apostrophe.
        MedicaidNumber = participantObject.MedicaidNumber

        ' The budget dates are written as short-date text through the properties, which DatesValid
        ' later reads back.
        BudgetEffectiveDate = budgetObject.EffectiveDate
        BudgetEndDate = budgetObject.ExpirationDate
        BudgetPeriodDescription = budgetObject.BudgetPeriodDescription
        BudgetAmount = budgetObject.BudgetAmount
        ' Stores the budget ID in the hidden A2 cell so that a later BudgetId read on the same
        ' sheet can recover it.
        BudgetId = budgetObject.BudgetId

        SpendingPlanStartDate = planStartDate
        SpendingPlanEndDate = planEndDate
        SpendingPlanVersion = planVersion
        ' A budget ID of 0 means there is no current budget. All five date and amount cells are
        ' then unlocked and given date validation so the user can type them in. When
        ' bSetBudgetAsCurrent is True, only the amount cell is unlocked. Otherwise nothing is
        ' unlocked here.
        If budgetObject.BudgetId = 0 Then
            'No Current Budget for this participant
            'Make sure that the spending plan dates have validation and the cells are unlocked
            Me.UnlockBudgetAndSpendingPlanDateCells()
            Me.SetDatesValidation()

        ElseIf bSetBudgetAsCurrent Then 'were setting it as current so unlock it.
            UnlockCell(CELL_BUDGETAMOUNT)
        End If
        ' A CaseStatusId of 0 leaves the file status cell unchanged. Any other value writes the
        ' lookup's full description into B10.
        If Not participantObject.CaseStatusId = 0 Then
            Dim luCaseStatus As LookupTables.LuCaseStatus = LookupTables.LuCaseStatus.Retrieve(participantObject.CaseStatusId)
            'Use the file status description instead of the file status abbreviation
            FileStatus = luCaseStatus.Description
        End If
        ' The most current tax rate for this FMSA is stored in the hidden A4 cell, where the
        ' FMSATaxRate property reads it back.
        FMSATaxRate = Priverio.DataCore.Budget.FMSATaxRate.RetrieveMostCurrentByFmsaId(participantObject.FMSAId).TaxRate
        ParticipantId = participantObject.ParticipantId
    End Sub

    ''' <summary>
    ''' Each cell is limited to the Date type and gets a prompt and an error box. No minimum or
    ''' maximum is set, so checks against other dates are left to DatesValid.
    ''' </summary>
    Private Sub SetDatesValidation()
        'Spending Plan Start date
        Dim rules As IDataValidation
        ' The same IDataValidation variable is reused and reassigned for each cell, so every block
        ' must start by fetching its own cell's DataValidation.
        rules = CELL_SPENDINGPLAN_STARTDATE.DataValidation
        rules.AllowType = ExcelDataType.Date
        rules.PromptBoxTitle = "Enter Spending Plan Start Date"
        rules.ShowPromptBox = True
        rules.PromptBoxText = "Spending Plan Start Date"
        rules.IsPromptBoxVisible = True
        rules.ErrorBoxText = "Please enter a valid date on or after the budget start date."
        rules.ErrorBoxTitle = "Invalid Spending Plan Start Date"
        rules.ShowErrorBox = True
        rules.ShowPromptBox = True
        'Spending Plan End Date
        rules = CELL_SPENDINGPLAN_ENDDATE.DataValidation
        rules.AllowType = ExcelDataType.Date
        rules.PromptBoxTitle = "Enter Spending Plan End Date"
        rules.ShowPromptBox = True
        rules.PromptBoxText = "Spending Plan End Date"
        rules.IsPromptBoxVisible = True
        rules.ErrorBoxText = "Please enter a valid date on or before the budget end date."
        rules.ErrorBoxTitle = "Invalid Spending Plan End Date"
        rules.ShowErrorBox = True
        rules.ShowPromptBox = True

        'Budget Effective Date
        rules = CELL_BUDGET_EFFECTIVEDATE.DataValidation
        rules.AllowType = ExcelDataType.Date
        rules.PromptBoxTitle = "Enter Budget Start Date"
        rules.ShowPromptBox = True
        rules.PromptBoxText = "Budget Start Date"
        rules.IsPromptBoxVisible = True
        rules.ErrorBoxText = "Please enter a valid budget start date, which should be on or before the spending plan start date."
        rules.ErrorBoxTitle = "Invalid Budget Start Date"
        rules.ShowErrorBox = True
        rules.ShowPromptBox = True

        'Budget End Date
        rules = CELL_BUDGET_ENDDATE.DataValidation
        rules.AllowType = ExcelDataType.Date
        rules.PromptBoxTitle = "Enter Budget End Date"
        rules.ShowPromptBox = True
        rules.PromptBoxText = "Budget End Date"
        rules.IsPromptBoxVisible = True
        rules.ErrorBoxText = "Please enter a valid budget end date"
        rules.ErrorBoxTitle = "Invalid Budget End Date"
        rules.ShowErrorBox = True
        rules.ShowPromptBox = True
    End Sub

    ''' <summary>
    ''' Called only when there is no current budget. It unlocks the budget and plan dates and the
    ''' budget amount, but leaves the derived days count and the version locked.
    ''' </summary>
    Private Sub UnlockBudgetAndSpendingPlanDateCells()
        'Budget Effective Date
        UnlockCell(CELL_BUDGET_EFFECTIVEDATE)
        'Budget End Date
        UnlockCell(CELL_BUDGET_ENDDATE)
        'Budget Amount
        UnlockCell(CELL_BUDGETAMOUNT)
        'Spending PLan Start Date
        UnlockCell(CELL_SPENDINGPLAN_STARTDATE)
        'Spending PLan End Date
        UnlockCell(CELL_SPENDINGPLAN_ENDDATE)
    End Sub
    ''' <summary>
    ''' Clearing Locked has an effect only when the sheet is protected. The white fill and medium
    ''' black border mark the cell as editable for the user.
    ''' </summary>
    Private Sub UnlockCell(ByVal currCell As IRange)
        currCell.CellStyle.Locked = False
        currCell.CellStyle.Color = Color.White
        currCell.BorderAround(ExcelLineStyle.Medium, Color.Black)
    End Sub
    ''' <summary>
    ''' Used here for the FMSA and local program cells. Being Public Shared, it can style any range
    ''' without an instance.
    ''' </summary>
    Public Shared Sub SetHeaderStyle(ByVal cl As IRange)
        'Function to set style on cells that should be formatted like headers.
        cl.CellStyle.Font.Bold = True
        cl.CellStyle.Font.Size = 12
        cl.CellStyle.Font.FontName = "Arial"
    End Sub
    ''' <summary>
    ''' Font.Color takes an ExcelKnownColors palette index rather than an RGB value. The 20-point
    ''' row height gives room for the 14-point title.
    ''' </summary>
    Private Shared Sub SetPageTitleStyle(ByVal cl As IRange)
        cl.CellStyle.Font.Bold = True
        cl.CellStyle.Font.Color = ExcelKnownColors.Blue_Custom
        cl.CellStyle.Font.Size = 14
        cl.CellStyle.Font.FontName = "Arial"
        cl.RowHeight = 20
        'Uses the color index instead of RGB colors
    End Sub
    ''' <summary>
    ''' Centres and wraps the header text inside a medium black border so that long category names
    ''' fit their columns.
    ''' </summary>
    Public Shared Sub SetCategoryHeaderStyle(ByVal cl As IRange)
        'Function to set style on cells that should be formatted
        'to show the budget category headers.
        cl.CellStyle.Font.Bold = True
        cl.CellStyle.Font.Size = 10
        cl.CellStyle.Font.FontName = "Arial"
        cl.CellStyle.HorizontalAlignment = ExcelHAlign.HAlignCenter
        cl.CellStyle.WrapText = True
        cl.BorderAround(ExcelLineStyle.Medium, Color.Black)
    End Sub
    ''' <summary>
    ''' icol is a 0-based index into headerList, not a sheet column. The loop walks the headers from
    ''' left to right starting at column A and adds each ColumnSpan, so every [DisplayName] token
    ''' points at the first column of its header on currentRow. For example, take headers Date (span
    ''' 1), Hours (span 2) and Rate (span 1), with the formula "=[Hours]*[Rate]" on row 15. Hours
    ''' starts at column 2 and Rate at column 4, which gives "=B15*D15". Tokens that match no header
    ''' or name are left in the text.
    ''' </summary>
    Public Shared Function GetFormula(ByVal headerList As List(Of LookupTables.LuAdminBudgetCategoryHeader), _
        ByVal icol As Integer, ByVal currentRow As Integer, ByVal NamedRange As INames) As String
        'Finds the formula for the column icol.  This formula will be in terms
        ' of header names (if any).  Each header name t is replaced
        ' with the letter for the column containing the values for header t
        ' If there is no formula, "" is returned. 
        Dim iStartCol = 1        'Start in column A = 1
        Dim formula As String
        ' An empty Formula means the column is typed in by hand, so the caller gets "" and writes
        ' no formula.
        If headerList(icol).Formula = "" Then
            Return ""
        End If
        'Start with the original formula.
        formula = headerList(icol).Formula


        For i As Integer = 0 To headerList.Count - 1
            'Check for a formula reference to the header.
            '  if exists, replace it.
            formula = formula.Replace("[" & headerList(i).DisplayName & "]", _
                GetCellName(currentRow, iStartCol))
            ' The span is added after the replacement, so the current header uses its own starting
            ' column and the next header starts after it.
            iStartCol += headerList(i).ColumnSpan
        Next
        'Check named ranges and replace with values
        For i As Integer = 0 To NamedRange.Count - 1
            Dim n As IName = NamedRange.Item(i)
            ' A named-range token such as [DaysInSpendingPlan] is replaced by the name's Value
            ' text, which refers to the cell SetNew registered.
            formula = formula.Replace("[" & n.Name & "]", n.Value)
        Next

        Return formula
    End Function
    ''' <summary>
    ''' Guards a computed formula so it yields 0 until the row has a date of service. For example,
    ''' "=B15*D15" with the date-of-service header in column A becomes "=IF(A15&gt;0,B15*D15,0)".
    ''' Only the first date-of-service header found is used. Without one, the formula comes back
    ''' unchanged with its "=".
    ''' </summary>
    Public Shared Function WrapDateOfService(ByVal headerList As List(Of LookupTables.LuAdminBudgetCategoryHeader), ByVal icol As Integer, ByVal currentRow As Integer, ByVal originalFormula As String) As String
        Dim iStartCol As Integer = 1        'Start in column A = 1
        If originalFormula.Equals("") Then
            Return ""
        End If

        ' The leading "=" is removed so the formula can be nested inside IF. It is added back on
        ' the path with no date-of-service header.
        If originalFormula.StartsWith("=") Then
            'Remove the initial =
            originalFormula = originalFormula.Substring(1)
        End If
        ' {0} is filled by String.Format with the date-of-service cell address once that header is
        ' found.
        Dim formula As String = "=IF({0}>0," & originalFormula & ",0)"
        For i As Integer = 0 To headerList.Count - 1
            'If we hit a header that is a date of service
            ' then use that in the Format format
            If headerList(i).IsDateOfService Then
                Dim currFormula As String = GetCellName(currentRow, iStartCol)
                Return String.Format(formula, currFormula)

            End If
            ' The column count moves forward the same way as in GetFormula, so both methods map
            ' headers to the same columns.
            iStartCol += headerList(i).ColumnSpan
        Next
        ' If we are here, there wasn't a date of service header
        Return "=" & originalFormula
    End Function
    ''' <summary>
    ''' Chr(col + 64) relies on ASCII order, where 65 is "A". The row number is appended unchanged.
    ''' </summary>
    Public Shared Function GetCellName(ByVal rw As Integer, ByVal col As Integer) As String
        'Return the name of an Excel cell given the row and column numbers.
        ' Maps column 1 to "A" through column 26 to "Z" only. For example, row 14 and column 3
        ' give "C14". Column 27 and above do not produce a valid column name.
        GetCellName = Chr(col + 65 - 1) & rw.ToString
    End Function

End Class
