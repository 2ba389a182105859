Namespace LookupTables

    ''' <summary>A category of a spending plan and an expenditure report; NumberOfLines 0 is a single amount.</summary>
    Public Class LuAdminBudgetCategory
        ''' <summary>
        ''' This key also sets the order that ListForSpendingPlan returns.
        ''' </summary>
        Public Property BudgetCategoryId As Integer
        Public Property DisplayName As String
        ''' <summary>The name on the expenditure report, where it differs from DisplayName.</summary>
        Public Property ExpenditureReportDisplayName As String
        Public Property NumberOfLines As Integer

        ''' <summary>
        ''' Returns every category sorted by BudgetCategoryId; no row is filtered out.
        ''' </summary>
        Public Shared Function ListForSpendingPlan() As List(Of LuAdminBudgetCategory)
            Return Store.All(Of LuAdminBudgetCategory)().OrderBy(Function(c) c.BudgetCategoryId).ToList()
        End Function
    End Class

    ''' <summary>
    ''' A column heading of a category. Formula names other headings and sheet names in brackets,
    ''' such as "=[Rate]*[Units]".
    ''' </summary>
    Public Class LuAdminBudgetCategoryHeader
        ''' <summary>
        ''' The id order is the column order, because ListByCategory sorts by this key.
        ''' </summary>
        Public Property BudgetCategoryHeaderId As Integer
        Public Property BudgetCategoryId As Integer
        Public Property DisplayName As String
        ''' <summary>
        ''' These defaults hold when the stored XML has no element for the field, because
        ''' XmlSerializer runs the initializers before it sets the values it finds.
        ''' </summary>
        Public Property ColumnSpan As Integer = 1
        Public Property IsInFormula As Boolean
        Public Property Formula As String = ""
        ''' <summary>"currency", "decimal", "integer", "date" or "".</summary>
        Public Property ItemFormat As String = ""
        Public Property IsDateOfService As Boolean
        Public Property IsTotalCostField As Boolean
        Public Property IsOnSpendingPlan As Boolean
        Public Property IsOnExpenditureReport As Boolean

        ''' <summary>The category's headings on the spending plan, or else on the expenditure report, in order.</summary>
        Public Shared Function ListByCategory(ByVal categoryId As Integer, ByVal forSpendingPlan As Boolean) As List(Of LuAdminBudgetCategoryHeader)
            ' Filters on one flag, chosen by forSpendingPlan. For example, category 2 has header 5
            ' (on the spending plan only) and header 7 (on both): true gives 5 then 7, and false
            ' gives 7 alone. A header on neither appears in no list.
            Return Store.All(Of LuAdminBudgetCategoryHeader)().Where(Function(h) h.BudgetCategoryId = categoryId AndAlso
                If(forSpendingPlan, h.IsOnSpendingPlan, h.IsOnExpenditureReport)).OrderBy(Function(h) h.BudgetCategoryHeaderId).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Its LookupIdAndDescription shows the ItemCode text, not ItemCodeId.
    ''' </summary>
    Public Class LuItemCode
        Implements ILookup

        Public Property ItemCodeId As Integer
        Public Property ItemCode As String
        Public Property Description As String

        Public Shared Function ListAll() As List(Of LuItemCode)
            ' Reads the file afresh on each call and keeps the stored order.
            Return Store.All(Of LuItemCode)()
        End Function

        Public Shared Function ListAllArrayList() As ArrayList
            Return New ArrayList(ListAll())
        End Function

        Public ReadOnly Property LookupDescription As String Implements ILookup.LookupDescription
            Get
                Return Description
            End Get
        End Property

        Public ReadOnly Property LookupIdAndDescription As String Implements ILookup.LookupIdAndDescription
            Get
                ' ItemCode "A1" with Description "Hours" gives "A1 - Hours".
                Return ItemCode & " - " & Description
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Follows the same pattern as LuItemCode, with ServiceCode as the code that is displayed.
    ''' </summary>
    Public Class LuServiceCode
        Implements ILookup

        Public Property ServiceCodeId As Integer
        Public Property ServiceCode As String
        Public Property Description As String

        Public Shared Function ListAll() As List(Of LuServiceCode)
            Return Store.All(Of LuServiceCode)()
        End Function

        Public Shared Function ListAllArrayList() As ArrayList
            Return New ArrayList(ListAll())
        End Function

        Public ReadOnly Property LookupDescription As String Implements ILookup.LookupDescription
            Get
                Return Description
            End Get
        End Property

        Public ReadOnly Property LookupIdAndDescription As String Implements ILookup.LookupIdAndDescription
            Get
                Return ServiceCode & " - " & Description
            End Get
        End Property
    End Class

End Namespace
