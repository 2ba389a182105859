' Renders a GridView as a scrollable table: header row, an optional footer with a status line,
' then the data rows inside a fixed-height div whose scroll offset round-trips through a hidden
' input. Render prepares the control hierarchy and calls RenderContents, which writes the outer
' table, hands off to RenderHeader, RenderFooter and RenderBody in that order, and finally writes
' the hidden field. Layout settings such as InnerDivWidth, IsFixedColumn, ShowScrollBars and
' StatusText are kept in ViewState so they survive postbacks. A positive InnerDivWidth moves the
' header into its own clipped div and gives the body div that pixel width. After data binding, the
' link in each sortable header cell gets a transparent image appended, once per link.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), ToolboxData("<{0}:ScrollingGridView runat=server></{0}:ScrollingGridView>")> _
Public Class ScrollingGridView
    Inherits GridView

    <ComponentModel.Category("Appearance") _
     , ComponentModel.Localizable(True) _
     , ComponentModel.Bindable(True) _
     , DefaultValue("")> Property [Text]() As String
        Get
            ' ViewState returns Nothing for a key never set, so that case is mapped to an empty
            ' string and callers never receive Nothing.
            Dim s As String = ViewState("Text")
            If s Is Nothing Then
                Return String.Empty
            Else
                Return s
            End If
        End Get
        Set(ByVal value As String)
            ViewState("Text") = value
        End Set
    End Property

    ''' <summary>
    ''' Renders as GridView does on .NET: the prepared rows inside a div, through RenderContents.
    ''' Mono's GridView writes its own table here and would never call RenderContents.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' The row and cell styles must be applied before any row renders itself, or the rows
        ' written by RenderContents would lack their formatting.
        PrepareControlHierarchy()
        writer.RenderBeginTag(HtmlTextWriterTag.Div)
        RenderContents(writer)
        writer.RenderEndTag()
    End Sub

    Protected Overrides Sub RenderContents(ByVal output As System.Web.UI.HtmlTextWriter)
        ' Placeholders: {0} CssClass, {1} an always-empty summary, {5} border colour, {6} width
        ' from GetWidthString, {7} fixed-layout text, {8} ClientID so the outer table keeps the
        ' control's client id.
        Const tableStart = "<table class=""{0}"" summary=""{1}"" cellspacing=""{2}"" cellpadding=""{3}"" align=""{4}"" rules=""cols"" border=""1"" style=""border-color:{5};border-style:Solid;{6}border-collapse:collapse;{7}"" id=""{8}"">"
        Dim scrollPosition As String
        ' GetFixedLayoutHTML(True) leaves out table-layout:fixed on this outer table when
        ' InnerDivWidth is set, because the nested header and body tables then carry it instead.
        output.Write(String.Format(tableStart, CssClass, "", CellSpacing.ToString, CellPadding.ToString, HorizontalAlign.ToString, GetColor(BorderColor), GetWidthString, GetFixedLayoutHTML(True), ClientID))
        '  sample of table start tag:
        '  <table class="AdminGridTable" summary="" cellspacing="5" 
        ' cellpadding="0" align="Left" rules="cols" border="1" style="border-color:#777777;
        '  border-style:Solid;width:750px;border-collapse:collapse;
        '   table-layout:fixed;" id="DataGridControl_DefaultList_MainList_GridView1">
        output.Write(String.Format("<caption align=""{0}"">{1}</caption>", CaptionAlign.ToString, Caption))
        ' Or evaluates both sides. With no header row or no data rows, the grid collapses to a
        ' single cell with EmptyDataText in the EmptyDataRowStyle class, but the hidden scroll
        ' field below is still written.
        If HeaderRow Is Nothing Or Rows.Count = 0 Then
            output.Write(String.Format("<tr><td class=""{0}"">{1}</td></tr>", EmptyDataRowStyle.CssClass, EmptyDataText))


        Else
            RenderHeader(output)
            ' The tfoot is emitted before the body so it is placed ahead of the tbody in the
            ' markup; it appears whenever there is status text or a footer row.
            If Not String.IsNullOrEmpty(StatusText) Or Not FooterRow Is Nothing Then
                RenderFooter(output)
            End If

            RenderBody(output)
        End If
        output.Write("</table>")
        ' The field's name equals HiddenId, so after a postback the request carries the client's
        ' last scroll offset; it is echoed back here, and a first request or an empty value gives
        ' "0".
        If Not String.IsNullOrEmpty(HttpContext.Current.Request.Item(HiddenId)) Then
            scrollPosition = HttpContext.Current.Request.Item(HiddenId).ToString
        Else
            scrollPosition = "0"
        End If
        ' The echoed value comes from the request, so it is attribute-encoded to keep any quotes
        ' inside the value attribute.
        output.Write(String.Format("<input type=""hidden"" id=""{0}"" name=""{0}"" value=""{1}"">", HiddenId, HttpUtility.HtmlAttributeEncode(scrollPosition)))

    End Sub

    ''' <summary>
    ''' InnerDivWidth takes precedence; otherwise, if the control's own Width is set, the column
    ''' header widths are summed. Example: InnerDivWidth 0, Width set, header widths 100px and 150px
    ''' give "width:250px;".
    ''' </summary>
    Private Function GetWidthString() As String
        If InnerDivWidth > 0 Then
            Return ("width:" & InnerDivWidth & "px;")
        Else
            If String.IsNullOrEmpty(Width.ToString) Then
                Return ""
            Else
                Return "width:" & GetOuterTableWidth()
            End If
        End If
    End Function
    ''' <summary>
    ''' With InnerDivWidth set, the header cells go into a nested table inside a div clipped to that
    ''' width, all placed in one cell of the outer table.
    ''' </summary>
    Private Sub RenderHeader(ByVal output As System.Web.UI.HtmlTextWriter)
        Dim tableStart As String = "<th scope=""col"" style=""width:{0}"">"
        If InnerDivWidth > 0 Then
            output.Write("<tr><td width=""100%"" align=""left""><div id=""" & HeaderDivClientId & """ style=""width:" & InnerDivWidth & "px; overflow: hidden;"">")
            tableStart = "<table class=""{0}"" summary=""{1}"" cellspacing=""{2}"" cellpadding=""{3}"" align=""{4}"" rules=""cols"" border=""1"" style=""border-color:{5};border-style:Solid;{6}border-collapse:collapse;{7}"" >"
            output.Write(String.Format(tableStart, CssClass, "", CellSpacing.ToString, CellPadding.ToString, HorizontalAlign.ToString, GetColor(BorderColor), GetWidthString, GetFixedLayoutHTML(False)))

        End If
        ' When the nested table is open this tr belongs to it and is closed at the "</tr></table>"
        ' below; the final "</tr>" then closes the outer row opened with the header div. Without
        ' InnerDivWidth the final "</tr>" closes this row.
        output.Write(String.Format("<tr class=""{0}"" valign=""{1}"" style=""background-color:{2};border-color:{3};{4}""  >", HeaderRow.CssClass, "top", GetColor(HeaderRow.BackColor), GetColorString(HeaderRow.BorderColor), GetHeaderHeightString))

        ' Only the declared Columns are rendered, and HeaderRow must have at least that many cells
        ' or the index fails.
        For i As Integer = 0 To Columns.Count - 1
            HeaderRow.Cells(i).RenderControl(output)

        Next
        If InnerDivWidth > 0 Then
            output.Write("</tr></table>")
            output.Write("</div>")
            output.Write("</td>")
        End If

        output.Write("</tr>")

    End Sub

    ''' <summary>
    ''' Alternative layout: one table with thead and tbody inside a div of class scrollTable.
    ''' Example: header widths 100px+150px and Height 300px give a 268px-wide, 325px-high div around
    ''' a 250px table.
    ''' </summary>
    Protected Sub RenderSingleTableContents(ByVal output As System.Web.UI.HtmlTextWriter)
        Dim tableHead As String
        Dim fullRowWidth As String = CStr(GetOuterTableWidthValue() + 18) & "px"
        Dim divBodyHeight As String = CStr(Me.Height.Value + 25) & "px"
        Dim innerTableBodyWidth As String = CStr(GetOuterTableWidthValue) & "px"

        If Not String.IsNullOrEmpty(Caption) Then
            output.WriteLine(String.Format("<div style=""width:{0};text-align: center;"" class=""CAPTION"">{1}</div>", fullRowWidth, Caption))
        End If
        output.WriteLine(String.Format("<div id=""{0}"" class=""scrollTable"" style=""width:{1}; height:{2};"" align=""{3}"">", DivClientId, fullRowWidth, divBodyHeight, HorizontalAlign.ToString))

        tableHead = "<table class=""scrollTable"" summary=""{1}"" cellspacing=""{2}"" cellpadding=""{3}"" align=""{4}"" style=""border-color:{5};border-style:Solid; width:{6} {7}"" id=""{8}"">"
        output.Write(String.Format(tableHead, CssClass, "", CellSpacing.ToString, CellPadding.ToString, HorizontalAlign.ToString, GetColor(BorderColor), innerTableBodyWidth, "", ClientID))
        output.WriteLine("<thead>")
        HeaderRow.RenderControl(output)
        output.WriteLine("</thead>")
        output.WriteLine("<tbody>")
        For i As Integer = 0 To Rows.Count - 1
            Rows(i).RenderControl(output)
        Next
        output.WriteLine("</tbody>")
        output.WriteLine("</table></div>")
    End Sub

    Private Function GetColorString(ByVal clr As [Color]) As String
        ' An HTML colour, e.g. "#777777" or "Red"; an unset colour gives "".
        Return ColorTranslator.ToHtml(clr)
    End Function

    ''' <summary>
    ''' The body is one row whose single cell holds a 200px-high scroll div; inside it a second
    ''' table repeats a zero-height copy of the header so its columns size like the visible header,
    ''' followed by the data rows.
    ''' </summary>
    Private Sub RenderBody(ByVal output As System.Web.UI.HtmlTextWriter)
        output.Write("<tbody>")
        If InnerDivWidth > 0 Then
            output.Write("<tr><td align=""left"">")
        Else
            ' Without a header div the body cell must span every column of the outer table's
            ' header row.
            output.Write(String.Format("<tr><td align=""left"" colspan=""{0}"" >", Columns.Count.ToString))
        End If
        ' The onscroll handler lets the client record the div's scroll offset; overflow is auto or
        ' hidden depending on ShowScrollBars.
        output.Write(String.Format("<div id=""{0}"" style=""height:200px; {1} overflow:{2};""  onscroll=""{3}"">", DivClientId, GetClientDivWidthString, GetClientOverFlowString, OnScrollJavaScript))
        Const tableHead = "<table class=""{0}""  cellspacing=""0"" cellpadding=""{1}"" rules=""cols"" border=""1"" style=""border-collapse:collapse; width:{2};{3}"" >"
        output.Write(String.Format(tableHead, CssClass, CellPadding.ToString, GetInnerTableWidth, GetFixedLayoutHTML(False)))


        output.Write("<thead style=""height:0px; passing:0px;""><tr style=""height:0px; passing:0px;"">")
        For i As Integer = 0 To Columns.Count - 1
            ' Each sizing cell takes its column's ItemStyle width, the same widths that
            ' GetInnerTableWidth sums for this table.
            output.Write("<th class=""adminHiddenColumnStyle"" style=""width:" & Columns(i).ItemStyle.Width.ToString & "; height:0px;"">")
            output.Write("<div style=""height:0px; overflow:hidden;"">")
            ' Header controls and text are rendered again inside a zero-height, overflow-hidden
            ' div, so they set column widths without being seen.
            For j As Integer = 0 To HeaderRow.Cells(i).Controls.Count - 1
                HeaderRow.Cells(i).Controls(j).RenderControl(output)
            Next
            output.Write(HeaderRow.Cells(i).Text)
            output.Write("</div>")
            output.Write("</th>")
        Next
        output.Write("</tr></thead>")
        For i As Integer = 0 To Rows.Count - 1
            Rows(i).RenderControl(output)
        Next
        output.Write("</table>")
        output.Write("</div>")
        output.Write("</td></tr>")
        output.Write("</tbody>")
    End Sub

    ''' <summary>
    ''' Adds the numeric part of each column's ItemStyle width whatever its unit, e.g. 100px and
    ''' 150px give "250px;".
    ''' </summary>
    Private Function GetInnerTableWidth() As String
        Dim width As Double = 0
        For i As Integer = 0 To Columns.Count - 1
            width += Columns(i).ItemStyle.Width.Value
        Next
        Return (width.ToString & "px;")

    End Function

    ''' <summary>
    ''' Fixed layout only when IsFixedColumn is true, and then for every table except the top-level
    ''' one while InnerDivWidth is positive.
    ''' </summary>
    Private Function GetFixedLayoutHTML(ByVal isTopLevel As Boolean) As String
        If Me.IsFixedColumn Then
            If isTopLevel And InnerDivWidth > 0 Then
                Return ""
            Else
                Return ("  table-layout:fixed;")
            End If

        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' A height is emitted only for a positive HeaderRow height, e.g. "height:30px;".
    ''' </summary>
    Private Function GetHeaderHeightString() As String
        If HeaderRow.Height.Value > 0 Then
            Return "height:" & HeaderRow.Height.ToString & ";"
        Else
            Return ""
        End If
    End Function

    Private Function GetClientDivWidthString() As String
        If InnerDivWidth > 0 Then
            Return String.Format("width:{0}px;", CStr(InnerDivWidth))
        Else
            Return ""
        End If

    End Function

    Private Function GetClientOverFlowString() As String
        If Me.ShowScrollBars Then
            Return "auto"
        Else
            Return "hidden"
        End If
    End Function
    ''' <summary>
    ''' Sums HeaderStyle widths rather than ItemStyle widths; the result already ends in "px;" for
    ''' direct use inside a style.
    ''' </summary>
    Private Function GetOuterTableWidth() As String
        Dim width As Double = 0
        For i As Integer = 0 To Columns.Count - 1
            width += Columns(i).HeaderStyle.Width.Value
        Next
        Return (width.ToString & "px;")
    End Function

    ''' <summary>
    ''' Same sum as a number, for callers that add padding to it.
    ''' </summary>
    Private Function GetOuterTableWidthValue() As Double
        Dim width As Double = 0
        For i As Integer = 0 To Columns.Count - 1
            width += Columns(i).HeaderStyle.Width.Value
        Next
        Return width
    End Function

    ''' <summary>
    ''' Built from ID, not ClientID, so these ids and the hidden field's name stay the same wherever
    ''' the control is nested.
    ''' </summary>
    Public ReadOnly Property DivClientId() As String
        Get
            Return ID & "_div"
        End Get
    End Property
    Public ReadOnly Property HiddenId() As String
        Get
            Return ID & "_hidden"
        End Get
    End Property
    Public ReadOnly Property HeaderDivClientId() As String
        Get
            ' Empty when InnerDivWidth is 0, matching RenderHeader, which only writes the header
            ' div when the width is positive.
            If InnerDivWidth = 0 Then
                Return ""
            Else
                Return ID & "_headerDiv"
            End If
        End Get
    End Property

    Public Property OnScrollJavaScript() As String
        Get
            If ViewState("onscroll") Is Nothing Then
                ' Default handler for an ID of "Grid1":
                ' javascript:setHiddenFromScroll('Grid1_hidden','Grid1_div');. The function named
                ' there is a page script.
                Return String.Format("javascript:setHiddenFromScroll('{0}','{1}');", HiddenId, DivClientId)

            Else
                Return ViewState("onscroll")
            End If

        End Get
        Set(ByVal value As String)
            ViewState("onscroll") = value
        End Set
    End Property

    Public Property InnerTableDifference() As Integer
        Get
            If ViewState("innertabledif") Is Nothing Then
                ' Defaults to 30 when unset.
                Return 30
            Else
                Return ViewState("innertabledif")
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("innertabledif") = value
        End Set

    End Property
    Public Property ShowScrollBars() As Boolean
        Get
            If ViewState("scrollbars") Is Nothing Then
                ' Scroll bars are on unless explicitly turned off.
                Return True
            Else
                Return ViewState("scrollbars")
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("scrollbars") = value
        End Set
    End Property
    Public Property InnerDivWidth() As Integer
        Get
            If ViewState("innerdivwidth") Is Nothing Then
                ' 0 means no inner width, which selects the single-div header layout throughout
                ' rendering.
                Return 0
            Else
                Return ViewState("innerdivwidth")
            End If
        End Get
        Set(ByVal value As Integer)
            ViewState("innerdivwidth") = value
        End Set
    End Property

    Public Property IsFixedColumn() As Boolean
        Get
            If ViewState("isfixed") Is Nothing Then
                Return False
            Else
                Return ViewState("isfixed")
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("isfixed") = value
        End Set
    End Property


    ' implement the grid alternating colors
    Private Function RowCssClass(ByVal rowNumber As Integer) As String

        ' Even row indexes use RowStyle; odd ones use AlternatingRowStyle's class when it is set,
        ' e.g. row 3 with no alternating class falls back to RowStyle's class.
        If rowNumber Mod 2 = 0 Then
            Return RowStyle.CssClass
        Else
            If Not String.IsNullOrEmpty(AlternatingRowStyle.CssClass) Then
                Return AlternatingRowStyle.CssClass
            Else
                Return RowStyle.CssClass
            End If
        End If

    End Function


    ''' <summary>
    ''' After the optional footer row, a status row spanning all columns shows StatusText
    ''' right-aligned, written without encoding.
    ''' </summary>
    Private Sub RenderFooter(ByVal output As System.Web.UI.HtmlTextWriter)
        output.Write("<tfoot>")
        If Not Me.FooterRow Is Nothing Then
            FooterRow.RenderControl(output)
        End If
        output.Write("<tr>")
        output.Write(String.Format("<td colspan=""{0}"" align=""right"" class=""statusLabel"">{1}</td>", Columns.Count.ToString(), StatusText))
        output.Write("</tr>")
        output.Write("</tfoot>")

    End Sub

    <System.ComponentModel.Bindable(False)> _
    Public Property ScrollHeight() As Double
        Get
            ' CDbl of an unset ViewState entry gives 0.
            Return CDbl(ViewState("scrollheight"))
        End Get
        Set(ByVal value As Double)
            ViewState("scrollheight") = value
        End Set
    End Property

    <System.ComponentModel.Bindable(False)> _
    Public Property ScrollWidth() As Double
        Get
            Return CDbl(ViewState("scrollwidth"))
        End Get
        Set(ByVal value As Double)
            ViewState("scrollwidth") = value
        End Set
    End Property



    ''' <summary>
    ''' Builds a standalone header table from the column definitions rather than from HeaderRow's
    ''' cells, adding class, align, valign and abbr only when each is set.
    ''' </summary>
    Private Sub WriteHeader(ByVal output As System.Web.UI.HtmlTextWriter)

        output.Write("<table style=""width:")
        output.Write(Me.Width.ToString)
        output.Write(";""><TR")
        If Not HeaderStyle.CssClass.Equals("") Then
            output.Write(" class=""")
            output.Write(HeaderStyle.CssClass)
            output.Write("""")
        End If

        output.Write(StyleText(HeaderStyle))
        output.Write(">")
        For i As Integer = 0 To Columns.Count - 1
            output.Write("<TH")
            If Not Columns(i).HeaderStyle.CssClass.Equals("") Then
                output.Write(" class=""" & Columns(i).HeaderStyle.CssClass & """")
            End If
            ' Enum values print their names, so "NotSet" marks an alignment that was never set.
            If Not Columns(i).HeaderStyle.HorizontalAlign.ToString.Equals("NotSet") Then
                output.Write(" align=""" & Columns(i).HeaderStyle.HorizontalAlign.ToString & """")
            End If
            If Not Columns(i).HeaderStyle.VerticalAlign.ToString.Equals("NotSet") Then
                output.Write(" valign=""" & Columns(i).HeaderStyle.VerticalAlign.ToString & """")
            End If
            If Not Columns(i).AccessibleHeaderText.Equals("") Then
                output.Write(" abbr=""" & Columns(i).AccessibleHeaderText & """")
            End If
            output.Write(StyleText(Columns(i).HeaderStyle))
            output.Write(" >")
            WriteHeaderText(output, Columns(i))
            output.Write("</TH>")
        Next
        output.Write("</TR></TABLE>")

    End Sub

    Public Property StatusText() As String
        Get
            If ViewState("statustext") Is Nothing Then
                Return ""
            Else
                Return ViewState("statustext")
            End If

        End Get
        Set(ByVal value As String)
            ViewState("statustext") = value
        End Set
    End Property

    Private Sub WriteHeaderText(ByVal output As System.Web.UI.HtmlTextWriter, ByVal col As System.Web.UI.WebControls.DataControlField)

        ' The link posts back "Sort$" plus the column's sort expression to this control, the
        ' argument format GridView handles as a sort request.
        If AllowSorting Then
            Const theJScript As String = "<a href=""javascript:__doPostBack('{0}','Sort${1}')"" style=""color:#C0FFC0;"">{2}</a>"
            output.Write(String.Format(theJScript, ClientID, col.SortExpression, col.HeaderText))
        Else
            output.Write(col.HeaderText)
        End If
    End Sub

    ''' <summary>
    ''' Collects only the style parts that are set. Example: BackColor Red and Width 100px give `
    ''' style="background-color:Red;width:100px;"`, and nothing set gives "".
    ''' </summary>
    Private Function StyleText(ByVal hdrStyle As TableItemStyle) As String
        Dim style As New System.Text.StringBuilder("")

        If Not hdrStyle.BackColor.IsEmpty Then
            style.Append("background-color:" & GetColor(hdrStyle.BackColor) & ";")
        End If
        If Not hdrStyle.BorderColor.IsEmpty Then
            style.Append("border-color:" & GetColor(hdrStyle.BorderColor) & ";")
        End If

        If Not hdrStyle.BorderWidth.IsEmpty Then
            style.Append("border-width:" & hdrStyle.BorderWidth.ToString & ";")
        End If
        If Not hdrStyle.Width.ToString.Equals("") Then
            style.Append("width:" & hdrStyle.Width.ToString & ";")
        End If
        If Not hdrStyle.ForeColor.IsEmpty Then
            style.Append("color:" & GetColor(hdrStyle.ForeColor) & ";")
        End If
        If style.ToString.Equals("") Then
            Return ""
        Else
            Return " style=""" & style.ToString & """"
        End If

    End Function

    Private Function GetColor(ByVal clr As System.Drawing.Color) As String
        Return (ColorTranslator.ToHtml(clr))
    End Function

    ' When data is bound, check for a sort expression on each of the columns in the view.
    ' If present, attach a dynamically created image linking to a transparent pixel.
    Private Sub ScrollingGridView_DataBound(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DataBound
        ' The image source is absolute: scheme, host, optional port and application path, followed
        ' by "/images/1x1.gif".
        Dim appFolder As String = AppPathName()
        If Me.HeaderRow Is Nothing Then
            ' do nothing
        ElseIf Not Me.ShowHeader Then
            Return
        Else
            ' if we have a header row then check for sort usage
            Dim cel As TableCell
            Dim ln As LinkButton
            For j As Integer = 0 To Me.Columns.Count - 1
                If Not String.IsNullOrEmpty(Me.Columns(j).SortExpression) Then
                    cel = Me.HeaderRow.Cells(j)
                    If cel.Controls.Count > 0 Then
                        ' The first control of a sortable header cell is expected to be the
                        ' LinkButton GridView creates for sorting.
                        ln = cel.Controls(0)
                        ' only add the link to a transparent image once.
                        If Not ln.Text.Contains("1x1.gif") Then
                            ln.Text += " <img src=""" + appFolder + "/images/1x1.gif"" ALT=""sort column"" border=""0"">"
                        End If
                    End If

                End If
            Next
        End If


    End Sub
    Private Shared Function AppPathName() As String
        Dim scheme As String = ""
        Dim isSecure As Boolean
        ' The HTTPS server variable is "on" for secure requests.
        If HttpContext.Current.Request.ServerVariables.Item("HTTPS") = "on" Then
            scheme = "https://"
            isSecure = True
        Else
            scheme = "http://"
            isSecure = False
        End If
        Return (scheme & GetHostName(isSecure) & HttpContext.Current.Request.ApplicationPath)
    End Function

    Private Shared Function GetHostName(ByVal isSecure As Boolean) As String
        ' The port is left out for secure requests and for port 80, e.g. a plain request on port
        ' 8080 gives "host:8080".
        If isSecure Or HttpContext.Current.Request.Url.Port = 80 Then
            Return HttpContext.Current.Request.Url.Host
        Else
            Return HttpContext.Current.Request.Url.Host & ":" & HttpContext.Current.Request.Url.Port.ToString
        End If

    End Function

End Class
