Namespace Budget

    ''' <summary>One cell of an expenditure report: a payment's value under a category heading in a sheet row.</summary>
    Public Class ExpenditureReportItem
        Public Property ExpenditureReportItemId As Integer
        Public Property SpendingPlanId As Integer
        Public Property BudgetCategoryHeaderId As Integer
        Public Property ItemValue As String
        ''' <summary>The sheet row, which joins a payment's items.</summary>
        Public Property ItemNumber As Integer
        Public Property DateModified As Date
        Public Property LastModified As String

        Public Shared Function GetNew() As ExpenditureReportItem
            Return New ExpenditureReportItem()
        End Function

        Public Sub Persist()
            Store.Put(Me, Function(i) i.ExpenditureReportItemId, Sub(i, id) i.ExpenditureReportItemId = id)
        End Sub

        Public Shared Function ListByCategoryHeader(ByVal spendingPlanId As Integer, ByVal budgetCategoryHeaderId As Integer) As List(Of ExpenditureReportItem)
            Return Store.All(Of ExpenditureReportItem)().Where(Function(i) i.SpendingPlanId = spendingPlanId AndAlso i.BudgetCategoryHeaderId = budgetCategoryHeaderId).OrderBy(Function(i) i.ItemNumber).ToList()
        End Function

        ''' <summary>Removes all the report items of the plan.</summary>
        Public Shared Function RemoveByID(ByVal spendingPlanId As Integer) As Boolean
            Return Store.Remove(Of ExpenditureReportItem)(Function(i) i.SpendingPlanId = spendingPlanId)
        End Function

        ''' <summary>Removes the plan's payments that have no date of service: they are no payment.</summary>
        Public Shared Function CleanUpIncompleteItems(ByVal spendingPlanId As Integer) As Boolean
            Dim items = Store.All(Of ExpenditureReportItem)().Where(Function(i) i.SpendingPlanId = spendingPlanId).Select(Function(i) (i.BudgetCategoryHeaderId, i.ItemNumber, i.ItemValue))
            Dim rows As List(Of Integer) = SpendingPlanItem.IncompleteRows(items, False, Function(headers) headers.FirstOrDefault(Function(h) h.IsDateOfService), Function(value) IsDate(value))
            Return Store.Remove(Of ExpenditureReportItem)(Function(i) i.SpendingPlanId = spendingPlanId AndAlso rows.Contains(i.ItemNumber))
        End Function
    End Class

End Namespace
