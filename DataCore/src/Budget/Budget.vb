Imports System.Xml.Serialization
Imports Priverio.DataCore.LookupTables

Namespace Budget

    Public Class Budget
        Public Property BudgetId As Integer
        Public Property ParticipantId As Integer
        Public Property BudgetAmount As Double
        Public Property BudgetPeriodId As Integer
        Public Property EffectiveDate As Date
        Public Property ExpirationDate As Date
        Public Property DateModified As Date
        Public Property LastModified As String

        ''' <summary>Why the last Persist failed; empty when it did not.</summary>
        <XmlIgnore()> _
        Public Property ErrorMessage As String = ""

        <XmlIgnore()> _
        Public ReadOnly Property BudgetPeriodDescription As String
            Get
                Dim period As LuBudgetPeriod = LuBudgetPeriod.Retrieve(BudgetPeriodId)
                Return If(period Is Nothing, "", period.Description)
            End Get
        End Property

        Public Shared Function Retrieve(ByVal budgetId As Integer) As Budget
            Return Store.All(Of Budget)().FirstOrDefault(Function(b) b.BudgetId = budgetId)
        End Function

        Public Sub Persist()
            Store.Put(Me, Function(b) b.BudgetId, Sub(b, id) b.BudgetId = id)
        End Sub

        ''' <summary>
        ''' With onlyIfNew: when the participant already has a budget for the same dates, this takes
        ''' that budget's values instead of saving; else it saves itself as a new budget, leaving
        ''' DateModified as it was.
        ''' </summary>
        Public Sub Persist(ByVal onlyIfNew As Boolean)
            If Not onlyIfNew Then
                Persist()
                Return
            End If
            Dim stored As Budget = Store.All(Of Budget)().FirstOrDefault(Function(b) b.ParticipantId = ParticipantId AndAlso
                b.EffectiveDate = EffectiveDate AndAlso b.ExpirationDate = ExpirationDate)
            If stored Is Nothing Then
                BudgetId = 0
                Persist()
            Else
                BudgetId = stored.BudgetId
                BudgetAmount = stored.BudgetAmount
                BudgetPeriodId = stored.BudgetPeriodId
                DateModified = stored.DateModified
                LastModified = stored.LastModified
            End If
        End Sub

        Public Sub Remove()
            Store.Remove(Of Budget)(Function(b) b.BudgetId = BudgetId)
        End Sub
    End Class

    ''' <summary>The approved plan that an expenditure report is written for.</summary>
    Public Class ApprovedSpendingPlan
        Public Property SpendingPlanId As Integer
        Public Property BudgetId As Integer
        Public Property ParticipantId As Integer
        Public Property SpendingPlanStartDate As Date
        Public Property SpendingPlanEndDate As Date
        Public Property Version As Integer
    End Class

    Public Class FMSATaxRate
        Public Property FMSATaxRateId As Integer
        Public Property FMSAId As Integer
        Public Property TaxRate As Double
        Public Property EffectiveDate As Date

        ''' <summary>The FMSA's rate in force latest; a rate of 0 where it has none.</summary>
        Public Shared Function RetrieveMostCurrentByFmsaId(ByVal fmsaId As Integer) As FMSATaxRate
            Dim rate As FMSATaxRate = Store.All(Of FMSATaxRate)().Where(Function(r) r.FMSAId = fmsaId).OrderByDescending(Function(r) r.EffectiveDate).FirstOrDefault()
            Return If(rate, New FMSATaxRate With {.FMSAId = fmsaId})
        End Function
    End Class

    ''' <summary>How many columns the widest category takes: its headings' spans added up.</summary>
    Public Class ColumnCount
        Public Shared Function GetMaxSpendingPlanColumns() As Integer
            Return MaxColumns(True)
        End Function

        Public Shared Function GetMaxExpenditureReportColumns() As Integer
            Return MaxColumns(False)
        End Function

        Private Shared Function MaxColumns(ByVal forSpendingPlan As Boolean) As Integer
            Return LuAdminBudgetCategory.ListForSpendingPlan().Select(Function(c) LuAdminBudgetCategoryHeader.ListByCategory(c.BudgetCategoryId, forSpendingPlan).Sum(Function(h) h.ColumnSpan)).DefaultIfEmpty(0).Max()
        End Function
    End Class

End Namespace
