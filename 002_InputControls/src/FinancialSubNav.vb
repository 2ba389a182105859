' Renders a horizontal sub-navigation bar of up to nine finance page links for an ASP.NET page, in
' either a positioned div layout or a table layout chosen by UseTable. The per-tab Show flags, the
' small-toolbar flag, display-name overrides and the invalid-tab string live in ViewState. Render
' hands this state to RenderDiv or RenderTable, which call WriteLine or WriteTableLine once per
' tab in a fixed order. Each label goes through GetDisplayName and is coloured red when its
' caption is in invalidTabsList. A tab becomes a bold anchor with no href when the request's own
' file name matches the tab's target page. invalidTabsList is rebuilt only when InvalidTabs is
' read or set, so it must be touched before rendering on a request for red tabs to appear.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections
Imports System.Web


''' <summary>
''' Designer markup template; {0} is replaced by the tag prefix registered for the control.
''' </summary>
<DefaultProperty("Text"), ToolboxData("<{0}:FinancialSubNav runat=server></{0}:FinancialSubNav>")> _
Public Class FinancialSubNav
    Inherits System.Web.UI.WebControls.WebControl
    Implements IPostBackEventHandler

    ''' <summary>
    ''' Backs Text; it is held in an instance field rather than ViewState, so a value set in code on
    ''' one request is not restored on the next unless it is set again, for example by the page
    ''' markup.
    ''' </summary>
    Dim textValue As String

    ''' <summary>
    ''' Threshold compared with VisibleTabCount in RenderTable; a count above it turns on small
    ''' buttons.
    ''' </summary>
    Const CSS_CLASS_CUTOFF As Integer = 9


    ''' <summary>
    ''' Tab captions. Each one serves as the default label, the key looked up in DisplayNameList,
    ''' the entry matched against InvalidTabs and, with spaces removed, the suffix of the link id.
    ''' They are Shared and writable, so a change here affects every instance in the application
    ''' domain.
    ''' </summary>
    Public Shared BUTTON_BUDGET As String = "Budget"
    Public Shared BUTTON_VWSPENDINGPLAN As String = "View Spending Plan"
    Public Shared BUTTON_SBSPENDINGPLAN As String = "Spending Plans"
    Public Shared BUTTON_GTSPENDINGPLAN As String = "Get Spending Plan"
    Public Shared BUTTON_VWMONTHLYSTMT As String = "View Monthly Statement"
    Public Shared BUTTON_SBMONTHLYSTMT As String = "Submit Monthly Statement"
    Public Shared BUTTON_GTMONTHLYSTMT As String = "Get Monthly Statement"
    Public Shared BUTTON_HISTORY As String = "History"
    Public Shared BUTTON_AFFIRMATIONS As String = "Affirmations"


    ''' <summary>
    ''' Caption strings parsed from InvalidTabs by SetInvalidTabsArray. It is Nothing until that
    ''' runs on the current request, and then no tab is drawn in red.
    ''' </summary>
    Public invalidTabsList As ArrayList

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property IsSmallToolbar() As Boolean
        Get

            ' Read from ViewState so the flag survives postbacks; False when never set.
            Return BooleanProperty("IsSmallToolbar", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("IsSmallToolbar") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property IsSmallFont() As Boolean
        Get

            Return BooleanProperty("IsSmallFont", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("IsSmallFont") = Value
        End Set
    End Property


    <Bindable(True), DefaultValue(""), Category("Appearance")>
    Property Text() As String
        Get

            Return textValue

        End Get
        Set(ByVal Value As String)
            textValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps a caption to its shown label. Captions containing "Monthly Statement" are checked
    ''' first, then "Spending Plan", and only that phrase is swapped. With DisplayNameList("Spending
    ''' Plan") = "Budget Plan", "Spending Plans" becomes "Budget Plans" and "Get Spending Plan"
    ''' becomes "Get Budget Plan". Other captions, such as "History", are replaced whole by an
    ''' exact-key lookup. A missing list or key leaves the caption as it is, since the Hashtable
    ''' indexer yields Nothing for an absent key.
    ''' </summary>
    Private Function GetDisplayName(ByVal inputValue As String) As String

        If Me.DisplayNameList Is Nothing Then Return inputValue

        If inputValue.Contains("Monthly Statement") Then
            If Me.DisplayNameList("Monthly Statement") Is Nothing Then Return inputValue
            Return inputValue.Replace("Monthly Statement", Me.DisplayNameList("Monthly Statement"))
        ElseIf inputValue.Contains("Spending Plan") Then
            If Me.DisplayNameList("Spending Plan") Is Nothing Then Return inputValue
            Return inputValue.Replace("Spending Plan", Me.DisplayNameList("Spending Plan"))
        Else
            If Me.DisplayNameList(inputValue) Is Nothing Then Return inputValue
            Return Me.DisplayNameList(inputValue)
        End If

    End Function


    ''' <summary>
    ''' Optional label overrides, keyed by whole caption or by the phrases "Monthly Statement" and
    ''' "Spending Plan". The table is kept in ViewState, so its contents must be serializable to
    ''' persist across postbacks.
    ''' </summary>
    Public Property DisplayNameList() As Hashtable
        Get

            Return Me.ViewState("displaynamelist")
        End Get
        Set(ByVal Value As Hashtable)
            Me.ViewState("displaynamelist") = Value
        End Set
    End Property


    ''' <summary>
    ''' Comma-separated captions of tabs to mark red, e.g. "Budget,History". Each entry must match a
    ''' caption exactly. The split does not trim, so "Budget, History" yields " History", which
    ''' matches no tab.
    ''' </summary>
    Public Property InvalidTabs() As String
        Get
            ' An unset or empty value returns "none" without rebuilding the list, because under VB
            ' string comparison an empty string equals Nothing.
            If Me.ViewState("InvalidTabs") = Nothing Then Return "none"

            ' Reading the property also rebuilds invalidTabsList, which is how the list gets
            ' filled on a request where InvalidTabs was not assigned.
            SetInvalidTabsArray()

            Return Me.ViewState("InvalidTabs").ToString

        End Get
        Set(ByVal Value As String)
            ' The value is stored first because SetInvalidTabsArray reads it back from ViewState
            ' rather than taking it as a parameter.
            Me.ViewState("InvalidTabs") = Value
            SetInvalidTabsArray()
        End Set
    End Property


    ''' <summary>
    ''' Each Show flag below decides whether its tab is drawn at all. All of them default to False,
    ''' so a tab appears only when its flag is explicitly set.
    ''' </summary>
    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowBudgetInfo() As Boolean
        Get
            Return BooleanProperty("ShowBudgetInfo", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowBudgetInfo") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowViewSpendingPlan() As Boolean
        Get
            Return BooleanProperty("ShowViewSpendingPlan", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowViewSpendingPlan") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowSubmitSpendingPlan() As Boolean
        Get
            Return BooleanProperty("ShowSubmitSpendingPlan", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowSubmitSpendingPlan") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowGetSpendingPlan() As Boolean
        Get
            Return BooleanProperty("ShowGetSpendingPlan", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowGetSpendingPlan") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowViewMonthlyStatement() As Boolean
        Get
            Return BooleanProperty("ShowViewMonthlyStatement", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowViewMonthlyStatement") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowSubmitMonthlyStatement() As Boolean
        Get
            Return BooleanProperty("ShowSubmitMonthlyStatement", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowSubmitMonthlyStatement") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowGetMonthlyStatement() As Boolean
        Get
            Return BooleanProperty("ShowGetMonthlyStatement", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowGetMonthlyStatement") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowHistory() As Boolean
        Get
            Return BooleanProperty("ShowHistory", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowHistory") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(False), Category("Appearance")>
    Property ShowAffirmations() As Boolean
        Get
            Return BooleanProperty("ShowAffirmations", False)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowAffirmations") = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Budget caption when unset or empty. The bold tab in rendering comes from the
    ''' request path, not from this value.
    ''' </summary>
    <Bindable(True), DefaultValue("Subproject"), Category("Appearance")>
    Property SelectedButton() As String
        Get
            If Me.ViewState("SelectedButton") = Nothing Then Return BUTTON_BUDGET
            Return Me.ViewState("SelectedButton").ToString
        End Get
        Set(ByVal Value As String)
            Me.ViewState("SelectedButton") = Value
        End Set
    End Property

    ''' <summary>
    ''' Raised by RaisePostBackEvent after SelectedButton has been updated.
    ''' </summary>
    Public Event ChangeMenu As EventHandler

    ''' <summary>
    ''' Splits the stored string on commas and keeps empty entries, so "Budget,,History" gives
    ''' "Budget", "" and "History". It requires ViewState("InvalidTabs") to be set, since it calls
    ''' ToString on it.
    ''' </summary>
    Private Sub SetInvalidTabsArray()
        Dim inputstring As String = Me.ViewState("InvalidTabs").ToString
        Dim x As Integer
        Dim CharSeparators() As Char = {","c}
        Dim tabNames() As String = inputstring.Split(CharSeparators)

        ' A new list on every call, so entries from an earlier value never linger after
        ' InvalidTabs changes.
        Me.invalidTabsList = New ArrayList()

        For x = 0 To tabNames.Length - 1
            Me.invalidTabsList.Add(tabNames(x))
        Next


    End Sub

    ''' <summary>
    ''' Div layout: an outer bar, a shadow image, then an inner div offset 128px. The inner div
    ''' holds a leading separator followed by each visible tab and its trailing separator, so n
    ''' visible tabs give n + 1 separators.
    ''' </summary>
    Protected Sub RenderDiv(ByVal output As HtmlTextWriter)
        Try

            Dim navclass As String = "subNav"
            ' Includes the trailing semicolon because it is written straight into the style
            ' attribute right after "height:".
            Dim navheight As String = "28px;"

            Dim IsSmallButtons As Boolean = False


            ' A small toolbar uses the subNavThird class, a 20px bar at top 63px and 15px-high
            ' separators. Otherwise the bar uses subNav and is 28px high at top 75px.
            If Me.IsSmallToolbar Then

                navclass = "subNavThird"
                navheight = "20px;"

                IsSmallButtons = True
            End If

            If Me.IsSmallToolbar Then
                IsSmallButtons = True
                output.Write("<div style=""position:relative; left:2px; top:63px; background-color: #C4CAD6; width:965px; height:")
            Else
                output.Write("<div style=""position:relative; left:2px; top:75px; background-color: #C4CAD6; width:965px; height:")
            End If


            output.Write(navheight)
            output.Write(" border-bottom-style:solid; border-bottom-color:Black; border-bottom-width:1px; z-index:0; "">")

            output.Write("<img src=""../images/subNavShadow.gif"" width=""965px"" alt=""Navigation shadow"" style=""position:absolute; left:0px; top:0px; z-index:1;""/>")
            output.Write("<div style=""position:relative; left:128px; top:0px; z-index:1"">")
            If IsSmallButtons Then
                output.Write("<img src=""../images/subNavSep.gif"" alt=""Navigation Separator"" style=""position:relative;top:5px;"" height=""15"" />")
            Else
                output.Write("<img src=""../images/subNavSep.gif"" alt=""Navigation Separator"" style=""position:relative;top:9px;"" />")
            End If
            ' Tabs always appear in this order whatever the flags are; a hidden tab writes nothing
            ' and leaves no gap.
            WriteLine(Me.ShowBudgetInfo, output, BUTTON_BUDGET, navclass, IsSmallButtons)
            WriteLine(Me.ShowViewSpendingPlan, output, BUTTON_VWSPENDINGPLAN, navclass, IsSmallButtons)
            WriteLine(Me.ShowSubmitSpendingPlan, output, BUTTON_SBSPENDINGPLAN, navclass, IsSmallButtons)
            WriteLine(Me.ShowGetSpendingPlan, output, BUTTON_GTSPENDINGPLAN, navclass, IsSmallButtons)
            WriteLine(Me.ShowViewMonthlyStatement, output, BUTTON_VWMONTHLYSTMT, navclass, IsSmallButtons)
            WriteLine(Me.ShowSubmitMonthlyStatement, output, BUTTON_SBMONTHLYSTMT, navclass, IsSmallButtons)
            WriteLine(Me.ShowGetMonthlyStatement, output, BUTTON_GTMONTHLYSTMT, navclass, IsSmallButtons)
            WriteLine(Me.ShowHistory, output, BUTTON_HISTORY, navclass, IsSmallButtons)
            WriteLine(Me.ShowAffirmations, output, BUTTON_AFFIRMATIONS, navclass, IsSmallButtons)
            output.Write("</div>")
            output.Write("</div>")

        Catch ex As Exception
            ' On an exception the message is written into the page in place of the rest of the
            ' bar; markup already written before the failure stays in the output.
            output.Write("error creating: ")
            output.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the set Show flags through GetInt, giving a value from 0 to 9. It is used only by
    ''' RenderTable, against CSS_CLASS_CUTOFF.
    ''' </summary>
    Private ReadOnly Property VisibleTabCount() As Integer
        Get
            Return GetInt(Me.ShowAffirmations) + GetInt(Me.ShowBudgetInfo) + GetInt(Me.ShowGetSpendingPlan) + GetInt(Me.ShowHistory) + _
                GetInt(Me.ShowSubmitSpendingPlan) + GetInt(Me.ShowViewMonthlyStatement) + GetInt(Me.ShowGetMonthlyStatement) + _
                GetInt(Me.ShowSubmitMonthlyStatement) + GetInt(Me.ShowViewSpendingPlan)
        End Get
    End Property

    Private Function GetInt(ByVal b As Boolean) As Integer

        If b Then Return 1
        Return 0

    End Function

    ''' <summary>
    ''' Writes one tab for the div layout and does nothing when bShow is False. The target page is
    ''' fixed per caption in the Select Case. If the current file name equals that page, the tab is
    ''' a bold anchor without href; otherwise it is a link to the page. Small buttons get a 1px
    ''' downward offset on the anchor and a 15px-high separator after it.
    ''' </summary>
    Private Sub WriteLine(ByVal bShow As Boolean, ByVal output As HtmlTextWriter, ByVal caption As String, ByVal className As String, ByVal isSmallButtons As Boolean)
        Dim displayname As String = GetDisplayName(caption)
        Dim currentPage As String
        Dim opentag As String
        Dim closetag As String
        ' Link id suffix: "Submit Monthly Statement" gives the id linkSubmitMonthlyStatement. Ids
        ' come from the caption, not the display name, so they stay the same when labels are
        ' overridden.
        Dim shortcaption As String = caption.Replace(" ", "").Replace(".", "")

        ' Matching uses the raw caption, so InvalidTabs entries must name captions such as "Get
        ' Monthly Statement", not overridden labels.
        If invalidTabsList IsNot Nothing AndAlso invalidTabsList.Contains(caption) Then
            opentag = "<FONT COLOR=red>"
            closetag = "</FONT>"
        Else
            opentag = ""
            closetag = ""
        End If

        If bShow Then

            Try
                ' Keeps the file name after the last slash. For "~/Finance/budget.aspx",
                ' LastIndexOf gives 9 and the length is 21, so Right keeps 21 - 10 = 11
                ' characters, "budget.aspx". If Page is unavailable, the Catch leaves an empty
                ' name and every tab renders as a link.
                currentPage = Right(Me.Page.AppRelativeVirtualPath, Len(Me.Page.AppRelativeVirtualPath) - (Me.Page.AppRelativeVirtualPath.LastIndexOf("/") + 1))
            Catch ex As Exception
                currentPage = ""
            End Try

            ' Compares caption values with the shared captions; RenderDiv passes those same
            ' fields, so each call lands on its own case.
            Select Case caption
                Case BUTTON_BUDGET

                    If currentPage = "budget.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write("style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=budget.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If
                Case BUTTON_VWSPENDINGPLAN

                    If currentPage = "SpendingPlanView.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=SpendingPlanView.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If


                Case BUTTON_SBSPENDINGPLAN
                    If currentPage = "SpendingPlanUpload.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=SpendingPlanUpload.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If


                Case BUTTON_GTSPENDINGPLAN
                    If currentPage = "SpendingPlanDownload.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=SpendingPlanDownload.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If


                Case BUTTON_VWMONTHLYSTMT
                    If currentPage = "ExpenditureReportView.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=ExpenditureReportView.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If


                Case BUTTON_SBMONTHLYSTMT
                    If currentPage = "ExpenditureReportUpload.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=ExpenditureReportUpload.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If

                Case BUTTON_GTMONTHLYSTMT
                    If currentPage = "ExpenditureReportDownload.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=ExpenditureReportDownload.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If

                Case BUTTON_HISTORY
                    If currentPage = "History.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=History.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If
                Case BUTTON_AFFIRMATIONS
                    If currentPage = "Affirmations.aspx" Then
                        output.Write("<B>")
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a></B>")
                    Else
                        output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=Affirmations.aspx")
                        If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                        output.Write(">")
                        output.Write(opentag)
                        output.Write(displayname)
                        output.Write(closetag)
                        output.Write("</a>")
                    End If
                ' A caption that matches no case gets a link to "." and skips the current-page
                ' check.
                Case Else

                    output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=.")
                    If isSmallButtons Then output.Write(" style=""position:relative; top:1px;"" ")
                    output.Write(">")
                    output.Write(opentag)
                    output.Write(displayname)
                    output.Write(closetag)
                    output.Write("</a>")
            End Select

            ' Trailing separator after each drawn tab, sized like the leading one written in
            ' RenderDiv.
            If isSmallButtons Then
                output.Write("<img src=""../images/subNavSep.gif"" alt=""Navigation Separator"" style=""position:relative;top:5px;"" height=""15"" />")
            Else
                output.Write("<img src=""../images/subNavSep.gif"" alt=""Navigation Separator"" style=""position:relative;top:9px;"" />")

            End If

        End If
    End Sub

    ' returns a boolean property of a given name and default value for unset values
    Private Function BooleanProperty(ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        ' get the property
        If Me.ViewState(sName) = Nothing Then
            ' Late-bound comparison treats a stored False as equal to Nothing, so a stored False
            ' also returns bDefault. Every caller passes False as the default, so the result is
            ' the same either way.
            Return bDefault
        Else
            Return CBool(Me.ViewState(sName))
        End If
    End Function

    ''' <summary>
    ''' Handles a postback aimed at this control. The argument is URL-decoded, so
    ''' "View+Spending+Plan" and "View%20Spending%20Plan" both become "View Spending Plan". It is
    ''' stored in SelectedButton before ChangeMenu fires, so handlers read the new value.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Me.SelectedButton = System.Web.HttpUtility.UrlDecode(eventArgument)
        RaiseEvent ChangeMenu(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Table layout: a 965px outer table with a shadow row above a coloured row. That row holds a
    ''' one-row inner table, and each visible tab adds a separator cell and a link cell to it.
    ''' </summary>
    Private Sub RenderTable(ByVal output As HtmlTextWriter)

        Dim className As String = "subNavThird"
        Dim IsSmallButtons As Boolean = False
        ' Passed ByRef to WriteTableLine, so the first visible tab, whichever it is, gets the
        ' 128px lead-in cell and every later one gets a 10px cell.
        Dim firstButton As Boolean = True

        ' With more visible tabs than CSS_CLASS_CUTOFF, the small-button flag is set.
        If Me.VisibleTabCount > CSS_CLASS_CUTOFF Then
            className = "subNavThird"
            IsSmallButtons = True
        End If

        output.Write("<div style=""border-bottom:1px solid;"">")


        output.Write("<table width=""965px"" cellpadding=""0"" cellspacing=""0"" border=""0"" >")
        output.Write("<tr style=""height:7px"" valign=""bottom""><td><img src=""../images/SubNavShadow.gif"" width=""965px"" alt="""" border=""0"" /></td></tr>")
        output.Write("<tr><td bgcolor=""#C4CAD6"" valign=""top"">")
        output.Write("<table cellpadding=""0"" cellspacing=""0"" border=""0"" >")

        output.Write("<tr style=""height:13px""  bgcolor=""#C4CAD6"">")
        ' Same fixed order and page targets as RenderDiv, but here the target is passed in as
        ' targetName instead of chosen by caption.
        WriteTableLine(Me.ShowBudgetInfo, output, BUTTON_BUDGET, className, IsSmallButtons, firstButton, "budget.aspx")
        WriteTableLine(Me.ShowViewSpendingPlan, output, BUTTON_VWSPENDINGPLAN, className, IsSmallButtons, firstButton, "SpendingPlanView.aspx")
        WriteTableLine(Me.ShowSubmitSpendingPlan, output, BUTTON_SBSPENDINGPLAN, className, IsSmallButtons, firstButton, "SpendingPlanUpload.aspx")
        WriteTableLine(Me.ShowGetSpendingPlan, output, BUTTON_GTSPENDINGPLAN, className, IsSmallButtons, firstButton, "SpendingPlanDownload.aspx")
        WriteTableLine(Me.ShowViewMonthlyStatement, output, BUTTON_VWMONTHLYSTMT, className, IsSmallButtons, firstButton, "ExpenditureReportView.aspx")
        WriteTableLine(Me.ShowSubmitMonthlyStatement, output, BUTTON_SBMONTHLYSTMT, className, IsSmallButtons, firstButton, "ExpenditureReportUpload.aspx")
        WriteTableLine(Me.ShowGetMonthlyStatement, output, BUTTON_GTMONTHLYSTMT, className, IsSmallButtons, firstButton, "ExpenditureReportDownload.aspx")
        WriteTableLine(Me.ShowHistory, output, BUTTON_HISTORY, className, IsSmallButtons, firstButton, "History.aspx")
        WriteTableLine(Me.ShowAffirmations, output, BUTTON_AFFIRMATIONS, className, IsSmallButtons, firstButton, "Affirmations.aspx")
        output.Write("</tr></table>")


        output.Write("</td></tr></table>")

        output.Write("</div>")

    End Sub


    ''' <summary>
    ''' Chooses the table layout in Render; unset means the div layout. The getter checks with Is
    ''' Nothing, so a stored False is read back through CBool.
    ''' </summary>
    Public Property UseTable() As Boolean
        Get
            If Me.ViewState("usetable") Is Nothing Then Return False
            Return CBool(Me.ViewState("usetable"))
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState("usetable") = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one tab as table cells for RenderTable and writes nothing for a hidden tab.
    ''' isFirstButton is left untouched for a hidden tab, so the next visible tab still gets the
    ''' wide lead-in cell. The tab is bold with no href when the current file name equals
    ''' targetName, e.g. History.aspx while on History.aspx. Red marking and link ids follow the
    ''' same rules as WriteLine.
    ''' </summary>
    Private Sub WriteTableLine(ByVal bShow As Boolean, ByVal output As HtmlTextWriter, ByVal caption As String, ByVal className As String, ByVal isSmallButtons As Boolean, ByRef isFirstButton As Boolean, ByVal targetName As String)
        Dim displayname As String = GetDisplayName(caption)
        Dim currentPage As String
        Dim opentag As String
        Dim closetag As String
        Dim shortcaption As String = caption.Replace(" ", "").Replace(".", "")

        If invalidTabsList IsNot Nothing AndAlso invalidTabsList.Contains(caption) Then
            opentag = "<FONT COLOR=red>"
            closetag = "</FONT>"
        Else
            opentag = ""
            closetag = ""
        End If


        If bShow Then
            Try
                ' Same file-name extraction as WriteLine; an empty name makes every tab a link.
                currentPage = Right(Me.Page.AppRelativeVirtualPath, Len(Me.Page.AppRelativeVirtualPath) - (Me.Page.AppRelativeVirtualPath.LastIndexOf("/") + 1))
            Catch ex As Exception
                currentPage = ""
            End Try

            If isFirstButton Then
                output.Write("<td width=""128px"" align=""right""><img src=""../images/subNavSep.gif"" height=""13px"" alt="""" /></td>")
                isFirstButton = False
            Else
                output.Write("<td width=""10px"" align=""right""><img src=""../images/subNavSep.gif"" height=""13px"" alt="""" /></td>")
            End If
            output.Write("<td align=""center"">")
            If currentPage = targetName Then
                output.Write("<B>")
                output.Write("<a id='link" & shortcaption & "' class=""" & className & """")
                output.Write(">")
                output.Write(opentag)
                output.Write(displayname)
                output.Write(closetag)
                output.Write("</a></B></td>")
            Else
                output.Write("<a id='link" & shortcaption & "' class=""" & className & """ href=" & targetName)
                output.Write(">")
                output.Write(opentag)
                output.Write(displayname)
                output.Write(closetag)
                output.Write("</a></td>")
            End If
            isFirstButton = False
        End If
    End Sub

    ''' <summary>
    ''' Overrides WebControl.Render without calling the base, so no wrapping tag or WebControl style
    ''' attributes are emitted; only the chosen layout's markup is written.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

        If Me.UseTable Then
            RenderTable(output)
        Else
            RenderDiv(output)
        End If

    End Sub


End Class
