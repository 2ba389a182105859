Imports System.Globalization
Imports System.Xml.Serialization
Imports Priverio.DataCore.LookupTables

Namespace Budget

    Public Class SpendingPlan

        ''' <summary>
        ''' Outcomes of CheckDatesValid; the message argument is set on every result except Valid,
        ''' which leaves it as the caller passed it.
        ''' </summary>
        Public Enum DateValidationType
            Valid
            Invalid
            NeedsUserConfirmation
            ErrorMessage
            Warning
        End Enum

        Public Property SpendingPlanId As Integer
        Public Property BudgetId As Integer
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property Version As Integer
        Public Property SpendingPlanStatusId As Integer
        Public Property DateCreated As Date
        Public Property DateModified As Date
        Public Property CreatedBy As String
        Public Property LastModified As String

        ''' <summary>
        ''' Gives the plan's key under the name Id and is kept out of the XML form.
        ''' </summary>
        <XmlIgnore()> _
        Public ReadOnly Property Id As Integer
            Get
                Return SpendingPlanId
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when no stored plan has this id.
        ''' </summary>
        Public Shared Function Retrieve(ByVal spendingPlanId As Integer) As SpendingPlan
            Return Store.All(Of SpendingPlan)().FirstOrDefault(Function(p) p.SpendingPlanId = spendingPlanId)
        End Function

        ''' <summary>
        ''' Store.Put reads the plan's key through the first lambda and can write a key back through
        ''' the second.
        ''' </summary>
        Public Sub Persist()
            Store.Put(Me, Function(p) p.SpendingPlanId, Sub(p, id) p.SpendingPlanId = id)
        End Sub

        ''' <summary>
        ''' Removes only SpendingPlan records with this id; the plan's cells are SpendingPlanItem
        ''' records and are removed by SpendingPlanItem.RemoveByID.
        ''' </summary>
        Public Shared Function RemoveByID(ByVal spendingPlanId As Integer) As Boolean
            Return Store.Remove(Of SpendingPlan)(Function(p) p.SpendingPlanId = spendingPlanId)
        End Function

        ''' <summary>
        ''' Checks this plan's dates against the participant's stored plans and gives the version it
        ''' takes: the next version, with a question, when a plan has the same dates; an error when
        ''' the dates overlap another plan; version 1 otherwise.
        ''' </summary>
        Public Function CheckDatesValid(ByVal participantId As Integer, ByRef message As String, ByRef newVersion As Integer) As DateValidationType
            ' Set before any check so every return leaves a defined version; only the same-dates
            ' branch raises it above 1.
            newVersion = 1
            ' Equal start and end dates pass, so a one-day plan is allowed.
            If StartDate > EndDate Then
                message = "The spending plan starts after it ends."
                Return DateValidationType.Invalid
            End If
            ' A plan carries only BudgetId, so the participant's plans are found through its
            ' budgets; with no budgets the list is empty and the plan is Valid.
            Dim budgets As List(Of Integer) = Store.All(Of Budget)().Where(Function(b) b.ParticipantId = participantId).Select(Function(b) b.BudgetId).ToList()
            ' Leaving out this plan's own id keeps a stored plan from matching itself when it is
            ' checked again.
            Dim plans As List(Of SpendingPlan) = Store.All(Of SpendingPlan)().Where(Function(p) budgets.Contains(p.BudgetId) AndAlso p.SpendingPlanId <> SpendingPlanId).ToList()
            Dim same As List(Of SpendingPlan) = plans.Where(Function(p) p.StartDate = StartDate AndAlso p.EndDate = EndDate).ToList()
            ' Checked before overlap because identical dates also overlap; reversing the two
            ' checks would turn every new version into an error.
            If same.Count > 0 Then
                ' Example: stored plans with the same dates at versions 1 and 2 give newVersion 3.
                newVersion = same.Max(Function(p) p.Version) + 1
                message = String.Format("A spending plan for {0} - {1} exists already; this one will be saved as version {2}.",
                    StartDate.ToShortDateString(), EndDate.ToShortDateString(), newVersion)
                Return DateValidationType.NeedsUserConfirmation
            End If
            ' Ranges overlap when each starts on or before the other ends, so plans sharing only a
            ' boundary day conflict; only the first overlapping plan is named.
            Dim overlap As SpendingPlan = plans.FirstOrDefault(Function(p) p.StartDate <= EndDate AndAlso StartDate <= p.EndDate)
            If overlap IsNot Nothing Then
                message = String.Format("The dates {0} - {1} overlap the spending plan for {2} - {3}.",
                    StartDate.ToShortDateString(), EndDate.ToShortDateString(), overlap.StartDate.ToShortDateString(), overlap.EndDate.ToShortDateString())
                Return DateValidationType.ErrorMessage
            End If
            Return DateValidationType.Valid
        End Function

    End Class

    ''' <summary>One cell of a spending plan: the value under a category heading in a sheet row.</summary>
    Public Class SpendingPlanItem
        Public Property SpendingPlanItemId As Integer
        Public Property SpendingPlanId As Integer
        Public Property BudgetCategoryHeaderId As Integer
        ''' <summary>
        ''' Kept as the cell's text; CleanUpIncompleteItems reads amounts from it through Amount.
        ''' </summary>
        Public Property ItemValue As String
        ''' <summary>The sheet row, which joins a row's items.</summary>
        Public Property BudgetItemNumber As Integer

        Public Shared Function GetNew() As SpendingPlanItem
            Return New SpendingPlanItem()
        End Function

        Public Sub Persist()
            Store.Put(Me, Function(i) i.SpendingPlanItemId, Sub(i, id) i.SpendingPlanItemId = id)
        End Sub

        ''' <summary>
        ''' Ordered by sheet row so callers get the cells top to bottom.
        ''' </summary>
        Public Shared Function ListByCategoryHeader(ByVal spendingPlanId As Integer, ByVal budgetCategoryHeaderId As Integer) As List(Of SpendingPlanItem)
            Return Store.All(Of SpendingPlanItem)().Where(Function(i) i.SpendingPlanId = spendingPlanId AndAlso i.BudgetCategoryHeaderId = budgetCategoryHeaderId).OrderBy(Function(i) i.BudgetItemNumber).ToList()
        End Function

        ''' <summary>Removes all the plan's items.</summary>
        Public Shared Function RemoveByID(ByVal spendingPlanId As Integer) As Boolean
            Return Store.Remove(Of SpendingPlanItem)(Function(i) i.SpendingPlanId = spendingPlanId)
        End Function

        ''' <summary>Removes the plan's rows that hold no amount in their category's last column.</summary>
        Public Shared Function CleanUpIncompleteItems(ByVal spendingPlanId As Integer) As Boolean
            ' Projected to (heading, row, value) tuples so IncompleteRows serves both plan items
            ' and expenditure report items.
            Dim items = Store.All(Of SpendingPlanItem)().Where(Function(i) i.SpendingPlanId = spendingPlanId).Select(Function(i) (i.BudgetCategoryHeaderId, i.BudgetItemNumber, i.ItemValue))
            ' Each category's last heading is its key; a row survives only if that cell parses to
            ' a nonzero amount, so "$0.00", blank or "abc" all remove the row.
            Dim rows As List(Of Integer) = IncompleteRows(items, True, Function(headers) headers.Last(), Function(value) Amount(value) <> 0)
            Return Store.Remove(Of SpendingPlanItem)(Function(i) i.SpendingPlanId = spendingPlanId AndAlso rows.Contains(i.BudgetItemNumber))
        End Function

        ''' <summary>
        ''' TryParse leaves result at 0 on failure, so unparseable text counts as no amount; in
        ''' en-US "$1,250.00" gives 1250.
        ''' </summary>
        Private Shared Function Amount(ByVal value As String) As Decimal
            Dim result As Decimal
            Decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, result)
            Return result
        End Function

        ''' <summary>
        ''' The sheet rows of a plan's items (heading, row, value) whose category's key heading holds
        ''' no complete value.
        ''' </summary>
        Friend Shared Function IncompleteRows(ByVal items As IEnumerable(Of (Header As Integer, Row As Integer, Value As String)), ByVal forSpendingPlan As Boolean,
                ByVal keyHeader As Func(Of List(Of LuAdminBudgetCategoryHeader), LuAdminBudgetCategoryHeader), ByVal complete As Func(Of String, Boolean)) As List(Of Integer)
            Dim rows As New List(Of Integer)
            ' Only categories listed for spending plans are scanned, so items under other
            ' categories' headings never reach rows and are kept.
            For Each category As LuAdminBudgetCategory In LuAdminBudgetCategory.ListForSpendingPlan()
                Dim headers As List(Of LuAdminBudgetCategoryHeader) = LuAdminBudgetCategoryHeader.ListByCategory(category.BudgetCategoryId, forSpendingPlan)
                ' The count check avoids calling keyHeader on an empty list, where Last would
                ' throw; a key of Nothing skips the category.
                Dim key As LuAdminBudgetCategoryHeader = If(headers.Count = 0, Nothing, keyHeader(headers))
                If key Is Nothing Then Continue For
                Dim ids As List(Of Integer) = headers.Select(Function(h) h.BudgetCategoryHeaderId).ToList()
                ' Grouping by row is done per category, after keeping only this category's
                ' headings.
                For Each row In items.Where(Function(i) ids.Contains(i.Header)).GroupBy(Function(i) i.Row)
                    ' A row with no cell under the key heading fails Any and is added as
                    ' incomplete.
                    If Not row.Any(Function(i) i.Header = key.BudgetCategoryHeaderId AndAlso complete(i.Value)) Then rows.Add(row.Key)
                Next
            Next
            Return rows
        End Function
    End Class

End Namespace
