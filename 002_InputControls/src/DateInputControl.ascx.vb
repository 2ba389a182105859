' Builds a composite date picker from a title label, month and day drop-down lists separated by
' slash labels, and a four-character year text box, and exposes it through the shared
' input-control interface. CreateChildControls creates and fills these children, and nearly every
' property calls EnsureChildControls first so the children exist before they are read or written.
' Title, Required, RequiredText and the other settings live in ViewState so they survive
' postbacks. Changing Title, Required or RequiredText rebuilds the label text through
' SetTitleLabel. Value turns the three inputs into a month/day/year string, clamping the day to
' the month's length along the way, and its setter splits a date back into the three inputs.
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' INamingContainer prefixes the children's IDs, such as ddlMonth, with this control's ID, so
''' several date controls can sit on one page without client ID clashes.
''' </summary>
Public Class DateInputControl
    Inherits System.Web.UI.WebControls.WebControl
    Implements InputControls.IInputControl
    Implements INamingContainer

    Protected lblTitle As System.Web.UI.WebControls.Label
    Protected plcHolder As PlaceHolder

    ''' <summary>
    ''' Month and day lists hold a "..." placeholder at index 0 with value "0", and the code treats
    ''' index 0 as no selection.
    ''' </summary>
    Protected ddlMonth As DropDownList
    Protected ddlDay As DropDownList
    Protected txtYear As TextBox

    Protected lblSlash1 As Label
    Protected lblSlash2 As Label

    Protected Overrides Sub CreateChildControls()
        lblTitle = New Label
        lblTitle.Visible = True
        ddlMonth = New DropDownList
        ddlMonth.ID = "monthdate"
        ddlMonth.ID = "ddlMonth"
        Me.PopulateMonths()

        ddlDay = New DropDownList
        ddlDay.CssClass = "formSelectMonth"
        ddlMonth.CssClass = "formSelectMonth"
        ddlDay.ID = "ddlDay"
        ' The day list always offers 1 to 31 whatever the month; an impossible day such as 31 June
        ' is corrected only when Value is read.
        Me.PopulateDays()
        lblSlash1 = New Label
        lblSlash2 = New Label
        lblSlash1.Text = "/"
        lblSlash2.Text = "/"
        lblSlash1.CssClass = "labelDateSep"
        lblSlash2.CssClass = "labelDateSep"
        txtYear = New TextBox
        txtYear.Visible = True
        txtYear.ID = "txtYear"

        If cssClassControl = "" Then
            cssClassControl = "formSmall"
        End If
        txtYear.CssClass = "formSelectYear"
        txtYear.Width = Unit.Pixel(65)
        txtYear.MaxLength = 4
        ' New controls default the year to the current year of the server clock while month and
        ' day stay on the placeholder, so Value stays empty until both lists are chosen.
        txtYear.Text = Year(Now()).ToString

        ' Children are added in render order: title, month, slash, day, slash, year.
        Me.Controls.Add(lblTitle)

        ' With no title stored in ViewState the label is hidden.
        If Title.Equals("") Then lblTitle.Visible = False Else lblTitle.Visible = True

        Me.Controls.Add(ddlMonth)
        Me.Controls.Add(lblSlash1)
        Me.Controls.Add(ddlDay)
        Me.Controls.Add(lblSlash2)
        Me.Controls.Add(txtYear)
        Me.SetToolTips()
    End Sub
    ''' <summary>
    ''' Tooltips append " month", " day" and " year" to Title, so Title "Start" gives "Start month".
    ''' The Title setter calls this again so the tooltips follow later changes.
    ''' </summary>
    Private Sub SetToolTips()
        Me.ddlMonth.ToolTip = Me.Title + " month"
        Me.ddlDay.ToolTip = Me.Title + " day"
        Me.txtYear.ToolTip = Me.Title + " year"
    End Sub
    ''' <summary>
    ''' Item values are "1" to "12" with no leading zero, matching Month(date).ToString so
    ''' SetControlsFromValue can select by value.
    ''' </summary>
    Private Sub PopulateMonths()
        Me.ddlMonth.Items.Add(New ListItem("...", "0"))
        Me.ddlMonth.Items.Add(New ListItem("Jan.", "1"))
        Me.ddlMonth.Items.Add(New ListItem("Feb.", "2"))
        Me.ddlMonth.Items.Add(New ListItem("Mar.", "3"))
        Me.ddlMonth.Items.Add(New ListItem("Apr.", "4"))
        Me.ddlMonth.Items.Add(New ListItem("May.", "5"))
        Me.ddlMonth.Items.Add(New ListItem("Jun.", "6"))
        Me.ddlMonth.Items.Add(New ListItem("Jul.", "7"))
        Me.ddlMonth.Items.Add(New ListItem("Aug.", "8"))
        Me.ddlMonth.Items.Add(New ListItem("Sep.", "9"))
        Me.ddlMonth.Items.Add(New ListItem("Oct.", "10"))
        Me.ddlMonth.Items.Add(New ListItem("Nov.", "11"))
        Me.ddlMonth.Items.Add(New ListItem("Dec.", "12"))
    End Sub
    Private Sub PopulateDays()
        Me.ddlDay.Items.Add(New ListItem("...", "0"))
        For i As Integer = 1 To 31 Step 1
            Me.ddlDay.Items.Add(New ListItem(i.ToString, i.ToString))
        Next
    End Sub
    Public Property ControlWidth() As System.Web.UI.WebControls.Unit Implements InputControls.IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Return Me.ddlMonth.Width
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
        End Set
    End Property
    Public Property cssClassControl() As String Implements InputControls.IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return ddlMonth.CssClass
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
        End Set
    End Property
    ''' <summary>
    ''' This and the other ViewState-backed settings return a default ("" or False) when nothing has
    ''' been stored yet.
    ''' </summary>
    Public Property RequiredText() As String Implements IInputControl.RequiredText
        Get
            If Me.ViewState("requiredtext") Is Nothing Then Return ""
            Return CStr(Me.ViewState("requiredtext"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState("requiredtext") = Value
            Me.SetTitleLabel()
        End Set
    End Property

    Public Property cssClassLabel() As String Implements InputControls.IInputControl.cssClassLabel
        Get
            EnsureChildControls()
            Return lblTitle.CssClass
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            lblTitle.CssClass = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter reports only the month list; the setter enables or disables all three inputs
    ''' together.
    ''' </summary>
    Public Property Editable() As Boolean Implements InputControls.IInputControl.Editable
        Get
            EnsureChildControls()
            Return Me.ddlMonth.Enabled
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            Me.ddlMonth.Enabled = Value
            Me.ddlDay.Enabled = Value
            Me.txtYear.Enabled = Value
        End Set
    End Property
    Public Property LabelWidth() As System.Web.UI.WebControls.Unit Implements InputControls.IInputControl.LabelWidth
        Get
            EnsureChildControls()
            Return lblTitle.Width
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
            lblTitle.Width = Value
        End Set
    End Property
    Public Property Required() As Boolean Implements InputControls.IInputControl.Required
        Get
            EnsureChildControls()
            If Me.ViewState("required") Is Nothing Then Return False
            Return CBool(Me.ViewState("required"))

        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            Me.ViewState("required") = Value
            Me.SetTitleLabel()
        End Set
    End Property
    Public Property Title() As String Implements InputControls.IInputControl.Title
        Get
            EnsureChildControls()
            If Me.ViewState("title") Is Nothing Then Return ""
            Return CStr(Me.ViewState("title"))
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ' An empty title hides the label; the label text and tooltips are then rebuilt because
            ' both embed Title.
            If Value.Equals("") Then lblTitle.Visible = False Else lblTitle.Visible = True
            Me.ViewState("title") = Value
            Me.SetTitleLabel()
            Me.SetToolTips()
        End Set
    End Property
    Private Sub SetTitleLabel()
        ' Example: Title "Start" with Required True and RequiredText "" gives bold "Start*:";
        ' RequiredText "(req)" gives "Start(req):"; with Required False it gives "Start:" in
        ' normal weight.
        Me.lblTitle.Text = Title + CStr(IIf(Required, IIf(Me.RequiredText.Equals(""), "*", Me.RequiredText), "")) + ":"
        Me.lblTitle.Font.Bold = Required
    End Sub



    Public Property Value() As String Implements IInputControl.Value
        Get
            EnsureChildControls()

            ' TryParse with Nothing as the out argument only tests that the year text is an
            ' integer, so a blank or non-numeric year returns "".
            If Not Integer.TryParse(Me.txtYear.Text, Nothing) Then Return ""

            ' Index 0 is the "..." placeholder, so an unset month or day returns "".
            If Me.ddlMonth.SelectedIndex <= 0 Or Me.ddlDay.SelectedIndex <= 0 Then Return ""

            ' The year must be at least DateTime.MinValue.Year (1) before DateSerial runs in
            ' CheckLastDayOfMonth. A year of "0" returns "" here.
            If Convert.ToInt32(Me.txtYear.Text) < DateTime.MinValue.Year Then Return ""

            ' This getter may change the day selection: month 6, day 31, year 2024 moves the day
            ' to 30 before the string is built.
            CheckLastDayOfMonth()
            ' The string is month/day/year with no zero padding, such as "6/30/2024", and IsDate
            ' parses it under the current culture's rules.
            If IsDate(Me.ddlMonth.SelectedValue & "/" & Me.ddlDay.SelectedValue & "/" & Me.txtYear.Text) Then
                Return Me.ddlMonth.SelectedValue & "/" & Me.ddlDay.SelectedValue & "/" & Me.txtYear.Text
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            Me.SetControlsFromValue(Value)
        End Set
    End Property

    ''' <summary>
    ''' Reading Value can change the day selection. The month is always above zero and the year is
    ''' always a whole number and at least 1, because Value checks these before calling. Example: month 4,
    ''' year 2024 gives 4/01/2024, plus one month is 5/1/2024, minus one day is 4/30/2024. So a
    ''' selected 31 becomes 30. February gives 29 in 2024 and 28 in 2023.
    ''' </summary>
    Private Sub CheckLastDayOfMonth()
        ' if 30 is selected in a 31 day month all is well
        ' if 31 is selected in a 30 day month, set to last day
        ' if 28,29,30 is selected in February, set to last day
        Dim dateToAdd As Date = DateSerial(CInt(Me.txtYear.Text), CInt(Me.ddlMonth.SelectedValue), 1)
        Dim firstDayNextM As DateTime = DateAdd(DateInterval.Month, 1, dateToAdd)
        Dim lastDayM As DateTime = DateAdd(DateInterval.Day, -1, firstDayNextM)

        ' The selected day is at least 1 here because Value rejects the placeholder before
        ' calling.
        If lastDayM.Day < Convert.ToInt32(Me.ddlDay.SelectedValue) Then
            ddlDay.SelectedValue = lastDayM.Day.ToString
        End If
    End Sub

    ''' <summary>
    ''' CDate throws on an empty or unparsable string. The Catch then clears month, day and year,
    ''' as does a value equal to Date.MinValue.
    ''' </summary>
    Private Sub SetControlsFromValue(ByVal dateValue As String)
        Try
            ' CDate parses with the current culture, so a string such as "04/07/2024" can land on
            ' April or July depending on server settings.
            Dim dateAsDate As Date = CDate(dateValue)
            If dateAsDate.Equals(Date.MinValue) Then
                Me.ddlMonth.SelectedIndex = 0
                Me.ddlDay.SelectedIndex = 0
                Me.txtYear.Text = ""
            Else
                ' Month and Day give "1" to "12" and "1" to "31", which match the list values
                ' exactly, and the year goes to the text box as is. For example, 7/4/2024 sets
                ' "7", "4" and "2024".
                Me.ddlMonth.SelectedValue = Month(dateAsDate).ToString
                Me.ddlDay.SelectedValue = Day(dateAsDate).ToString
                Me.txtYear.Text = Year(dateAsDate).ToString
            End If
        Catch ex As Exception
            Me.ddlMonth.SelectedIndex = 0
            Me.ddlDay.SelectedIndex = 0
            Me.txtYear.Text = ""
        End Try
    End Sub

    ''' <summary>
    ''' Stored in ViewState and returned; nothing in this control acts on it.
    ''' </summary>
    Public Property BoundProperty() As String Implements IInputControl.BoundProperty
        Get
            If Me.ViewState("boundproperty") Is Nothing Then Return ""
            Return Me.ViewState("boundproperty").ToString
        End Get
        Set(ByVal value As String)
            Me.ViewState("boundproperty") = value
        End Set
    End Property

    ''' <summary>
    ''' Month and day lists are filled internally, so the binding members return fixed empty values
    ''' and drop assignments.
    ''' </summary>
    Public Property DataSource() As Object Implements IInputControl.DataSource
        Get
            Return Nothing
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    Public Property DataValueField() As String Implements IInputControl.DataValueField
        Get
            Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property DataTextField() As String Implements IInputControl.DataTextField
        Get
            Return ""
        End Get
        Set(ByVal value As String)
        End Set
    End Property
    ''' <summary>
    ''' Kept for the interface; in this control it does not change how Value is built.
    ''' </summary>
    Public Property IsSpecialFieldControl() As Boolean Implements InputControls.IInputControl.IsSpecialFieldControl
        Get
            If Me.ViewState("isspecialfieldcontrol") Is Nothing Then Return False
            Return CBool(Me.ViewState("isspecialfieldcontrol"))
        End Get
        Set(ByVal value As Boolean)
            Me.ViewState("isspecialfieldcontrol") = value
        End Set
    End Property
    ''' <summary>
    ''' Fixed type name; assignments are ignored.
    ''' </summary>
    Public Property ControlType() As String Implements InputControls.IInputControl.ControlType
        Get
            Return "Date"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    ''' <summary>
    ''' The getter reports the day list; the setter applies the flag to all three inputs so a change
    ''' in any of them posts back.
    ''' </summary>
    Public Property AutoPostBack() As Boolean Implements InputControls.IInputControl.AutoPostBack
        Get
            EnsureChildControls()
            Return ddlDay.AutoPostBack
        End Get
        Set(ByVal value As Boolean)
            EnsureChildControls()
            ddlDay.AutoPostBack = value
            ddlMonth.AutoPostBack = value
            txtYear.AutoPostBack = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing because the control exposes no single item list.
    ''' </summary>
    Public ReadOnly Property Items() As System.Web.UI.WebControls.ListItemCollection Implements InputControls.IInputControl.Items
        Get
            Return Nothing
        End Get
    End Property
    Public Event SelectedIndexChanged() Implements InputControls.IInputControl.SelectedIndexChanged
    Public ReadOnly Property DisplayText() As String Implements InputControls.IInputControl.DisplayText
        Get
            ' Reading Value here runs its day clamping and IsDate check again, and an incomplete
            ' or invalid date gives "".
            If IsDate(Me.Value) Then Return Me.Value Else Return ""
        End Get
    End Property


End Class
