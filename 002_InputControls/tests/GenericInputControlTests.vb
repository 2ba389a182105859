Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

''' <summary>
''' Each test builds controls through a scenario sub that PageHost.Render runs on a page, and then
''' looks for the "[key=value]" markers that page.Report writes into the HTML.
''' </summary>
Public Class GenericInputControlTests

    Private Shared Function AddField(ByVal page As ScenarioPage, ByVal id As String, ByVal controlType As String) As GenericInputControl
        Dim field As New GenericInputControl()
        field.ID = id
        ' The field is added to the form before its type is set, as happens when a page builds it.
        page.Form.Controls.Add(field)
        field.ControlType = controlType
        Return field
    End Function

    Private Shared Sub BindList(ByVal field As GenericInputControl)
        field.Title = "Fruit"
        field.DataSource = New ListItem() {New ListItem("None", "0"), New ListItem("Apple", "1"), New ListItem("Berry", "2")}
        field.DataTextField = "Text"
        field.DataValueField = "Value"
        field.DataBind()
    End Sub

    Private Shared Sub EachType(ByVal page As ScenarioPage)
        ' Mixed casing, an unknown name and an empty string; the test below expects the last two
        ' to fall back to the read-only child.
        For Each controlType As String In {"text", "CheckBox", "DROPDOWN", "date", "CHECKBOXLIST", "Radio", "ssn", "PHONE", "other", ""}
            ' Markup may set the title first: the field then starts read-only and swaps to its type.
            Dim field As New GenericInputControl With {.ID = "f" & page.Form.Controls.Count}
            page.Form.Controls.Add(field)
            field.Title = controlType
            field.ControlType = controlType
            ' Controls(0) is the one child the field holds for its current type.
            page.Report(controlType, field.Controls(0).GetType().Name)
        Next
    End Sub

    <Fact>
    Public Sub PicksItsChildByControlTypeIgnoringCase()
        Dim html As String = PageHost.Render(AddressOf EachType)
        Assert.Contains("[text=TextInputControl]", html)
        Assert.Contains("[CheckBox=CheckBoxInputControl]", html)
        Assert.Contains("[DROPDOWN=DropDownInputContol]", html)
        Assert.Contains("[date=DateInputControl]", html)
        Assert.Contains("[CHECKBOXLIST=CheckBoxListInputControl]", html)
        Assert.Contains("[Radio=RadioButtonListInputControl]", html)
        Assert.Contains("[ssn=SSNInputControl]", html)
        Assert.Contains("[PHONE=PhoneInputControl]", html)
        Assert.Contains("[other=ReadOnlyInputControl]", html)
        Assert.Contains("[=ReadOnlyInputControl]", html)
    End Sub

    Private Shared Sub SwapTextField(ByVal page As ScenarioPage)
        Dim field As GenericInputControl = AddField(page, "name", "TEXT")
        field.Title = "Name"
        field.Required = True
        field.BoundProperty = "LastName"
        field.cssClassLabel = "lbl"
        field.LabelWidth = Unit.Pixel(90)
        field.Value = "Ada"
        ' Locking swaps the text child for a read-only child; the test expects the value to
        ' survive the swap and back, and one child at the end.
        field.Editable = False
        page.Report("locked", field.Controls(0).GetType().Name)
        page.Report("bound", field.BoundProperty)
        field.Editable = True
        page.Report("unlocked", field.Controls(0).GetType().Name)
        page.Report("value", field.Value)
        page.Report("count", field.Controls.Count)
        ' The limit is set after unlocking, and the rendered input must carry maxlength="12".
        field.SetMaxTextLength(12)
    End Sub

    <Fact>
    Public Sub SwapsToReadOnlyAndBackCarryingValues()
        Dim html As String = PageHost.Render(AddressOf SwapTextField)
        Assert.Contains("[locked=ReadOnlyInputControl]", html)
        Assert.Contains("[bound=LastName]", html)
        Assert.Contains("[unlocked=TextInputControl]", html)
        Assert.Contains("[value=Ada]", html)
        Assert.Contains("[count=1]", html)
        ' The caption uses the label class and width and shows the required mark: "Name*:".
        Assert.Matches("class=""lbl""[^>]*width:90px;[^>]*>Name\*:", html)
        Assert.Matches("<input[^>]*value=""Ada""[^>]*maxlength=""12""", html)
    End Sub

    Private Shared Sub ReadOnlyMarkupField(ByVal page As ScenarioPage)
        ' As markup sets it: type and editability first, then the values; the page then builds the children.
        Dim field As New GenericInputControl()
        field.ID = "locked"
        field.ControlType = "TEXT"
        field.Editable = False
        page.Form.Controls.Add(field)
        field.Value = "Fixed text"
    End Sub

    <Fact>
    Public Sub ReadOnlyFieldKeepsItsChildWhenThePageBuildsIt()
        Assert.Contains("Fixed text", PageHost.Render(AddressOf ReadOnlyMarkupField))
    End Sub

    Private Shared Sub LockedList(ByVal page As ScenarioPage)
        Dim field As GenericInputControl = AddField(page, "fruit", "DROPDOWN")
        BindList(field)
        ' The padded " 2 " still selects the item whose value is "2" (index 2, Berry); once locked
        ' the index reads -1 but the shown text stays Berry, and no select element renders.
        field.Value = " 2 "
        page.Report("index", field.SelectedIndex)
        page.Report("selectedValue", field.SelectedValue)
        page.Report("selectedItem", field.SelectedItem)
        page.Report("display", field.DisplayText)
        field.Editable = False
        page.Report("lockedIndex", field.SelectedIndex)
        page.Report("lockedDisplay", field.DisplayText)
    End Sub

    <Fact>
    Public Sub ListFieldSelectsAndShowsItsItemTextWhenReadOnly()
        Dim html As String = PageHost.Render(AddressOf LockedList)
        Assert.Contains("[index=2]", html)
        Assert.Contains("[selectedValue=2]", html)
        Assert.Contains("[selectedItem=Berry]", html)
        Assert.Contains("[display=Berry]", html)
        Assert.Contains("[lockedIndex=-1]", html)
        Assert.Contains("[lockedDisplay=Berry]", html)
        Assert.DoesNotContain("<select", html)
    End Sub

    Private Shared Sub ChangingList(ByVal page As ScenarioPage)
        Dim field As GenericInputControl = AddField(page, "fruit", "DROPDOWN")
        BindList(field)
        ' The handler takes no parameters; Visual Basic relaxes it to match the event's delegate.
        AddHandler field.SelectedIndexChanged, Sub() page.Report("changed", field.Value)
    End Sub

    <Fact>
    Public Sub RelaysSelectedIndexChangedFromItsChild()
        ' "fruit$ctl00$ddl" names the dropdown inside the field's automatically named child;
        ' posting "1" where "0" was first selected raises the change.
        Dim html As String = PageHost.Render(AddressOf ChangingList, "__EVENTTARGET=&fruit$ctl00$ddl=1")
        Assert.Contains("[changed=1]", html)
    End Sub

End Class
