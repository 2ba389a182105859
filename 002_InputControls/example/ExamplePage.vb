Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports InputControls
Imports Priverio.DataCore.Navigation
Imports Priverio.DataCore.UserSecurity

''' <summary>
''' The code of case/Example.aspx: fills the controls as an application page would and shows what a
''' postback delivered.
''' </summary>
Public Class ExamplePage
    Inherits Page

    ''' <summary>
    ''' Lines gathered during the request; OnPreRender HTML-encodes each one and joins them with
    ''' &lt;br /&gt; into the results literal.
    ''' </summary>
    Private ReadOnly shown As New List(Of String)
    ''' <summary>
    ''' Grid rows keyed by name with the city as value; bound to the grid on every load, and
    ''' SortGrid binds an ordered copy of them.
    ''' </summary>
    Private ReadOnly people As New Dictionary(Of String, String) From {{"Bo", "Rome"}, {"Ada", "Paris"}}

    ''' <summary>
    ''' DirectCast throws InvalidCastException when the control found under this id is not a
    ''' GenericInputControl, and returns Nothing when FindControl finds nothing.
    ''' </summary>
    Private Function Field(ByVal id As String) As GenericInputControl
        Return DirectCast(FindControl(id), GenericInputControl)
    End Function

    ''' <summary>
    ''' Handlers are attached in Init on every request, so postback events that fire after Load
    ''' still reach them.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' A signed-in application keeps its user in the session.
        Session("CurrentUser") = New PRIVERIOUser With {.IsSingleParticipantUser = True}
        Dim toolbar As ParticipantToolbar = DirectCast(FindControl("toolbar"), ParticipantToolbar)
        toolbar.SelectedItem = "Home"
        toolbar.Itemlist = New List(Of ToolbarItem) From {
            New ToolbarItem With {.TagId = "Home", .HRef = "~/Home.aspx", .ImagePath = "~/images/48home.png", .ItemWidth = 113, .SpanOffset = 13, .Title = "Home", .Target = "_self", .AltTag = "Home"},
            New ToolbarItem With {.TagId = "Edit", .HRef = "~/case/Example.aspx", .ImagePath = "~/images/48folder_edit.png", .ItemWidth = 123, .SpanOffset = 0, .Title = "My File", .Target = "_self", .AltTag = "Edit"}}
        ' Each handler records the tab the sub-navigation reports as chosen after its postback
        ' event.
        AddHandler DirectCast(FindControl("caseNav"), EditCaseSubNav).ChangeMenu, Sub(sender, args) shown.Add("Tab chosen: " & DirectCast(sender, EditCaseSubNav).SelectedButton)
        AddHandler DirectCast(FindControl("financialNav"), FinancialSubNav).ChangeMenu, Sub(sender, args) shown.Add("Financial tab chosen: " & DirectCast(sender, FinancialSubNav).SelectedButton)
        AddHandler DirectCast(FindControl("grid"), ScrollingGridView).Sorting, AddressOf SortGrid
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        Dim caseNav As EditCaseSubNav = DirectCast(FindControl("caseNav"), EditCaseSubNav)
        ' The display names, the error list and the grid binding below are set on every request,
        ' not only the first.
        caseNav.DisplayNameList = New Hashtable From {{"Personal", "Personal Info"}}
        Dim summary As ValidationErrorSummary = DirectCast(FindControl("summary"), ValidationErrorSummary)
        summary.SetErrors(New ArrayList From {"Last Name is required.", "The SSN needs 9 digits."})
        ' Lists and starting values are set only on the first request, so on a postback
        ' OnPreRender reports what the fields hold then rather than these defaults.
        If Not IsPostBack Then
            Bind(Field("county"), {"Choose...", "Adams", "Brown"})
            Bind(Field("gender"), {"Not given", "Female", "Male"})
            Bind(Field("months"), {"January", "February", "March"})
            Field("caseNumber").Value = "A-1042"
            Field("ssn").Value = "123456789"
        End If
        Dim grid As ScrollingGridView = DirectCast(FindControl("grid"), ScrollingGridView)
        grid.StatusText = "2 rows"
        grid.DataSource = people
        grid.DataBind()
    End Sub

    ''' <summary>A grid bound to a plain list leaves sorting to its page: the rows are ordered by the chosen column and bound again.</summary>
    Private Sub SortGrid(ByVal sender As Object, ByVal e As GridViewSortEventArgs)
        Dim grid As ScrollingGridView = DirectCast(sender, ScrollingGridView)
        ' DataBinder.Eval reads the named property of each KeyValuePair, so "Key" orders by name
        ' (Ada, Bo) and "Value" by city (Paris, Rome); an expression that names neither property
        ' throws.
        grid.DataSource = people.OrderBy(Function(row) DataBinder.Eval(row, e.SortExpression)).ToList()
        grid.DataBind()
        shown.Add("Sorted by " & e.SortExpression)
    End Sub

    Private Shared Sub Bind(ByVal field As GenericInputControl, ByVal texts As String())
        ' Each text's position becomes its value: "Choose..." gets "0", "Adams" gets "1" and
        ' "Brown" gets "2"; the two field names below point the binding at the Text and Value
        ' properties of ListItem.
        field.DataSource = texts.Select(Function(text, index) New ListItem(text, index.ToString())).ToList()
        field.DataTextField = "Text"
        field.DataValueField = "Value"
        field.DataBind()
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        ' Only a postback has posted values worth showing, so on the first request the results
        ' hold just what the event handlers added.
        If IsPostBack Then
            For Each id As String In {"lastName", "active", "county", "gender", "months", "born", "ssn", "phone"}
                shown.Add(id & " = " & Field(id).Value)
            Next
            ' Controls(0) is the child the field built for its control type; this cast fails if
            ' the ssn field uses another type.
            shown.Add("SSN valid: " & DirectCast(Field("ssn").Controls(0), SSNInputControl).Validate())
            shown.Add("Phone valid: " & DirectCast(Field("phone").Controls(0), PhoneInputControl).Validate())
        End If
        ' Encoding each line before joining keeps posted text from adding markup to the page.
        DirectCast(FindControl("results"), Literal).Text = String.Join("<br />", shown.Select(Function(line) HttpUtility.HtmlEncode(line)))
    End Sub

End Class
