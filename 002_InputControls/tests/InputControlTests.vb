Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

Public Class InputControlTests

    ''' <summary>
    ''' An __EVENTTARGET field, even an empty one, makes ASP.NET treat the request as a postback, so
    ''' the posted fields are loaded.
    ''' </summary>
    Private Const PostBack As String = "__EVENTTARGET="

    ''' <summary>Adds a control to the page's form and reports its Value once the page has loaded.</summary>
    Private Shared Function Add(Of T As {Control, IInputControl, New})(ByVal page As ScenarioPage, ByVal id As String) As T
        Dim field As New T()
        field.ID = id
        page.Form.Controls.Add(field)
        ' LoadComplete comes after posted data has been applied, so the reported Value is what the
        ' control kept from the post.
        AddHandler page.LoadComplete, Sub() page.Report(id, field.Value)
        Return field
    End Function

    Private Shared Sub Bind(ByVal field As IInputControl)
        field.DataSource = New ListItem() {New ListItem("None", "0"), New ListItem("Apple", "1"), New ListItem("Berry", "2")}
        field.DataTextField = "Text"
        field.DataValueField = "Value"
        ' DataBind is reached through Control.
        DirectCast(field, Control).DataBind()
    End Sub

    ''' <summary>
    ''' The test below expects "*" after a required title, RequiredText in its place when given, and
    ''' bold captions only for required fields.
    ''' </summary>
    Private Shared Sub Captions(ByVal page As ScenarioPage)
        Dim text As TextInputControl = Add(Of TextInputControl)(page, "text")
        text.Title = "Name"
        text.Required = True
        Dim [date] As DateInputControl = Add(Of DateInputControl)(page, "date")
        [date].Title = "Born"
        [date].Required = True
        [date].RequiredText = " (req)"
        Dim check As CheckBoxInputControl = Add(Of CheckBoxInputControl)(page, "check")
        check.Title = "Active"
    End Sub

    <Fact>
    Public Sub CaptionShowsTitleRequiredMarkAndColon()
        Dim html As String = PageHost.Render(AddressOf Captions)
        Assert.Matches("font-weight:bold;"">Name\*:<", html)
        Assert.Matches("font-weight:bold;"">Born \(req\):<", html)
        Assert.Matches("font-weight:normal;"">Active:<", html)
    End Sub

    ''' <summary>
    ''' Posted names take the form field ID, "$", child ID, as in "text$inpt" for the text box
    ''' inside "text".
    ''' </summary>
    Private Shared Sub PostedFields(ByVal page As ScenarioPage)
        Add(Of TextInputControl)(page, "text").Title = "Name"
        Add(Of CheckBoxInputControl)(page, "check").Title = "Active"
        Add(Of CheckBoxInputControl)(page, "uncheck").Title = "Closed"
        For Each id As String In {"drop", "specialDrop"}
            Dim drop As DropDownInputContol = Add(Of DropDownInputContol)(page, id)
            drop.IsSpecialFieldControl = id.StartsWith("special")
            drop.Title = "Fruit"
            Bind(drop)
        Next
        Dim radio As RadioButtonListInputControl = Add(Of RadioButtonListInputControl)(page, "radio")
        radio.Title = "Fruit"
        Bind(radio)
        Dim list As CheckBoxListInputControl = Add(Of CheckBoxListInputControl)(page, "list")
        list.Title = "Fruit"
        Bind(list)
    End Sub

    <Fact>
    Public Sub PostedValuesReadBackAsTheControlsKeepThem()
        ' The unchecked box sends nothing, so it reads False; specialDrop posts value 1 but reads
        ' "Apple", its item text; the list posts items 1 and 2 and reads "1,2".
        Dim html As String = PageHost.Render(AddressOf PostedFields, PostBack &
            "&text$inpt=Ada&check$chk=on" &
            "&drop$ddl=2&specialDrop$ddl=1&radio$radList=1&list$chklist$1=1&list$chklist$2=2")
        Assert.Contains("[text=Ada]", html)
        Assert.Contains("[check=True]", html)
        Assert.Contains("[uncheck=False]", html)
        Assert.Contains("[drop=2]", html)
        Assert.Contains("[specialDrop=Apple]", html)
        Assert.Contains("[radio=1]", html)
        Assert.Contains("[list=1,2]", html)
    End Sub

    Private Shared Sub EarlySettings(ByVal page As ScenarioPage)
        ' As markup sets them: on the new control, before it is added to the page and built.
        Dim check As New CheckBoxInputControl With {.ID = "check", .AutoPostBack = True, .Checked = True}
        Dim drop As New DropDownInputContol With {.ID = "drop", .RequiredText = " (req)", .Required = True, .Title = "Fruit", .AutoPostBack = True}
        Dim list As New CheckBoxListInputControl With {.ID = "list", .AutoPostBack = True}
        Dim radio As New RadioButtonListInputControl With {.ID = "radio", .AutoPostBack = True}
        For Each field As IInputControl In {drop, list, radio}
            Bind(field)
        Next
        Dim text As New TextInputControl With {.ID = "text", .AutoPostBack = True}
        Dim [date] As New DateInputControl With {.ID = "date", .AutoPostBack = True}
        For Each field As Control In {check, drop, list, radio, text, [date]}
            page.Form.Controls.Add(field)
            AddHandler page.LoadComplete, Sub() page.Report(field.ID, DirectCast(field, IInputControl).Value)
        Next
    End Sub

    <Fact>
    Public Sub SettingsMadeBeforeTheControlIsBuiltTakeEffect()
        Dim html As String = PageHost.Render(AddressOf EarlySettings)
        ' Each posting child must carry __doPostBack in the same tag as its name, in either order,
        ' which shows AutoPostBack reached the child; for the date field the day dropdown is
        ' checked.
        For Each name As String In {"check\$chk", "drop\$ddl", "list\$chklist\$1", "radio\$radList", "text\$inpt", "date\$ddlDay"}
            Assert.Matches("<(input|select)[^>]*(name=""" & name & """[^>]*__doPostBack|__doPostBack[^>]*name=""" & name & """)", html)
        Next
        Assert.Contains("[check=True]", html)
        Assert.Contains(">Fruit (req):<", html)
        ' With nothing posted, the dropdown reads its first item's value.
        Assert.Contains("[drop=0]", html)
    End Sub

    Private Shared Sub ListsMatchByValueOrText(ByVal page As ScenarioPage)
        Dim drop As DropDownInputContol = Add(Of DropDownInputContol)(page, "drop")
        drop.Title = "Fruit"
        Bind(drop)
        ' " 2 " selects Berry by value; for special fields "apple" and "BERRY" match item text
        ' whatever the case; "9" matches nothing and leaves the first item, value "0" (shown as
        ' None).
        drop.Value = " 2 "
        page.Report("dropDisplay", drop.DisplayText)
        Dim specialDrop As DropDownInputContol = Add(Of DropDownInputContol)(page, "specialDrop")
        specialDrop.IsSpecialFieldControl = True
        specialDrop.Title = "Fruit"
        Bind(specialDrop)
        specialDrop.Value = "apple"
        Dim unchosen As DropDownInputContol = Add(Of DropDownInputContol)(page, "unchosen")
        unchosen.Title = "Fruit"
        Bind(unchosen)
        unchosen.Value = "9"
        page.Report("unchosenDisplay", unchosen.DisplayText)
        Dim radio As RadioButtonListInputControl = Add(Of RadioButtonListInputControl)(page, "radio")
        radio.IsSpecialFieldControl = True
        radio.Title = "Fruit"
        Bind(radio)
        radio.Value = "BERRY"
        Dim list As CheckBoxListInputControl = Add(Of CheckBoxListInputControl)(page, "list")
        list.Title = "Fruit"
        Bind(list)
        ' The list reports its selections in item order, so "2,0" reads back as "0,2" and the
        ' special "berry,Apple" as "Apple,Berry".
        list.Value = "2,0"
        page.Report("listDisplay", list.DisplayText)
        Dim specialList As CheckBoxListInputControl = Add(Of CheckBoxListInputControl)(page, "specialList")
        specialList.IsSpecialFieldControl = True
        specialList.Title = "Fruit"
        Bind(specialList)
        specialList.Value = "berry,Apple"
    End Sub

    <Fact>
    Public Sub ListValueSelectsByValueOrBySpecialFieldText()
        Dim html As String = PageHost.Render(AddressOf ListsMatchByValueOrText)
        Assert.Contains("[drop=2]", html)
        Assert.Contains("[dropDisplay=Berry]", html)
        Assert.Contains("[specialDrop=Apple]", html)
        Assert.Contains("[unchosen=0]", html)
        Assert.Contains("[unchosenDisplay=None]", html)
        Assert.Contains("[radio=Berry]", html)
        Assert.Contains("[list=0,2]", html)
        Assert.Contains("[listDisplay=None,Berry]", html)
        Assert.Contains("[specialList=Apple,Berry]", html)
    End Sub

    Private Shared Sub Dates(ByVal page As ScenarioPage)
        ' These six are filled by the posted data below; "given" and "cleared" are set only in
        ' code.
        For Each id As String In {"leap", "feb", "april", "noDay", "noMonth", "decimalYear"}
            Add(Of DateInputControl)(page, id).Title = "Date"
        Next
        Add(Of DateInputControl)(page, "given").Value = "4/1/2024"
        Dim cleared As DateInputControl = Add(Of DateInputControl)(page, "cleared")
        cleared.Value = "4/1/2024"
        cleared.Value = ""
    End Sub

    <Fact>
    Public Sub DatePullsTheDayBackToMonthEndAndIsBlankUntilChosen()
        ' The day is pulled back to the month's end: 31 February 2024 gives 2/29/2024 and 30
        ' February 2023 gives 2/28/2023; day 0, month 0 or the year "20.5" leave the value blank,
        ' and the day list then shows 28 selected.
        Dim html As String = PageHost.Render(AddressOf Dates, PostBack &
            "&leap$ddlMonth=2&leap$ddlDay=31&leap$txtYear=2024" &
            "&feb$ddlMonth=2&feb$ddlDay=30&feb$txtYear=2023" &
            "&april$ddlMonth=4&april$ddlDay=30&april$txtYear=2023" &
            "&noDay$ddlMonth=4&noDay$ddlDay=0&noDay$txtYear=2023" &
            "&noMonth$ddlMonth=0&noMonth$ddlDay=5&noMonth$txtYear=2023" &
            "&decimalYear$ddlMonth=4&decimalYear$ddlDay=5&decimalYear$txtYear=20.5")
        Assert.Contains("[leap=2/29/2024]", html)
        Assert.Contains("[feb=2/28/2023]", html)
        Assert.Contains("[april=4/30/2023]", html)
        Assert.Contains("[noDay=]", html)
        Assert.Contains("[noMonth=]", html)
        Assert.Contains("[given=4/1/2024]", html)
        Assert.Contains("[decimalYear=]", html)
        Assert.Contains("[cleared=]", html)
        Assert.Matches("<option selected=""selected"" value=""28"">", html)
    End Sub

    Private Shared Sub Numbers(ByVal page As ScenarioPage)
        For Each id As String In {"ssn", "ssnPartial", "ssnBlank", "ssnRequired"}
            Dim ssn As SSNInputControl = Add(Of SSNInputControl)(page, id)
            ssn.Title = "SSN"
            ssn.Required = id.EndsWith("Required")
            ' This handler is added after the one Add attached, so the value marker comes first
            ' and the validity marker straight after it, as the assertions expect.
            AddHandler page.LoadComplete, Sub() page.Report(id & "Valid", ssn.Validate())
        Next
        For Each id As String In {"phone", "phonePartial", "phoneBlank", "phoneRequired"}
            Dim phone As PhoneInputControl = Add(Of PhoneInputControl)(page, id)
            phone.Title = "Phone"
            phone.Required = id.EndsWith("Required")
            AddHandler page.LoadComplete, Sub() page.Report(id & "Valid", phone.Validate())
        Next
        Add(Of SSNInputControl)(page, "ssnGiven").Value = "987654321"
        Add(Of PhoneInputControl)(page, "phoneGiven").Value = "5559876543"
    End Sub

    <Fact>
    Public Sub SsnAndPhoneSplitTheirNumberAndValidateItsParts()
        ' ssnPartial posts "4" for the middle part, so its value has 8 digits and fails;
        ' phonePartial has no third part; blank fields are valid unless Required.
        Dim html As String = PageHost.Render(AddressOf Numbers, PostBack &
            "&ssn$SSN1=123&ssn$SSN2=45&ssn$SSN3=6789&ssnPartial$SSN1=123&ssnPartial$SSN2=4&ssnPartial$SSN3=6789" &
            "&phone$AreaCode=555&phone$Phone1=123&phone$Phone2=4567&phonePartial$AreaCode=555&phonePartial$Phone1=12")
        Assert.Contains("[ssn=123456789][ssnValid=True]", html)
        Assert.Contains("[ssnPartial=12346789][ssnPartialValid=False]", html)
        Assert.Contains("[ssnBlank=][ssnBlankValid=True]", html)
        Assert.Contains("[ssnRequired=][ssnRequiredValid=False]", html)
        Assert.Contains("[phone=5551234567][phoneValid=True]", html)
        Assert.Contains("[phonePartialValid=False]", html)
        Assert.Contains("[phoneBlank=][phoneBlankValid=True]", html)
        Assert.Contains("[phoneRequiredValid=False]", html)
        ' The given number is split across the parts: "987" in the first, "4321" in the last, and
        ' for the phone the area code "555" then "987".
        Assert.Matches("name=""ssnGiven\$SSN1"" value=""987""|value=""987""[^>]*name=""ssnGiven\$SSN1""", html)
        Assert.Matches("value=""4321""[^>]*name=""ssnGiven\$SSN3""", html)
        Assert.Matches("value=""987""[^>]*name=""phoneGiven\$Phone1""", html)
        ' Each part check renders as a hidden div carrying its message and validator name.
        Assert.Matches("<div id=""ssn_vcoThree""[^>]*data-validator=""ssn_compare_Three""[^>]*width:200px;display:none;"">\s*SSN digits are only partially completed.", html)
        Assert.Matches("<div id=""phone_vcoOne""[^>]*width:200px;display:none;"">\s*Area code should be 3 digits.", html)
    End Sub

    Private Shared Sub ReadOnlyCodes(ByVal page As ScenarioPage)
        ' Code "0" is expected to show "None Selected" rather than its item text "Choose...", and
        ' code "1" shows "Apple".
        Dim items As New ListItemCollection()
        items.Add(New ListItem("Choose...", "0"))
        items.Add(New ListItem("Apple", "1"))
        For Each code As String In {"0", "1"}
            Dim shown As ReadOnlyInputControl = Add(Of ReadOnlyInputControl)(page, "code" & code)
            shown.Title = "Fruit"
            shown.SetItems(items)
            shown.Value = code
        Next
        Add(Of ReadOnlyInputControl)(page, "plain").Value = "As typed"
        ' The text is expected HTML-encoded, so the tags and the ampersand appear as literal text.
        Add(Of ReadOnlyInputControl)(page, "markup").Value = "<b>Tom & Jerry</b>"
        Dim unset As ReadOnlyInputControl = Add(Of ReadOnlyInputControl)(page, "unset")
        unset.SetItems(items)
        ' A Nothing value reads back as an empty string.
        unset.Value = Nothing
    End Sub

    <Fact>
    Public Sub ReadOnlyShowsTheItemTextOfItsCode()
        Dim html As String = PageHost.Render(AddressOf ReadOnlyCodes)
        Assert.Contains(">None Selected<", html)
        Assert.Contains(">Apple<", html)
        Assert.Contains(">As typed<", html)
        Assert.Contains(">&lt;b&gt;Tom &amp; Jerry&lt;/b&gt;<", html)
        Assert.Contains("[unset=]", html)
        Assert.Contains("Fruit:", html)
    End Sub

End Class
