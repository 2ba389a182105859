' Renders a case-editing sub-navigation bar of up to fourteen caption tabs as server-control
' markup, and turns clicks on those tabs into a ChangeMenu event. A tab appears only when its Show
' flag in ViewState is set. Render picks a div or table layout from UseTable, and both layouts
' walk the tabs in the same fixed order through WriteLine or WriteTableLine. An unselected tab
' posts back its URL-encoded caption; RaisePostBackEvent decodes it into SelectedButton and raises
' ChangeMenu, so the next render shows that tab bold and unlinked. InvalidTabs and DisplayNameList
' change how captions look, and when more than CSS_CLASS_CUTOFF tabs are visible, smaller classes
' and offsets are used.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports DataCore


<DefaultProperty("Text"), ToolboxData("<{0}:EditCaseSubNav runat=server></{0}:EditCaseSubNav>")> _
Public Class EditCaseSubNav
    Inherits WebControl
    Implements IPostBackEventHandler
    Dim textValue As String
    ''' <summary>
    ''' Threshold on VisibleTabCount. With ten or more visible tabs (10 &gt; 9), both layouts switch
    ''' to the subNavThird class; with nine or fewer they keep subSecNav.
    ''' </summary>
    Const CSS_CLASS_CUTOFF As Integer = 9
    ''' <summary>
    ''' Each caption also serves as an element id (with spaces and dots stripped), a postback
    ''' argument, an InvalidTabs entry and a DisplayNameList key, so renaming a caption changes all
    ''' of these at once.
    ''' </summary>
    Public Const BUTTON_AFFIRMATIONS As String = "Affirmations"
    Public Const BUTTON_DOCUMENTS As String = "Documents"

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property IsSmallToolbar() As Boolean
        Get
            ' An unset flag reads as False, so a new control shows no tabs until the page turns
            ' them on.
            Return BooleanProperty("IsSmallToolbar", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("IsSmallToolbar") = value
        End Set
    End Property

    ''' <summary>
    ''' The value is held only in a field, not in ViewState, so a value set before one request is
    ''' gone after the postback unless the page sets it again.
    ''' </summary>
    <Bindable(True), Category("Appearance"), DefaultValue("")> _
        Public Property Text() As String
        Get
            Return textValue
        End Get
        Set(ByVal value As String)
            textValue = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the constants above, these are shared, writable fields: assigning one changes the
    ''' caption for every instance of the control in the process, including the value a postback
    ''' must match.
    ''' </summary>
    Public Shared BUTTON_PERSONAL As String = "Personal"
    Public Shared BUTTON_PROGRAM As String = "Program"
    Public Shared BUTTON_USERINFO As String = "User Info"
    Public Shared BUTTON_FINANCIAL As String = "Financial"
    Public Shared BUTTON_FMSA As String = "FMSA"
    Public Shared BUTTON_SUPPORTBROKER As String = "Support Broker"
    Public Shared BUTTON_MEDICAL As String = "Medical Provider"
    Public Shared BUTTON_PARTICIPANTREP As String = "Participant Rep"
    Public Shared BUTTON_LEGALGUARDIAN As String = "Legal Guardian"
    Public Shared BUTTON_EMPLOYEE As String = "Employee"
    Public Shared BUTTON_CASENOTES As String = "Notes"
    Public Shared BUTTON_ASSESSMENTS As String = "Assessments"

    ''' <summary>
    ''' Maps an internal caption to the text shown on the tab. A missing map, or a key with no
    ''' entry, falls back to the caption itself. Only the shown text changes; ids and postback
    ''' arguments still use the caption.
    ''' </summary>
    Private Function GetDisplayName(ByVal inputValue As String) As String
        If DisplayNameList Is Nothing Then
            Return inputValue
        End If
        If DisplayNameList.Item(inputValue) Is Nothing Then
            Return inputValue
        End If
        Return CStr(DisplayNameList.Item(inputValue))
    End Function


    ''' <summary>
    ''' Kept in ViewState, so the Hashtable and its values must be serializable to survive
    ''' postbacks. Keys must be the exact caption strings.
    ''' </summary>
    Public Property DisplayNameList() As Hashtable
        Get
            Return DirectCast(ViewState("displaynamelist"), Hashtable)
        End Get
        Set(ByVal value As Hashtable)
            ViewState("displaynamelist") = value
        End Set
    End Property

    ''' <summary>
    ''' Filled only by SetInvalidTabsArray, which runs when InvalidTabs is set or read. After a
    ''' postback this field starts as Nothing even though ViewState still holds the list, so the red
    ''' marking appears only if the page touches InvalidTabs before Render.
    ''' </summary>
    Public invalidTabsList As System.Collections.ArrayList
    ''' <summary>
    ''' Comma-separated captions to mark in red. An unset value reads as "none", which matches no
    ''' caption.
    ''' </summary>
    Public Property InvalidTabs() As String
        Get
            ' Comparing the ViewState object with = Nothing uses late-bound equality, so an empty
            ' string also counts as unset here.
            If ViewState.Item("InvalidTabs") = Nothing Then
                Return "none"
            End If
            ' Reading the property also rebuilds invalidTabsList, which is one way a page can
            ' restore the marking after a postback.
            SetInvalidTabsArray()
            Return ViewState.Item("InvalidTabs").ToString
        End Get
        Set(ByVal value As String)
            ViewState.Item("InvalidTabs") = value
            SetInvalidTabsArray()
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
        Public Property ShowPersonalInfo() As Boolean
        Get
            Return BooleanProperty("ShowPersonalInfo", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowPersonalInfo") = value
        End Set
    End Property
    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
        Public Property ShowFinancial() As Boolean
        Get
            Return BooleanProperty("ShowFinancial", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowFinancial") = value
        End Set
    End Property
    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
        Public Property ShowProgram() As Boolean
        Get
            Return BooleanProperty("ShowProgram", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowProgram") = value
        End Set
    End Property
   

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
  Public Property ShowMedicalCareProvider() As Boolean
        Get
            Return BooleanProperty("ShowMedicalCareProvider", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowMedicalCareProvider") = value
        End Set
    End Property
    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowParticipantRepInfo() As Boolean
        Get
            Return BooleanProperty("ShowParticipantRepInfo", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowParticipantRepInfo") = value
        End Set
    End Property
    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
     Public Property ShowAffirmations() As Boolean
        Get
            Return BooleanProperty("ShowAffirmations", False)
        End Get
        Set(ByVal Value As Boolean)
            ViewState.Item("ShowAffirmations") = Value
        End Set
    End Property


    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowFMSA() As Boolean
        Get
            Return BooleanProperty("ShowFMSA", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowFMSA") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowSupportBroker() As Boolean
        Get
            Return BooleanProperty("ShowSupportBroker", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowSupportBroker") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowLegalGuardianInfo() As Boolean
        Get
            Return BooleanProperty("ShowLegalGuardianInfo", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowLegalGuardianInfo") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowEmployeeInfo() As Boolean
        Get
            Return BooleanProperty("ShowEmployeeInfo", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowEmployeeInfo") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowCaseNotes() As Boolean
        Get
            Return BooleanProperty("ShowCaseNotes", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowCaseNotes") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowDocuments() As Boolean
        Get
            Return BooleanProperty("ShowDocuments", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowDocuments") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowAssessments() As Boolean
        Get
            Return BooleanProperty("ShowAssessments", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowAssessments") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue(False)> _
    Public Property ShowUserInfo() As Boolean
        Get
            Return BooleanProperty("ShowUserInfo", False)
        End Get
        Set(ByVal value As Boolean)
            ViewState.Item("ShowUserInfo") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance"), DefaultValue("Subproject")> _
        Public Property SelectedButton() As String
        Get
            ' An unset or empty value falls back to the Personal tab, so Personal is drawn as
            ' selected until a postback or the page picks another tab.
            If ViewState.Item("SelectedButton") = Nothing Then
                Return BUTTON_PERSONAL
            End If
            Return ViewState.Item("SelectedButton").ToString()
        End Get
        Set(ByVal value As String)
            ViewState.Item("SelectedButton") = value
        End Set
    End Property


    'event the ASPX page registers on the NavBox object - raised when 
    ' PostBack is invoked (i.e. user clicks on the button ...)
    Public Event ChangeMenu As EventHandler

    ''' <summary>
    ''' Splits on commas without trimming. "Personal,Financial" gives two matching entries, but
    ''' "Personal, Financial" yields " Financial", which Contains never matches against the caption.
    ''' </summary>
    Private Sub SetInvalidTabsArray()
        Dim s As String = ViewState.Item("InvalidTabs").ToString
        Dim tabNames() As String = s.Split(New Char() {","c})
        ' A new list is built each time, so entries from an earlier value never linger.
        invalidTabsList = New System.Collections.ArrayList()
        Dim i As Integer = 0
        While i < tabNames.Length
            invalidTabsList.Add(tabNames(i))
            i = i + 1
        End While
    End Sub

    ''' <summary>
    ''' UseTable chooses the layout. Both layouts emit the same tabs in the same order and differ
    ''' only in markup and separator placement.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

        If UseTable Then
            RenderTable(output)
        Else
            RenderDiv(output)
        End If
    End Sub

    ''' <summary>
    ''' Positioned-div layout. A leading separator image is written before the tabs, and WriteLine
    ''' appends one after each visible tab, so separators bracket every tab.
    ''' </summary>
    Private Sub RenderDiv(ByVal output As System.Web.UI.HtmlTextWriter)
        ' Any exception while writing is caught and its message written into the page instead of
        ' failing the request. Markup already written stays, so the output can be a partial bar.
        Try
            Dim defaultClass As String = "subSecNav"
            Dim defaultHegt As String = "28px;"
            Dim defaultDivider As String = "<div style=""position:relative; left:128px; top:-2px;"">"
            Dim defaultImg As String = "<img src=""../images/subNavSep.gif""  alt=""Navigation Separator"" style=""position:relative;top:11px;"" />"
            Dim bSmallSubNav As Boolean = False
            ' Example: ten visible tabs gives 10 > 9, so the height drops from 28px to 20px, the
            ' inner div moves from top -2px to 0px, and separators sit at 2px instead of 11px.
            If VisibleTabCount > CSS_CLASS_CUTOFF Then
                defaultClass = "subNavThird"
                defaultHegt = "20px;"
                defaultDivider = "<div style=""position:relative; left:128px; top:0px;"">"
                defaultImg = "<img src=""../images/subNavSep.gif""  alt=""Navigation Separator"" style=""position:relative;top:2px;"" />"
                bSmallSubNav = True
            End If
            If IsSmallToolbar Then
                output.Write("<div style=""position:relative; left:2px; top:0px; background-color: #C4CAD6; width:965px; height:")
            Else
                output.Write("<div style=""position:relative; left:2px; top:0px; background-color: #C4CAD6; width:965px; height:")
            End If
            ' The height is appended inside the open style attribute, so defaultHegt carries its
            ' own trailing semicolon.
            output.Write(defaultHegt)
            output.Write(" border-bottom-style:solid; border-bottom-color:Black; border-bottom-width:1px; z-index:0; "">")

            ' The shadow image is absolutely positioned at z-index 1 over the bar, which sits at
            ' z-index 0.
            output.Write("<img src=""../images/subNavShadow.gif"" width=""965px"" alt=""Navigation shadow"" style=""position:absolute; left:0px; top:0px; z-index:1;""/>")
            output.Write(defaultDivider)
            output.Write(defaultImg)
            ' The order of these calls fixes the left-to-right order of the tabs. RenderTable
            ' repeats the same order and must be kept in step.
            WriteLine(ShowPersonalInfo, output, BUTTON_PERSONAL, defaultClass, bSmallSubNav)
            WriteLine(ShowProgram, output, BUTTON_PROGRAM, defaultClass, bSmallSubNav)
            WriteLine(ShowUserInfo, output, BUTTON_USERINFO, defaultClass, bSmallSubNav)
            WriteLine(ShowFinancial, output, BUTTON_FINANCIAL, defaultClass, bSmallSubNav)
            WriteLine(ShowFMSA, output, BUTTON_FMSA, defaultClass, bSmallSubNav)
            WriteLine(ShowSupportBroker, output, BUTTON_SUPPORTBROKER, defaultClass, bSmallSubNav)
            WriteLine(ShowMedicalCareProvider, output, BUTTON_MEDICAL, defaultClass, bSmallSubNav)
            WriteLine(ShowParticipantRepInfo, output, BUTTON_PARTICIPANTREP, defaultClass, bSmallSubNav)
            WriteLine(ShowLegalGuardianInfo, output, BUTTON_LEGALGUARDIAN, defaultClass, bSmallSubNav)
            WriteLine(ShowEmployeeInfo, output, BUTTON_EMPLOYEE, defaultClass, bSmallSubNav)
            WriteLine(ShowCaseNotes, output, BUTTON_CASENOTES, defaultClass, bSmallSubNav)
            WriteLine(ShowAffirmations, output, BUTTON_AFFIRMATIONS, defaultClass, bSmallSubNav)
            WriteLine(ShowDocuments, output, BUTTON_DOCUMENTS, defaultClass, bSmallSubNav)
            WriteLine(ShowAssessments, output, BUTTON_ASSESSMENTS, defaultClass, bSmallSubNav)
            ' Closes the inner divider div and then the outer bar div.
            output.Write("</div>")
            output.Write("</div>")
        Catch ex As Exception
            output.Write("error creating: ")
            output.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Nested-table layout. An outer 965px table holds a shadow row and a coloured row; that row
    ''' contains an inner table whose single row receives a separator cell and a caption cell for
    ''' each visible tab. In this layout, only the CSS class changes at the cutoff.
    ''' </summary>
    Private Sub RenderTable(ByVal output As System.Web.UI.HtmlTextWriter)
        Dim defaultClass As String = "subSecNav"
        Dim bSmallSubNav As Boolean = False
        ' Passed ByRef, so the first visible tab, wherever it falls in the order, gets the wide
        ' leading separator cell and clears the flag for the rest.
        Dim firstButton As Boolean = True
        If VisibleTabCount > CSS_CLASS_CUTOFF Then
            defaultClass = "subNavThird"
            bSmallSubNav = True
        End If

        output.Write("<div style=""border-bottom:1px solid;"">")
        output.Write("<table width=""965px"" cellpadding=""0"" cellspacing=""0"" border=""0"" >")
        output.Write("<tr style=""height:7px"" valign=""bottom""><td><img src=""../images/SubNavShadow.gif"" width=""965px"" alt="""" border=""0"" /></td></tr>")
        output.Write("<tr><td bgcolor=""#C4CAD6"" valign=""top"">")
        output.Write("<table cellpadding=""0"" cellspacing=""0"" border=""0"" >")
        output.Write("<tr style=""height:13px""  bgcolor=""#C4CAD6"">")

        WriteTableLine(ShowPersonalInfo, output, BUTTON_PERSONAL, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowProgram, output, BUTTON_PROGRAM, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowUserInfo, output, BUTTON_USERINFO, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowFinancial, output, BUTTON_FINANCIAL, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowFMSA, output, BUTTON_FMSA, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowSupportBroker, output, BUTTON_SUPPORTBROKER, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowMedicalCareProvider, output, BUTTON_MEDICAL, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowParticipantRepInfo, output, BUTTON_PARTICIPANTREP, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowLegalGuardianInfo, output, BUTTON_LEGALGUARDIAN, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowEmployeeInfo, output, BUTTON_EMPLOYEE, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowCaseNotes, output, BUTTON_CASENOTES, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowAffirmations, output, BUTTON_AFFIRMATIONS, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowDocuments, output, BUTTON_DOCUMENTS, defaultClass, bSmallSubNav, firstButton)
        WriteTableLine(ShowAssessments, output, BUTTON_ASSESSMENTS, defaultClass, bSmallSubNav, firstButton)
        output.Write("</tr></table>")
        output.Write("</td></tr></table>")
        output.Write("</div>")
    End Sub


    ''' <summary>
    ''' A missing ViewState entry reads as False, so the div layout is the default.
    ''' </summary>
    Public Property UseTable() As Boolean
        Get
            If ViewState("usetable") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("usetable"))
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("usetable") = value
        End Set
    End Property

    ''' <summary>
    ''' Adds one for each enabled flag in the sum below, via GetInt. It drives the size choice in
    ''' both layouts and IsSmallFont; for example, eleven flags on gives 11.
    ''' </summary>
    Private ReadOnly Property VisibleTabCount() As Integer
        Get
            Return GetInt(ShowCaseNotes) + _
            GetInt(ShowEmployeeInfo) + _
            GetInt(ShowAssessments) + _
            GetInt(ShowFinancial) + _
            GetInt(ShowFMSA) + _
            GetInt(ShowLegalGuardianInfo) + _
            GetInt(ShowMedicalCareProvider) + _
            GetInt(ShowParticipantRepInfo) + _
            GetInt(ShowPersonalInfo) + _
            GetInt(ShowProgram) + _
            GetInt(ShowSupportBroker) + _
            GetInt(ShowUserInfo) + GetInt(ShowDocuments)
        End Get
    End Property

    ''' <summary>
    ''' Exposes the same cutoff test the renderers use, so a page can match its own styling to the
    ''' bar.
    ''' </summary>
    Public ReadOnly Property IsSmallFont() As Boolean
        Get
            If VisibleTabCount > CSS_CLASS_CUTOFF Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Private Function GetInt(ByVal b As Boolean) As Integer
        If b Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Writes nothing for a hidden tab. A visible tab becomes an anchor with id "link" plus the
    ''' caption without spaces or dots ("Support Broker" gives linkSupportBroker). It is wrapped in
    ''' red FONT tags when listed in invalidTabsList and followed by a trailing separator image.
    ''' </summary>
    Private Sub WriteLine(ByVal bShow As Boolean, ByVal output As System.Web.UI.HtmlTextWriter, _
        ByVal caption As String, ByVal className As String, ByVal isSmallButtons As Boolean)
        Dim displayName As String = GetDisplayName(caption)
        Dim replacedCaption As String = caption.Replace(" ", "").Replace(".", "")
        Dim errorTextColorStart As String
        Dim errorTextColorStop As String
        If invalidTabsList IsNot Nothing AndAlso invalidTabsList.Contains(caption) Then
            errorTextColorStart = "<FONT COLOR=red>"
            errorTextColorStop = "</FONT>"
        Else
            errorTextColorStart = ""
            errorTextColorStop = ""
        End If
        If bShow Then
            ' Exact, case-sensitive match against SelectedButton. The selected tab is bold and has
            ' no href, so clicking it posts nothing.
            If caption.Equals(SelectedButton) Then
              
                output.Write("<B>")
                output.Write("<a id='link" & replacedCaption & "' class=""" & className & """")
                ' Vertical nudge by bar size: -2px for the small bar and 4px otherwise, to line up
                ' with the separator offsets.
                If isSmallButtons Then
                    output.Write(" style=""position:relative; top:-2px;"" ")
                Else
                    output.Write(" style=""position:relative; top:4px;"" ")
                End If
                output.Write(">")
                output.Write(errorTextColorStart)
                output.Write(displayName)
                output.Write(errorTextColorStop)
                output.Write("</a></B>")

            Else
                output.Write("<a id='link")
                output.Write(replacedCaption)
                ' Encoded here and decoded in RaisePostBackEvent. "Support Broker" travels as
                ' "Support+Broker" and returns as the original caption, which the Equals test
                ' above needs on the next render.
                Dim urlencode As String = HttpUtility.UrlEncode(caption)
                ' GetPostBackEventReference builds the client postback call that targets this
                ' control, so the page routes the click to RaisePostBackEvent.
                output.Write("' class=""" & className & """ href=javascript:" & MyBase.Page.ClientScript.GetPostBackEventReference(Me, urlencode))
                If isSmallButtons Then
                    output.Write(" style=""position:relative; top:-2px;"" ")
                Else
                    output.Write(" style=""position:relative; top:4px;"" ")
                End If
                output.Write(">")
                output.Write(errorTextColorStart)
                output.Write(displayName)
                output.Write(errorTextColorStop)
                output.Write("</a>")
            End If
            ' Separator offsets follow the same size switch as the anchor: 2px for the small bar
            ' and 11px otherwise.
            If isSmallButtons Then
                output.Write("<img src=""../images/subNavSep.gif"" alt=""Navigation Separator"" style=""position:relative;top:2px;"" />")
            Else
                output.Write("<img src=""../images/subNavSep.gif"" alt=""Navigation Separator"" style=""position:relative;top:11px;"" />")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Table counterpart of WriteLine. The separator comes before the caption in its own cell: 80px
    ''' and right-aligned for the first visible tab, 10px and centred after that. No position
    ''' offsets are written.
    ''' </summary>
    Private Sub WriteTableLine(ByVal bShow As Boolean, ByVal output As System.Web.UI.HtmlTextWriter, _
     ByVal caption As String, ByVal className As String, ByVal isSmallButtons As Boolean, ByRef isFirstButton As Boolean)
        Dim displayName As String = GetDisplayName(caption)
        Dim replacedCaption As String = caption.Replace(" ", "").Replace(".", "")
        Dim errorTextColorStart As String
        Dim errorTextColorStop As String
        If invalidTabsList IsNot Nothing AndAlso invalidTabsList.Contains(caption) Then
            errorTextColorStart = "<FONT COLOR=red>"
            errorTextColorStop = "</FONT>"
        Else
            errorTextColorStart = ""
            errorTextColorStop = ""
        End If
        If bShow = True Then
            If isFirstButton = True Then
                output.Write("<td width=""80px"" align=""right""><img src=""../images/subNavSep.gif"" height=""13px"" alt="""" /></td>")
            Else
                output.Write("<td style=""width:10px"" align=""center""><img src=""../images/subNavSep.gif"" height=""13px"" alt="""" /></td>")
            End If
            output.Write("<td align=""center"">")
            If caption.Equals(SelectedButton) Then

                output.Write("<B>")
                output.Write("<a id='link" & replacedCaption & "' class=""" & className & """")
                output.Write(">")
                output.Write(errorTextColorStart)
                output.Write(displayName)
                output.Write(errorTextColorStop)
                output.Write("</a></B></td>")

            Else
                output.Write("<a id='link")
                output.Write(replacedCaption)
                Dim urlencode As String = HttpUtility.UrlEncode(caption)
                output.Write("' class=""" & className & """ href=javascript:" & MyBase.Page.ClientScript.GetPostBackEventReference(Me, urlencode))
                output.Write(">")
                output.Write(errorTextColorStart)
                output.Write(displayName)
                output.Write(errorTextColorStop)
                output.Write("</a></td>")
            End If
            ' Cleared only when a tab was actually written, so hidden tabs before the first
            ' visible one do not use up the wide separator.
            isFirstButton = False
        
        End If
    End Sub

    ''' <summary>
    ''' Shared getter for the Show flags and IsSmallToolbar. An unset entry yields bDefault, and a
    ''' stored value is converted with CType.
    ''' </summary>
    Private Function BooleanProperty(ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        If ViewState.Item(sName) = Nothing Then
            Return bDefault
        End If
        Return CType(ViewState.Item(sName), Boolean)
    End Function

    ''' <summary>
    ''' ASP.NET calls this during postback processing when the click targeted this control.
    ''' SelectedButton is set before the event fires, so ChangeMenu handlers already see the new tab
    ''' and can adjust the Show flags before rendering.
    ''' </summary>
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        'set the currently selected button
        'fire the ChangeMenu event.
        'event args are ignored - EventArgs used instead.
        SelectedButton = HttpUtility.UrlDecode(eventArgument)
        RaiseEvent ChangeMenu(Me, EventArgs.Empty)
    End Sub
   
End Class
