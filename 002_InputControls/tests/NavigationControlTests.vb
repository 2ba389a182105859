Imports System.Web.UI.WebControls
Imports Priverio.DataCore.Navigation
Imports Priverio.DataCore.UserSecurity
Imports Xunit

Public Class NavigationControlTests

    Private Shared Sub Summaries(ByVal page As ScenarioPage)
        Dim listed As New ValidationErrorSummary()
        page.Form.Controls.Add(listed)
        listed.Message = "Please correct these fields."
        listed.SetErrors(New ArrayList From {"Last Name is required.", "SSN is incomplete."})
        Dim lone As New ValidationErrorSummary()
        page.Form.Controls.Add(lone)
        lone.Width = Unit.Pixel(300)
        lone.Message = "One problem."
        lone.SetSingleError("Date is invalid.")
        Dim cleared As New ValidationErrorSummary()
        page.Form.Controls.Add(cleared)
        cleared.Message = "Saved."
        cleared.SetSingleError("Gone.")
        ' Clearing removes the error lines but keeps the message.
        cleared.ClearErrors()
        ' As markup sets them: before the summary is added to the page.
        Dim early As New ValidationErrorSummary With {.Message = "Set in markup.", .ImageURL = "images/alert.png", .ImageWidth = Unit.Pixel(16)}
        page.Form.Controls.Add(early)
    End Sub

    <Fact>
    Public Sub ValidationErrorSummaryListsTheMessageAndEachError()
        Dim html As String = PageHost.Render(AddressOf Summaries)
        ' Without a width the summary table is 500 wide; a set width is written with its unit, as
        ' in "300px".
        Assert.Contains("<table width='500' cellSpacing='0' cellPadding='5' align='center' border='0'><tr><td class='userAlertTitle'>User Message:</td>", html)
        Assert.Matches("<dt class='userAlertDT'><span class=""userAlert"">Please correct these fields.</span></dt><dd class='userAlertDD'><span class=""userAlertDD"">Last Name is required.</span></dd><dd class='userAlertDD'><span class=""userAlertDD"">SSN is incomplete.</span></dd></dl>", html)
        Assert.Matches("<table width='300px'.*>One problem.</span></dt><dd class='userAlertDD'><span class=""userAlertDD"">Date is invalid.</span></dd></dl>", html)
        Assert.Matches(">Saved.</span></dt></dl>", html)
        Assert.DoesNotContain("Gone.", html)
        Assert.Matches("<img src=""images/alert.png""[^>]*width:16px;[^>]*/><dl><dt class='userAlertDT'><span class=""userAlert"">Set in markup.</span>", html)
    End Sub

    ''' <summary>
    ''' Rows for the grid; the bound fields read Name and City by property name.
    ''' </summary>
    Private Class Row
        Public Property Name As String
        Public Property City As String
    End Class

    Private Shared Sub Grid(ByVal page As ScenarioPage)
        Dim grid As New ScrollingGridView()
        grid.ID = "people"
        grid.AutoGenerateColumns = False
        grid.AllowSorting = True
        grid.StatusText = "2 people"
        ' The table style in the assertions shows these colors as #777777, #C4CAD6 and Gray.
        grid.BorderColor = Drawing.Color.FromArgb(&H77, &H77, &H77)
        grid.HeaderStyle.BorderColor = Drawing.Color.Gray
        grid.HeaderStyle.BackColor = Drawing.Color.FromArgb(&HC4, &HCA, &HD6)
        Dim name As New BoundField With {.DataField = "Name", .HeaderText = "Name", .SortExpression = "Name"}
        name.HeaderStyle.Width = Unit.Pixel(100)
        name.ItemStyle.Width = Unit.Pixel(100)
        Dim city As New BoundField With {.DataField = "City", .HeaderText = "City"}
        city.HeaderStyle.Width = Unit.Pixel(150)
        city.ItemStyle.Width = Unit.Pixel(150)
        grid.Columns.Add(name)
        grid.Columns.Add(city)
        page.Form.Controls.Add(grid)
        grid.DataSource = {New Row With {.Name = "Ada", .City = "Paris"}, New Row With {.Name = "Bo", .City = "Rome"}}
        grid.DataBind()
    End Sub

    <Fact>
    Public Sub ScrollingGridViewWritesHeaderScrollingBodyAndFooter()
        ' The posted people_hidden value holds the scroll position, and the grid writes it back
        ' into its hidden input.
        Dim html As String = PageHost.Render(AddressOf Grid, "__EVENTTARGET=&people_hidden=120")
        Assert.Matches("<table class="""" summary="""" cellspacing=""0"" cellpadding=""-1"" align=""NotSet"" rules=""cols"" border=""1"" style=""border-color:#777777;border-style:Solid;border-collapse:collapse;"" id=""people"">", html)
        ' Only the Name column has a sort expression, so only its header is a link with the sort
        ' image.
        Assert.Matches("<tr class="""" valign=""top"" style=""background-color:#C4CAD6;border-color:Gray;""  ><th[^>]*><a[^>]*>Name <img src=""http://[^""]*/app/images/1x1.gif"" ALT=""sort column"" border=""0""></a></th><th[^>]*>City</th>", html)
        Assert.Contains("<tfoot><tr><td colspan=""2"" align=""right"" class=""statusLabel"">2 people</td></tr></tfoot>", html)
        ' Scrolling the body div writes its position into the hidden field, which the next post
        ' carries back.
        Assert.Contains("<div id=""people_div"" style=""height:200px;  overflow:auto;""  onscroll=""javascript:setHiddenFromScroll('people_hidden','people_div');"">", html)
        ' A zero-height copy of each header inside the scrolling body carries that column's width.
        Assert.Contains("<th class=""adminHiddenColumnStyle"" style=""width:150px; height:0px;""><div style=""height:0px; overflow:hidden;"">City</div></th>", html)
        Assert.Matches("<td[^>]*>Ada</td><td[^>]*>Paris</td>", html)
        Assert.Contains("<input type=""hidden"" id=""people_hidden"" name=""people_hidden"" value=""120"">", html)
    End Sub

    Private Shared Sub CaseTabs(ByVal page As ScenarioPage)
        For Each id As String In {"divNav", "tableNav", "wideNav"}
            Dim nav As New EditCaseSubNav()
            nav.ID = id
            nav.ShowPersonalInfo = True
            nav.ShowProgram = True
            nav.ShowSupportBroker = True
            nav.SelectedButton = EditCaseSubNav.BUTTON_PROGRAM
            ' The tabs named here are drawn in red; DisplayNameList shows "Personal" as "Personal
            ' Info".
            nav.InvalidTabs = "Personal,Support Broker"
            nav.DisplayNameList = New Hashtable From {{"Personal", "Personal Info"}}
            nav.UseTable = id = "tableNav"
            If id = "wideNav" Then
                ' wideNav turns on every extra tab, and its links use the subNavThird class.
                nav.ShowUserInfo = True : nav.ShowFinancial = True : nav.ShowFMSA = True : nav.ShowMedicalCareProvider = True
                nav.ShowParticipantRepInfo = True : nav.ShowLegalGuardianInfo = True : nav.ShowEmployeeInfo = True
            End If
            AddHandler nav.ChangeMenu, Sub() page.Report(id & " chose", nav.SelectedButton)
            page.Form.Controls.Add(nav)
        Next
    End Sub

    <Fact>
    Public Sub EditCaseSubNavShowsItsTabsAndPostsBackTheChosenOne()
        ' "%2b" decodes to "+", yet the tab is reported as "Support Broker", so the plus is read
        ' as a space.
        Dim html As String = PageHost.Render(AddressOf CaseTabs, "__EVENTTARGET=tableNav&__EVENTARGUMENT=Support%2bBroker")
        Assert.Contains("[tableNav chose=Support Broker]", html)
        Assert.Matches("<a id='linkPersonal' class=""subSecNav"" href=javascript:__doPostBack\('divNav',\s*'Personal'\)[^>]*><FONT COLOR=red>Personal Info</FONT></a>", html)
        ' The selected tab is drawn bold with no postback link.
        Assert.Matches("<B><a id='linkProgram' class=""subSecNav"" style=""position:relative; top:4px;"" >Program</a></B>", html)
        Assert.Matches("<td width=""80px"" align=""right"">.*<B><a id='linkSupportBroker' class=""subSecNav""><FONT COLOR=red>Support Broker</FONT></a></B></td>", html)
        Assert.Matches("<a id='linkPersonal' class=""subNavThird"" href=javascript:__doPostBack\('wideNav'", html)
        ' No notes tab is shown, so no link for it renders.
        Assert.DoesNotContain("linkNotes", html)
    End Sub

    Private Shared Sub FinancialTabs(ByVal page As ScenarioPage)
        For Each id As String In {"divNav", "tableNav"}
            Dim nav As New FinancialSubNav()
            nav.ID = id
            nav.ShowBudgetInfo = True
            nav.ShowViewSpendingPlan = True
            nav.ShowHistory = True
            nav.UseTable = id = "tableNav"
            AddHandler nav.ChangeMenu, Sub() page.Report(id & " chose", nav.SelectedButton)
            page.Form.Controls.Add(nav)
        Next
    End Sub

    <Fact>
    Public Sub FinancialSubNavLinksItsTabsAndMarksTheCurrentPage()
        ' The third argument is the current page, so View Spending Plan is drawn bold without a
        ' link even though History was chosen.
        Dim html As String = PageHost.Render(AddressOf FinancialTabs, "__EVENTTARGET=divNav&__EVENTARGUMENT=History", "SpendingPlanView.aspx")
        Assert.Contains("[divNav chose=History]", html)
        ' Tabs link straight to their pages rather than posting back.
        Assert.Matches("<a id='linkBudget' class=""subNav"" href=budget.aspx>Budget</a>", html)
        Assert.Matches("<B><a id='linkViewSpendingPlan' class=""subNav""[^>]*>View Spending Plan</a></B>", html)
        Assert.Matches("<a id='linkHistory' class=""subNavThird"" href=History.aspx>", html)
        Assert.Matches("<td align=""center""><B><a id='linkViewSpendingPlan' class=""subNavThird"">", html)
    End Sub

    Private Shared Function Items() As List(Of ToolbarItem)
        Return New List(Of ToolbarItem) From {
            New ToolbarItem With {.TagId = "Home", .HRef = "~/Home.aspx", .ImagePath = "~/images/48home.png", .ItemWidth = 113, .SpanOffset = 13, .Title = "Home", .Target = "_self", .AltTag = "Home"},
            New ToolbarItem With {.TagId = "Mail", .HRef = "~/Mail.aspx", .ImagePath = "~/images/48mail.png", .ItemWidth = 123, .SpanOffset = 10, .Title = "Notifications", .Target = "_self", .AltTag = "Mail"}}
    End Function

    Private Shared Sub Toolbars(ByVal page As ScenarioPage)
        ' The toolbar reads the signed-in user from the session.
        page.Session("CurrentUser") = New PRIVERIOUser With {.IsSingleParticipantUser = True}
        ' SelectedItem "mail" matches TagId "Mail" regardless of case; plainBar has no item list.
        Dim divBar As New ParticipantToolbar With {.ID = "divBar", .Itemlist = Items(), .SelectedItem = "mail"}
        Dim tableBar As New ParticipantToolbar With {.ID = "tableBar", .Itemlist = Items(), .UseTable = True}
        Dim plainBar As New ParticipantToolbar With {.ID = "plainBar"}
        page.Form.Controls.Add(divBar)
        page.Form.Controls.Add(tableBar)
        page.Form.Controls.Add(plainBar)
    End Sub

    <Fact>
    Public Sub ParticipantToolbarDrawsItsItemsWithTheSelectedOneEnlarged()
        Dim html As String = PageHost.Render(AddressOf Toolbars, page:="Home.aspx")
        ' The div bar's HTML is everything before the table bar's id.
        Dim divBar As String = html.Substring(0, html.IndexOf("id=""tableBar"""))
        ' The home image is enlarged too, on a page named Home.aspx, and the div bar draws no
        ' links.
        Assert.Contains("<img src=""/app/images/64home.png""", divBar)
        Assert.Matches("<img src=""/app/images/64mail.png""[^>]*left:135px;[^>]*/><span id=""spnMail"" style=""position:absolute; left:145px;[^""]*"" class=""navSelected"">Notifications</span>", divBar)
        Assert.DoesNotContain("href=", divBar)
        Assert.Contains("<table id=""toolbartable1""", html)
        Assert.Matches("src=""/app/images/64home.png""[^>]*>.*Logout</a></td></tr></table>", html)
        Assert.Contains("<a href=""/app/ChangePassword.aspx""", html)
        ' The bar given no items still draws a home image, from the /PRIVERIOWeb path.
        Assert.Contains("<img src=""/PRIVERIOWeb/images/64home.png""", html)
    End Sub

    <Fact>
    Public Sub ParticipantToolbarAtTheSiteRootLinksFromTheRootAndFindsItsPage()
        ' With the application at "/", links and images resolve from the site root.
        Dim html As String = PageHost.Render(AddressOf Toolbars, page:="Home.aspx", appPath:="/")
        Assert.Contains("<img src=""/images/64home.png""", html)
        Assert.Contains("<a href=""/ChangePassword.aspx""", html)
    End Sub

End Class
