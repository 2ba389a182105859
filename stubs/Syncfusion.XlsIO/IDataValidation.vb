' Stand-in for Syncfusion.XlsIO's data validation: see ExcelEngine.vb. The rule is collected from
' its properties and written into the sheet when the workbook is saved.
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Public Class IDataValidation
    Private ReadOnly range As IRange

    Friend Sub New(ByVal range As IRange)
        Me.range = range
    End Sub

    Public Property AllowType As ExcelDataType
    Public Property CompareOperator As ExcelDataValidationComparisonOperator
    ''' <summary>With AllowType User: the list is the cells of DataRange.</summary>
    Public Property IsListInFormula As Boolean
    Public Property DataRange As IRange
    Public Property FirstDateTime As Date
    Public Property SecondDateTime As Date
    Public Property FirstFormula As String
    Public Property SecondFormula As String
    Public Property IsEmptyCellAllowed As Boolean
    Public Property IsSuppressDropDownArrow As Boolean
    Public Property PromptBoxTitle As String
    Public Property PromptBoxText As String
    Public Property ShowPromptBox As Boolean
    Public Property IsPromptBoxVisible As Boolean
    Public Property ErrorBoxTitle As String
    Public Property ErrorBoxText As String
    Public Property ShowErrorBox As Boolean

    Friend Sub Write()
        Dim sheet As ISheet = range.Worksheet.Sheet
        Dim helper As IDataValidationHelper = sheet.GetDataValidationHelper()
        Dim between As Boolean = CompareOperator = ExcelDataValidationComparisonOperator.Between
        Dim op As Integer = If(between, OperatorType.BETWEEN, OperatorType.GREATER_OR_EQUAL)
        Dim constraint As IDataValidationConstraint
        Select Case AllowType
            Case ExcelDataType.User
                ' In this stub a User rule without DataRange is dropped and nothing is written.
                ' Syncfusion, unlike this stub, can also take such a rule's list from ListOfValues
                ' or FirstFormula.
                If DataRange Is Nothing Then Return
                constraint = helper.CreateFormulaListConstraint(DataRange.Address)
            Case ExcelDataType.Date
                If FirstDateTime = Date.MinValue Then
                    ' No bounds given: any date.
                    op = OperatorType.GREATER_OR_EQUAL
                    FirstDateTime = New Date(1900, 1, 1)
                End If
                constraint = helper.CreateDateConstraint(op, DateFormula(FirstDateTime),
                    If(op = OperatorType.BETWEEN, DateFormula(SecondDateTime), Nothing), "m/d/yyyy")
            Case Else
                constraint = helper.CreateintConstraint(op, FirstFormula.TrimStart("="c),
                    If(op = OperatorType.BETWEEN, SecondFormula.TrimStart("="c), Nothing))
        End Select
        Dim rule As NPOI.SS.UserModel.IDataValidation = helper.CreateValidation(constraint, New CellRangeAddressList(
            range.Cells.Min(Function(c) c.RowIndex), range.Cells.Max(Function(c) c.RowIndex),
            range.Cells.Min(Function(c) c.ColumnIndex), range.Cells.Max(Function(c) c.ColumnIndex)))
        ' The file format holds titles of 32 characters and texts of 255 at most.
        rule.CreatePromptBox(Limit(PromptBoxTitle, 32), Limit(PromptBoxText, 255))
        rule.ShowPromptBox = ShowPromptBox OrElse IsPromptBoxVisible
        rule.CreateErrorBox(Limit(ErrorBoxTitle, 32), Limit(ErrorBoxText, 255))
        rule.ShowErrorBox = ShowErrorBox
        rule.EmptyCellAllowed = IsEmptyCellAllowed
        If AllowType = ExcelDataType.User Then
            ' The two formats read this flag the opposite way round.
            rule.SuppressDropDownArrow = IsSuppressDropDownArrow Xor TypeOf sheet Is NPOI.XSSF.UserModel.XSSFSheet
        End If
        sheet.AddValidationData(rule)
    End Sub

    Private Shared Function DateFormula(ByVal day As Date) As String
        Return String.Format("=DATE({0},{1},{2})", day.Year, day.Month, day.Day)
    End Function

    Private Shared Function Limit(ByVal text As String, ByVal length As Integer) As String
        If text Is Nothing Then Return ""
        Return If(text.Length > length, text.Substring(0, length), text)
    End Function
End Class
