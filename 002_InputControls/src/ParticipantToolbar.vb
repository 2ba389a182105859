' Renders a participant navigation toolbar as HTML from a list of ToolbarItem entries kept in view
' state. RenderContents picks a table layout or an absolutely positioned layout by UseTable, and
' either one falls back to the fixed markup of RenderDefault when no item list was set. For each
' item the control decides whether it is the current one, because its TagId matches SelectedItem
' ignoring case or because its HRef resolves to the requested page. A current item is drawn
' enlarged and without a working link; any other item is drawn as a link with hover swap handlers.
' Paths starting with "~" are resolved against the application path by FullPath, and the table
' layout adds password, help and logout links for single-participant users, a check that reads the
' current user from session.
Imports Priverio.DataCore.Navigation
Imports Priverio.DataCore.UserSecurity
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Every setting is stored in ViewState, so values assigned on one request are still there on
''' postback.
''' </summary>
<DefaultProperty("Text"), ToolboxData("<{0}:ParticipantToolbar runat=server></{0}:ParticipantToolbar>")> _
Public Class ParticipantToolbar : Inherits WebControl

    ''' <summary>
    ''' Pixel tops for icons and captions; a current item's icon is raised (-5px instead of 13px)
    ''' and its caption lowered, and the "48" and "64" strings are swapped inside image paths to
    ''' pick the larger icon.
    ''' </summary>
    Private Const C_TOP_POSITION_SELECTED As String = "-5px"
    Private Const C_TOP_POSITION_UNSELECTED As String = "13px"
    Private Const C_TOP_POSITION_SELECTED_SMALL As String = "-5px"
    Private Const C_TOP_POSITION_UNSELECTED_SMALL As String = "13px"
    Private Const C_SPANTOP As String = "65px"
    Private Const C_SPANTOP_SMALL As String = "53px"
    Private Const C_SPANTOP_SELECTED As String = "78px"
    Private Const C_SPANTOP_SELECTED_SMALL As String = "66px"
    Private Const C_UNSELECTED_SIZE As String = "48"
    Private Const C_SELECTED_SIZE As String = "64"
    ''' <summary>
    ''' The first item starts 22px from the left, and each later item starts ItemWidth pixels after
    ''' the one before it.
    ''' </summary>
    Private Const C_STARTING_LEFT_POSITION As Integer = 22


    ''' <summary>
    ''' Compared ignoring case with each item's TagId; the getter gives String.Empty when unset, so
    ''' callers can call ToUpper on it without a Nothing check.
    ''' </summary>
    <Bindable(True), Localizable(True), Category("Appearance"), DefaultValue("")> _
   Public Property SelectedItem() As String
        Get
            Dim s As String = CStr(ViewState("selected"))

            If s Is Nothing Then
                Return String.Empty
            Else
                Return s
            End If
        End Get

        Set(ByVal value As String)
            ViewState("selected") = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no list was assigned, which both layouts answer with RenderDefault; since the
    ''' list is kept in view state, ToolbarItem has to be serializable by view state for it to last
    ''' across postbacks.
    ''' </summary>
    Public Property Itemlist() As List(Of ToolbarItem)
        Get
            Return CType(ViewState("itemlist"), List(Of ToolbarItem))
        End Get
        Set(ByVal value As List(Of ToolbarItem))
            ViewState("itemlist") = value
        End Set
    End Property

    Public Property IsSmallToolbar() As Boolean
        Get
            ' Unlike UseTable, this getter writes the default False into view state on first read.
            If ViewState("issmall") Is Nothing Then
                ViewState("issmall") = False
            End If
            Return CType(ViewState("issmall"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            ViewState("issmall") = value
        End Set
    End Property

    Public ReadOnly Property IsSingleParticipantUser() As Boolean
        Get
            ' Needs a session holding a PRIVERIOUser under "CurrentUser", or the property
            ' access fails.
            Dim user As PRIVERIOUser = CType(System.Web.HttpContext.Current.Session("CurrentUser"), PRIVERIOUser)
            Return user.IsSingleParticipantUser
        End Get
    End Property

    ''' <summary>
    ''' Defaults to False, which selects the absolutely positioned div layout.
    ''' </summary>
    Public Property UseTable() As Boolean
        Get
            If ViewState("usetable") Is Nothing Then
                Return False
            Else
                Return CType(ViewState("usetable"), Boolean)
            End If
        End Get
        Set(ByVal value As Boolean)
            ViewState("usetable") = value
        End Set
    End Property

    Protected Overrides Sub RenderContents(ByVal output As System.Web.UI.HtmlTextWriter)
        If UseTable Then
            RenderTable(output)
        Else
            RenderDiv(output)
        End If
    End Sub

    Private Sub RenderTable(ByVal output As HtmlTextWriter)
        If Itemlist Is Nothing Then
            RenderDefault(output)
        Else
            ' A single table row opens with an empty 18px cell; each item then adds its own cell.
            output.Write("<table id=""toolbartable1"" border=""0"" cellpadding=""0"" cellspacing=""0"" style=""background-color:Transparent; z-index:2"" >" & _
            "<tr>" & _
            "<td style=""width:18px;height:83px;"" ></td> ")
            Dim i As Integer
            Dim tb As List(Of ToolbarItem) = Itemlist
            For i = 0 To tb.Count - 1

                ' Items are written in list order, one cell each.
                WriteToolbarTable(output, tb.Item(i))

            Next 'next toolbar item

            ' Only single-participant users get the extra preference cells, appended in the same
            ' row after the items.
            If IsSingleParticipantUser() Then
                RenderPreferences(output)
            End If
            output.Write("</tr></table>")
        End If
    End Sub

    ''' <summary>
    ''' Writes three cells for Change Password, Help (opened in a new window through target _blank)
    ''' and Logout, each with an icon, all resolved through FullPath.
    ''' </summary>
    Private Sub RenderPreferences(ByVal output As HtmlTextWriter)
        output.Write( _
                "<td><a href=""" & FullPath("~/ChangePassword.aspx") & """ style=""cursor:pointer;border:none;"" class=""upperRight"" >")
        output.Write("<img src=""" & FullPath("~/images/navPreferences.png") & """ alt="""" style=""border:none"" />")
        output.Write("Change Password</a></td>")

        output.Write( _
                "<td><a href=""" & FullPath("~/Help/HelpHome.htm") & """  target=""_blank"" style=""cursor:pointer;border:none;"" class=""upperRight"" >")
        output.Write("<img src=""" & FullPath("~/images/navHelp.png") & """ alt="""" style=""border:none"" />")
        output.Write("Help</a></td>")

        output.Write( _
      "<td><a href=""" & FullPath("~/logout.aspx") & """ style=""cursor:pointer;border:none;"" class=""upperRight"" >")
        output.Write("<img src=""" & FullPath("~/images/navLogOut.png") & """ alt="""" style=""border:none"" />")
        output.Write("Logout</a></td>")
    End Sub

    Private Sub RenderDiv(ByVal output As HtmlTextWriter)
        If Itemlist Is Nothing Then
            RenderDefault(output)
        Else

            Dim tb As List(Of ToolbarItem) = Itemlist
            ' Example: with ItemWidth values 100 and 120, the first item is placed at 22px, the
            ' second at 122px, and anything after them at 242px.
            Dim leftPosition As Integer = C_STARTING_LEFT_POSITION
            Dim i As Integer

            For i = 0 To tb.Count - 1
                WriteToolbar(output, tb.Item(i), leftPosition)
                leftPosition += tb.Item(i).ItemWidth
            Next

            ' The background bar goes in last with z-index -1 so it sits behind the icons, which
            ' are written with z-index 2; the small toolbar uses another image placed 12px higher.
            If IsSmallToolbar Then
                output.Write("<img src=""" & FullPath("~/images/navBarBlue2.png") & """ alt=""Navigation Bar"" style=""position:absolute; left:0px; top:38px; z-index:-1"" />")
            Else
                output.Write("<img src=""" & FullPath("~/images/navBarBlue.png") & """ alt=""Navigation Bar"" style=""position:absolute; left:0px; top:50px; z-index:-1"" />")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one item with absolute positioning; a current item gets a bare enlarged image and
    ''' caption, and any other item gets an anchor wrapping its image and caption.
    ''' </summary>
    Private Sub WriteToolbar(ByVal output As System.Web.UI.HtmlTextWriter, ByVal toolbar As ToolbarItem, ByVal leftPosition As Integer)
        Dim linkTagPrefix As String
        Dim imgSrc As String
        Dim imgStyle As String
        Dim spanLeft As Integer
        Dim spanTop As String
        Dim topPosition As String
        Dim onMouse As String
        Dim linkCursorStyle As String

        ' Or does not short-circuit, so CurrentPageEquals runs for every item even when the TagId
        ' already matches.
        If SelectedItem.ToUpper.Equals(toolbar.TagId.ToUpper) Or CurrentPageEquals(toolbar.HRef) Then 'show expanded 
            ' The current item has no positioned anchor around it, so its caption is placed from
            ' the toolbar's left: leftPosition 122 and SpanOffset 10 give 132px.
            spanLeft = leftPosition + toolbar.SpanOffset
            onMouse = ""
            ' String.Replace swaps every "48" in the path, so "~/images/48mail.png" becomes
            ' "~/images/64mail.png", and any other "48" in the path changes too.
            imgSrc = FullPath(toolbar.ImagePath.Replace(C_UNSELECTED_SIZE, C_SELECTED_SIZE))
            If IsSmallToolbar Then
                topPosition = C_TOP_POSITION_SELECTED_SMALL
                spanTop = C_SPANTOP_SELECTED_SMALL
            Else
                topPosition = C_TOP_POSITION_SELECTED
                spanTop = C_SPANTOP_SELECTED

            End If
            ' With no anchor around it, the image carries its own absolute position.
            imgStyle = """position:absolute; top:" & topPosition & ";left:" & leftPosition.ToString() & "px;border:none; z-index:2; """
            ' Only the tag opening is written here; src and style follow once both branches have
            ' set them.
            output.Write("<img")
            linkTagPrefix = "<span id=""spn" & toolbar.TagId & """ style=""position:absolute; left:" & spanLeft.ToString & "px; top:" & spanTop & "; "" class=""navSelected"">" & toolbar.Title & "</span>"
            linkCursorStyle = ""

        Else
            ' The caption sits inside the anchor, whose position is absolute, so its left is
            ' measured from the anchor and the offset alone is enough.
            spanLeft = toolbar.SpanOffset
            'non-highlighted state
            onMouse = "onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);"" "
            imgSrc = FullPath(toolbar.ImagePath)
            If IsSmallToolbar Then
                spanTop = C_SPANTOP_SMALL
                topPosition = C_TOP_POSITION_UNSELECTED_SMALL
            Else
                spanTop = C_SPANTOP
                topPosition = C_TOP_POSITION_UNSELECTED

            End If
            ' For an item that is not current, the anchor carries the position, and the image
            ' inside it is left unpositioned.
            output.Write("<a href=""" & FullPath(toolbar.HRef) & """ target=""" & toolbar.Target & """ style=""cursor:pointer; position:absolute; left:")
            output.Write(leftPosition.ToString() & "px; top:" & topPosition & ";"">")
            output.Write("<img id=""img" & toolbar.TagId & """  onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);"" ")

            ' The caption closes the anchor opened above; hovering it calls imgSwapFromSpan with
            ' the id "img" plus TagId, the same id the image was given.
            linkTagPrefix = "<span id=""spn" & toolbar.TagId & """ style=""position:absolute; left:" & spanLeft.ToString & "px; top:" & spanTop & "; "" class=""nav"" " & _
                       " onmouseover=""imgSwapFromSpan('img" & toolbar.TagId & "');"" onmouseout=""imgSwapFromSpan('img" & toolbar.TagId & "');"" >" & toolbar.Title & "</span></a>"
            imgStyle = """border:none; z-index:2; """
            linkCursorStyle = "cursor:pointer; "
        End If

        'finish with
        output.Write(" src=""" & imgSrc)
        ' Closes the image tag opened in either branch; the caption markup follows it.
        output.Write(""" alt=""""")
        output.Write(" style=" & imgStyle & " />")

        output.Write(linkTagPrefix)

    End Sub

    Private Sub WriteToolbarTable(ByVal output As System.Web.UI.HtmlTextWriter, ByVal toolbar As ToolbarItem)
        Dim linkCursorStyle As String
        Dim hrefTarget As String
        Dim imgSrc As String
        Dim spanClass As String
        Dim spanTop As String
        Dim topPosition As String
        Dim onMouseOver As String
        Dim onMouse As String
        Dim imgId As String
        Dim tagId As String

        ' Characters that would break the generated ids are stripped, so "Forms & Templates"
        ' becomes "FormsTemplates"; the comparisons below still use the raw TagId.
        tagId = toolbar.TagId.Replace(" ", "").Replace("/", "").Replace("&", "").Replace("\", "")

        ' The third test treats an item whose TagId is "blankCell" (any case) as current whenever
        ' SelectedItem is empty.
        If SelectedItem.ToUpper.Equals(toolbar.TagId.ToUpper) Or CurrentPageEquals(toolbar.HRef) Or (SelectedItem.ToUpper.Equals("") And toolbar.TagId.ToUpper.Equals("BLANKCELL")) Then 'show expanded 
            imgSrc = FullPath(toolbar.ImagePath.Replace(C_UNSELECTED_SIZE, C_SELECTED_SIZE))
            ' An empty hrefTarget leaves the current cell's anchor without an href, so it does not
            ' navigate.
            hrefTarget = ""
            spanTop = "0px"
            ' The larger current icon is raised 6px and its caption placed at 0px, against 0px and
            ' 8px for other items.
            topPosition = "-6px"
            spanClass = "navSelected"

            onMouseOver = ""
            onMouse = ""
            imgId = ""
            linkCursorStyle = ""
        Else
            imgSrc = FullPath(toolbar.ImagePath)
            hrefTarget = " href=""" & FullPath(toolbar.HRef) & """ target=""" & toolbar.Target & """"
            spanTop = "8px"
            topPosition = "0px"
            spanClass = "nav"
            ' The handler names the cleaned tagId, matching the "img" id given to the image below,
            ' so hovering the caption swaps that image.
            Dim tmp As String = "imgSwapFromSpan('img" & tagId & "');"
            onMouse = String.Format(" onmouseover=""{0}"" onmouseout=""{0}""  ", tmp)
            linkCursorStyle = ""
            onMouseOver = " onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);"" "
            imgId = " id=""img" & tagId & """ "
        End If

        ' Each cell is exactly ItemWidth pixels wide.
        output.Write("<td style=""width:" & toolbar.ItemWidth.ToString & "px;"" >")
        output.Write("<span id=""begin" & tagId & """ o style=""width:" & toolbar.ItemWidth.ToString & "px; top:0px;left:0px; z-index:2;"" >")
        output.Write("<a id=""href" & tagId & """" & hrefTarget & """" & linkCursorStyle & ">")

        output.Write("<img " & imgId & " src=""" & imgSrc & """ alt="""" " & _
                     onMouseOver)
        output.Write("style=""z-index:2; border:none; "" />" & "<div id=""spn" & tagId & """ style=""position:relative; left:0px; top:" & spanTop & ";"" class=""" & spanClass & """  ")
        output.Write(onMouse & ">" & _
        toolbar.Title)
        output.Write("</div>" & "</a></span></td>")

    End Sub

    ''' <summary>
    ''' Builds a 1px-wide item with TagId "blankCell" and draws it through WriteToolbarTable, which
    ''' shows it as current when SelectedItem is empty.
    ''' </summary>
    Private Sub WriteBlankTableCell(ByVal output As System.Web.UI.HtmlTextWriter)
        Dim blankCell As New ToolbarItem

        blankCell.AltTag = ""
        blankCell.HRef = ""
        blankCell.ImagePath = "~/images/blankbackground.png"
        blankCell.ItemWidth = 1
        blankCell.TagId = "blankCell"
        blankCell.Target = ""
        blankCell.Title = ""

        WriteToolbarTable(output, blankCell)
    End Sub

    ''' <summary>
    ''' Example: with application path "/CDMWEB", the href "~/case/casePersonal.aspx" becomes
    ''' "/CDMWEB/CASE/CASEPERSONAL.ASPX", and a RawUrl of "/CDMWEB/Case/casePersonal.aspx?id=3" is
    ''' cut and uppercased to the same string, so the result is True. Every "~" in hrefValue is
    ''' replaced, not only a leading one.
    ''' </summary>
    Private Function CurrentPageEquals(ByVal hrefValue As String) As Boolean
        ' RawUrl keeps any query string, which is cut off before the comparison.
        Dim currentPath As String = HttpContext.Current.Request.RawUrl.Split("?"c)(0).ToUpper
        'RawUrl = "/CDMWEB/Case/casePersonal.aspx"
        Dim hrefPath As String = hrefValue.Replace("~", HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c)).ToUpper

        'hrefValue - "~/case/casePersonal.aspx", application path should be "/CDMWEB/"
        If hrefPath.Equals(currentPath) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A path starting with "~" becomes ApplicationPath plus the rest. For example,
    ''' "~/images/navHelp.png" becomes "/PRIVERIOWeb/images/navHelp.png" when the application
    ''' path is "/PRIVERIOWeb". A bare "~" gives the application path alone. Any other path is
    ''' returned unchanged. The result is root-relative, with no scheme or host. pathName must
    ''' not be Nothing.
    ''' </summary>
    Private Function FullPath(ByVal pathName As String) As String
        If pathName.StartsWith("~") Then
            'in as virtual path
            If pathName.Length > 1 Then
                ' TrimEnd handles a root application path: "/" is trimmed to "", so
                ' "~/images/x.png" becomes "/images/x.png" and not "//images/x.png".
                Return HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & pathName.Substring(1)

            Else
                ' A bare "~" returns ApplicationPath untouched, so any trailing slash it has is
                ' kept.
                Return HttpContext.Current.Request.ApplicationPath

            End If
        Else
            'in is a virtual path - "/PRIVERIOWeb/images/toolbar1.png"
            Return pathName
        End If


    End Function

    ''' <summary>
    ''' Gives the request host and adds ":port" only when isSecure is False and the port is not 80;
    ''' for example port 8080 gives "host:8080", while isSecure True drops the port whatever it is.
    ''' </summary>
    Private Function GetHostName(ByVal isSecure As Boolean) As String
        If isSecure Or HttpContext.Current.Request.Url.Port = 80 Then
            Return HttpContext.Current.Request.Url.Host
        Else
            Return HttpContext.Current.Request.Url.Host & ":" & HttpContext.Current.Request.Url.Port.ToString
        End If
    End Function

    ''' <summary>
    ''' Fixed markup with hard-coded "/PRIVERIOWeb" paths and positions, written regardless of
    ''' the application path or IsSmallToolbar.
    ''' </summary>
    Private Sub RenderDefault(ByVal output As System.Web.UI.HtmlTextWriter)
        ' Home is drawn as the current item, with a 64-size icon at top 0px and the navSelected
        ' caption, while the other four items are 48-size icons at top 18px wrapped in links.
        output.Write("<img src=""/PRIVERIOWeb/images/64home.png"" alt=""Navigation - Home"" onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);""  style=""position:absolute; left:22px; top:0px; z-index:1"" /></a><span id=""spnHome"" style=""position:absolute; left:35px; top:78px; z-index:3; "" class=""navSelected"">Home</span><a href=""/PRIVERIOWeb/case/casePersonal.aspx"" target=""_self"" ><img id=""imgEdit"" src=""/PRIVERIOWeb/images/48folder_edit.png"" alt=""Navigation - Edit File"" onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);""  style=""position:absolute; left:135px; top:18px; z-index:1"" /></a><a href=""/PRIVERIOWeb/case/casePersonal.aspx"" target=""_self"" ><span id=""spnEdit"" style=""position:absolute; left:131px; top:78px; z-index:3; "" class=""nav"" >My File</span></a><a href=""/PRIVERIOWeb/case/Notifications.aspx"" target=""_self"" ><img id=""imgAlert"" src=""/PRIVERIOWeb/images/48mail.png"" alt=""Navigations - Alerts and Notifications"" onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);""  style=""position:absolute; left:258px; top:18px; z-index:1"" /></a><a href=""/PRIVERIOWeb/case/Notifications.aspx"" target=""_self"" ><span id=""spnAlert"" style=""position:absolute; left:232px; top:78px; z-index:3; "" class=""nav"" >Notifications</span></a><a href=""/PRIVERIOWeb/Budget/SpendingPlanView.aspx"" target=""_self"" ><img id=""imgBudget"" src=""/PRIVERIOWeb/images/48finance_add.png"" alt=""Navigation - Budget"" onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);""  style=""position:absolute; left:380px; top:18px; z-index:1"" /></a><a href=""/PRIVERIOWeb/Budget/SpendingPlanView.aspx"" target=""_self"" ><span id=""spnBudget"" style=""position:absolute; left:383px; top:78px; z-index:3; "" class=""nav"" >Financial</span></a><a href=""/PRIVERIOWeb/Forms/formsandtemplates.aspx"" target=""_self"" ><img id=""imgForm"" src=""/PRIVERIOWeb/images/48document_full.png"" alt=""Navigation - Forms and Templates"" onmouseover=""imgSwap(this);"" onmouseout=""imgSwap(this);""  style=""position:absolute; left:497px; top:18px; z-index:1"" /></a><a href=""/PRIVERIOWeb/Forms/formsandtemplates.aspx"" target=""_self"" ><span id=""spnForm"" style=""position:absolute; left:471px; top:78px; z-index:3; "" class=""nav"" >Forms & Templates</span></a><img src=""/PRIVERIOWeb/images/navBarBlue.png"" alt=""Navigation Bar"" style=""position:absolute; left:0px; top:50px; z-index:0"" /></span>")

    End Sub

End Class
