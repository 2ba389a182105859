' Collects a phone number in three text boxes (area code, three digits, four digits) under a title
' label, with parenthesis and dash labels between them, and exposes it through IInputControl as
' one unbroken digit string. CreateChildControls builds the boxes and wires key-up script that
' hands each box's client ID and length to the next box. It then adds client validators with
' callouts and reloads the posted text straight from the request. Value joins the boxes on read
' and splits a ten-character string on write, while Validate is the stricter server check. Title,
' Required and RequiredText live in ViewState, and each of their setters rebuilds the title text
' through SetTitleLabel.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PhoneInputControl
    Inherits WebControl
    Implements IInputControl, INamingContainer
#Region "Constants"
    Private Const _CLASS_NAME As String = "PhoneInputControl"
#End Region
#Region "Functions"

    ''' <summary>
    ''' Server-side check. A blank number passes unless Required. Once any part has text, all three
    ''' must be digits after trimming, 3, 3 and 4 of them. Example: "555", "12", "3456" fails
    ''' because the middle part has only 2 characters.
    ''' </summary>
    Public Function Validate() As Boolean
        ' The blank test trims each part, so boxes holding only spaces count as empty and pass
        ' when Required is False. Reading Required first also builds the child boxes if they do
        ' not exist yet.
        If Me.Required Or (txtAreaCode.Text.Trim.Length > 0 Or txtPhone_1.Text.Trim.Length > 0 Or txtPhone_2.Text.Trim.Length > 0) Then
            ' Like with # matches exactly one digit per position, so length is checked too: "5555"
            ' against "###" fails, and so does "55a".
            If (txtAreaCode.Text.Trim Like "###") And _
             (txtPhone_1.Text.Trim Like "###") And _
             (txtPhone_2.Text.Trim Like "####") Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If

    End Function
#End Region
#Region "Private Methods"

    ''' <summary>
    ''' Builds the title text from Title and a required marker. With Title "Phone" and Required set,
    ''' an empty RequiredText gives "Phone*:", RequiredText " (req)" gives "Phone (req):", and
    ''' Required off gives "Phone:". Reading Required first runs EnsureChildControls, so lblTitle
    ''' exists before it is written; this lets the RequiredText setter, which builds nothing itself,
    ''' call here.
    ''' </summary>
    Private Sub SetTitleLabel()
        Dim reqTxt As String

        If Me.Required Then
            reqTxt = Me.RequiredText
            If reqTxt.Equals("") Then
                reqTxt = "*"
            End If
        Else
            reqTxt = ""
        End If

        Me.lblTitle.Text = Me.Title & reqTxt & ":"
        lblTitle.Font.Bold = Me.Required

    End Sub

    ''' <summary>
    ''' Splits a stored number back into the three boxes by position only, without checking for
    ''' digits. Mid is 1-based, so "5551234567" gives "555", "123" and "4567". Any other length
    ''' clears all three boxes, for example a formatted "(555) 123-4567".
    ''' </summary>
    Private Sub SetControlsFromValue(ByVal value As String)
        Try
            If value.Length <> 10 Then
                Me.txtAreaCode.Text = String.Empty
                Me.txtPhone_1.Text = String.Empty
                Me.txtPhone_2.Text = String.Empty
            Else
                Me.txtAreaCode.Text = Mid(value, 1, 3)
                Me.txtPhone_1.Text = Mid(value, 4, 3)
                Me.txtPhone_2.Text = Mid(value, 7, 4)
            End If


        Catch ex As Exception
            ' Reached for a Nothing value, whose Length read throws; the boxes end up cleared, the
            ' same as for a wrong length.
            Me.txtAreaCode.Text = String.Empty
            Me.txtPhone_1.Text = String.Empty
            Me.txtPhone_2.Text = String.Empty
        End Try
    End Sub

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Builds the children in display order: title, "(", area code, ")", first part, " - ", last
    ''' part, then the validators and callouts. The fixed IDs matter because the title's
    ''' AssociatedControlID and each validator's ControlToValidate name the boxes by these IDs
    ''' inside this naming container.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Me.lblTitle = New Label()

        Me.lblLeftParenthesis = New Label()
        Me.lblRightParenthesis = New System.Web.UI.WebControls.Label()
        Me.lblSeperator = New System.Web.UI.WebControls.Label()
        Me.txtAreaCode = New System.Web.UI.WebControls.TextBox()
        Me.txtAreaCode.ID = "AreaCode"
        Me.txtPhone_1 = New System.Web.UI.WebControls.TextBox()
        Me.txtPhone_2 = New System.Web.UI.WebControls.TextBox()
        Me.txtPhone_1.ID = "Phone1"
        Me.txtPhone_2.ID = "Phone2"

        Me.txtAreaCode.CssClass = "formNoWidthOrAlign"
        Me.txtPhone_1.CssClass = "formNoWidthOrAlign"
        Me.txtPhone_2.CssClass = "formNoWidthOrAlign"

        Me.lblTitle.AssociatedControlID = "AreaCode"


        Me.lblLeftParenthesis.CssClass = "labelDateSep"
        Me.lblRightParenthesis.CssClass = "labelDateSep"
        Me.lblSeperator.CssClass = "labelDateSep"

        ' The title label is new at this point, so its class starts empty and gets
        ' "labelSmallNoWidth"; the text boxes already carry "formNoWidthOrAlign" from above.
        If Me.cssClassLabel = "" Then
            Me.cssClassLabel = "labelSmallNoWidth"
        End If
        If Me.cssClassControl = "" Then
            Me.cssClassControl = "formNoWidthOrAlign"
        End If

        ' Widths are fixed in pixels, and the ControlWidth setter does not change them.
        Me.txtAreaCode.Width = Unit.Pixel(40)
        Me.txtPhone_1.Width = Unit.Pixel(40)
        Me.txtPhone_2.Width = Unit.Pixel(48)

        Me.txtAreaCode.ToolTip = "area code"
        Me.txtPhone_1.ToolTip = "phone - first 3 numbers"
        Me.txtPhone_2.ToolTip = "phone last four numbers"

        Me.lblTitle.Visible = True
        Me.lblLeftParenthesis.Visible = True
        Me.lblLeftParenthesis.Text = "("
        Me.lblRightParenthesis.Visible = True
        Me.lblRightParenthesis.Text = ")"
        Me.lblSeperator.Visible = True
        Me.lblSeperator.Text = " - "

        Me.txtAreaCode.Visible = True
        ' MaxLength caps typing at 3, 3 and 4 characters, and the same number is passed to the
        ' key-up script as the length of each box.
        Me.txtAreaCode.MaxLength = 3
        Me.txtPhone_1.Visible = True
        Me.txtPhone_1.MaxLength = 3
        Me.txtPhone_2.Visible = True
        Me.txtPhone_2.MaxLength = 4

        Me.Controls.Add(Me.lblTitle)


        Me.Controls.Add(Me.lblLeftParenthesis)
        Me.Controls.Add(Me.txtAreaCode)
        Me.Controls.Add(Me.lblRightParenthesis)
        Me.Controls.Add(Me.txtPhone_1)
        Me.Controls.Add(Me.lblSeperator)
        Me.Controls.Add(Me.txtPhone_2)
        ' The attributes are added after the boxes join Controls so that ClientID carries this
        ' control's naming prefix. For the area code the handler reads tabToNext(this, '<area code
        ' client ID>', 3, '<first part client ID>'). The last box gets no key-up handler.
        txtAreaCode.Attributes.Add("onkeyup", GetOnKeyUpJavascript(txtAreaCode, txtPhone_1))
        txtPhone_1.Attributes.Add("onkeyup", GetOnKeyUpJavascript(txtPhone_1, txtPhone_2))
        txtAreaCode.Attributes.Add("onfocus", "focusevent()")
        txtPhone_1.Attributes.Add("onfocus", "focusevent()")
        AddValidators()

        ' Runs last, after the boxes have their final UniqueIDs, so the posted text is looked up
        ' under the same names the browser sent it with.
        SetValuesFromRequest()
    End Sub

    ''' <summary>
    ''' Adds one CustomValidator per box. Each uses Display None, so its message appears only
    ''' through the ValidatorCalloutExtender whose TargetControlID names it. Only client functions
    ''' are given here; the server-side check is Validate.
    ''' </summary>
    Private Sub AddValidators()
        Dim threeDigitValidator1 As New CustomValidator()
        threeDigitValidator1.ID = "compare_One"
        threeDigitValidator1.ClientValidationFunction = "ValidateThreeDigits"
        threeDigitValidator1.ErrorMessage = "Area code should be 3 digits."
        threeDigitValidator1.ControlToValidate = Me.txtAreaCode.ID
        threeDigitValidator1.Display = ValidatorDisplay.None
        ' With ValidateEmptyText False, an empty area code skips the client check, and the middle
        ' validator keeps the same default. The last validator sets it True so ValidatePhone runs
        ' even on an empty box.
        threeDigitValidator1.ValidateEmptyText = False
        Me.Controls.Add(threeDigitValidator1)
        Dim threeDigitValidator1Callout As New AjaxControlToolkit.ValidatorCalloutExtender()
        threeDigitValidator1Callout.ID = "vcoOne"
        threeDigitValidator1Callout.TargetControlID = "compare_One"
        threeDigitValidator1Callout.Width = Unit.Pixel(200)
        Me.Controls.Add(threeDigitValidator1Callout)

        Dim threeDigitValidator2 As New CustomValidator()
        threeDigitValidator2.ID = "compare_Two"
        threeDigitValidator2.ClientValidationFunction = "ValidateThreeDigits"
        threeDigitValidator2.ErrorMessage = "Middle part of phone # should be 3 digits."
        threeDigitValidator2.ControlToValidate = Me.txtPhone_1.ID
        threeDigitValidator2.Display = ValidatorDisplay.None
        Me.Controls.Add(threeDigitValidator2)

        Dim threeDigitValidator2Callout As New AjaxControlToolkit.ValidatorCalloutExtender()
        threeDigitValidator2Callout.ID = "vcoTwo"
        threeDigitValidator2Callout.TargetControlID = "compare_Two"
        threeDigitValidator2Callout.Width = Unit.Pixel(200)
        Me.Controls.Add(threeDigitValidator2Callout)

        Dim fourDigitValidator1 As New CustomValidator()
        fourDigitValidator1.ID = "compare_Three"
        fourDigitValidator1.ClientValidationFunction = "ValidatePhone"
        fourDigitValidator1.ErrorMessage = "Phone number digits are only partially completed."
        fourDigitValidator1.ValidateEmptyText = True
        fourDigitValidator1.ControlToValidate = Me.txtPhone_2.ID
        fourDigitValidator1.Display = ValidatorDisplay.None
        Me.Controls.Add(fourDigitValidator1)
        Dim fourDigitValidator1Callout As New AjaxControlToolkit.ValidatorCalloutExtender()
        fourDigitValidator1Callout.ID = "vcoThree"
        fourDigitValidator1Callout.TargetControlID = "compare_Three"
        fourDigitValidator1Callout.Width = Unit.Pixel(200)
        Me.Controls.Add(fourDigitValidator1Callout)

    End Sub
    ''' <summary>
    ''' HttpRequest's indexer searches the query string, form, cookies and server variables. A key
    ''' absent from all of them, as on a first GET, returns Nothing and leaves the box unchanged.
    ''' HttpContext.Current must be set, so this works only within a request.
    ''' </summary>
    Private Sub SetValuesFromRequest()
        Dim request As System.Web.HttpRequest = HttpContext.Current.Request

        ' sets the value in the text box based on what came back from the server
        If Not request(txtAreaCode.UniqueID) Is Nothing Then
            Me.txtAreaCode.Text = request(Me.txtAreaCode.UniqueID).ToString
        End If
        If Not request(txtPhone_1.UniqueID) Is Nothing Then
            Me.txtPhone_1.Text = request(Me.txtPhone_1.UniqueID).ToString
        End If
        If Not request(txtPhone_2.UniqueID) Is Nothing Then
            Me.txtPhone_2.Text = request(Me.txtPhone_2.UniqueID).ToString
        End If
    End Sub

    ''' <summary>
    ''' Builds the key-up call for one box from its client ID, its MaxLength and the next box's
    ''' client ID. Both boxes must already be in the control tree for ClientID to include the naming
    ''' prefix.
    ''' </summary>
    Private Function GetOnKeyUpJavascript(ByVal txt1 As TextBox, txt2 As TextBox) As String
        Dim js As String = "tabToNext(this, '{0}', {1}, '{2}');"
        Return String.Format(js, txt1.ClientID, txt1.MaxLength.ToString(), txt2.ClientID)

    End Function
#End Region
#Region "Properties"
    Public Property AutoPostBack As Boolean Implements IInputControl.AutoPostBack
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property BoundProperty As String Implements IInputControl.BoundProperty
        Get
            If Me.ViewState.Item("boundproperty") Is Nothing Then
                Return ""
            Else
                Return Me.ViewState.Item("boundproperty").ToString
            End If

        End Get
        Set(value As String)
            Me.ViewState.Item("boundproperty") = value
        End Set
    End Property

    Public Property ControlType As String Implements IInputControl.ControlType
        Get
            Return "PhoneInput"
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Reads the "Width" ViewState entry and gives Unit.Empty when it is absent; the setter stores
    ''' nothing.
    ''' </summary>
    Public Property ControlWidth As System.Web.UI.WebControls.Unit Implements IInputControl.ControlWidth
        Get
            Me.EnsureChildControls()
            Dim o As Object = Me.ViewState("Width")
            Return If((o Is Nothing), Unit.Empty, CType(o, Unit))
        End Get
        Set(value As System.Web.UI.WebControls.Unit)
            'this control uses only set widths
        End Set
    End Property

    ''' <summary>
    ''' Reports the area code box's class. The setter only ensures the children exist and keeps the
    ''' classes set in CreateChildControls.
    ''' </summary>
    Public Property cssClassControl As String Implements IInputControl.cssClassControl
        Get
            Me.EnsureChildControls()
            Return Me.txtAreaCode.CssClass
        End Get
        Set(value As String)
            Me.EnsureChildControls()
            'this control sets its own set of classes
        End Set
    End Property

    Public Property cssClassLabel As String Implements IInputControl.cssClassLabel
        Get
            Me.EnsureChildControls()
            Return Me.lblTitle.CssClass
        End Get
        Set(value As String)
            Me.EnsureChildControls()
            Me.lblTitle.CssClass = value
        End Set
    End Property

    Public Property DataSource As Object Implements IInputControl.DataSource
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    Public Property DataTextField As String Implements IInputControl.DataTextField
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property DataValueField As String Implements IInputControl.DataValueField
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Public ReadOnly Property DisplayText As String Implements IInputControl.DisplayText
        Get
            Return Me.Value
        End Get
    End Property

    ''' <summary>
    ''' The getter reports only the area code box, while the setter enables or disables all three
    ''' boxes together.
    ''' </summary>
    Public Property Editable As Boolean Implements IInputControl.Editable
        Get
            Me.EnsureChildControls()
            Return Me.txtAreaCode.Enabled
        End Get
        Set(value As Boolean)
            Me.EnsureChildControls()
            Me.txtAreaCode.Enabled = value
            Me.txtPhone_1.Enabled = value
            Me.txtPhone_2.Enabled = value
        End Set
    End Property


    Public Property IsSpecialFieldControl As Boolean Implements IInputControl.IsSpecialFieldControl
        Get
            If Me.ViewState.Item("isspecialfieldcontrol") Is Nothing Then
                Return False
            Else
                Return CType(Me.ViewState.Item("isspecialfieldcontrol"), Boolean)
            End If
        End Get
        Set(value As Boolean)
            Me.ViewState.Item("isspecialfieldcontrol") = value
        End Set
    End Property

    Public ReadOnly Property Items As System.Web.UI.WebControls.ListItemCollection Implements IInputControl.Items
        Get
            Return Nothing
        End Get
    End Property

    Public Property LabelWidth As System.Web.UI.WebControls.Unit Implements IInputControl.LabelWidth
        Get
            Me.EnsureChildControls()
            Return Me.lblTitle.Width
        End Get
        Set(value As System.Web.UI.WebControls.Unit)
            Me.EnsureChildControls()
            Me.lblTitle.Width = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in ViewState with False as the default. The setter rewrites the title right away so
    ''' the marker and bold text follow the new state.
    ''' </summary>
    Public Property Required As Boolean Implements IInputControl.Required
        Get
            Me.EnsureChildControls()
            If Me.ViewState.Item("required") Is Nothing Then
                Return False
            Else
                Return CType(Me.ViewState.Item("required"), Boolean)
            End If
        End Get
        Set(value As Boolean)
            Me.EnsureChildControls()


            Me.ViewState.Item("required") = value
            SetTitleLabel()
        End Set
    End Property

    Public Property RequiredText As String Implements IInputControl.RequiredText
        Get
            If Me.ViewState.Item("requiredtext") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState.Item("requiredtext"))
            End If


        End Get
        Set(value As String)
            Me.ViewState.Item("requiredtext") = value
            SetTitleLabel()
        End Set
    End Property

    Public Property Title As String Implements IInputControl.Title
        Get
            Me.EnsureChildControls()
            If Me.ViewState.Item("title") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState.Item("title"))
            End If
        End Get
        Set(value As String)
            Me.EnsureChildControls()
            Me.ViewState.Item("title") = value
            SetTitleLabel()
        End Set
    End Property

    ''' <summary>
    ''' Joins the three boxes with no separators when each passes IsNumeric: "555", "123", "4567"
    ''' gives "5551234567". Any empty part yields "". IsNumeric is looser than Validate, so text
    ''' such as "1.5" passes here; the strict 3-3-4 digit rule is only in Validate and IsValid.
    ''' </summary>
    Public Property Value As String Implements IInputControl.Value
        Get
            Me.EnsureChildControls()

            If IsNumeric(txtAreaCode.Text) And IsNumeric(txtPhone_1.Text) _
                   And IsNumeric(txtPhone_2.Text) Then
                Dim phoneNumber As String = txtAreaCode.Text & txtPhone_1.Text & txtPhone_2.Text
                Return phoneNumber
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ' Goes through SetControlsFromValue, so only a ten-character string fills the boxes
            ' and anything else clears them.
            Me.EnsureChildControls()
            SetControlsFromValue(value)
        End Set
    End Property
    ''' <summary>
    ''' Runs Validate on each read; the result is not cached.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return Validate()
        End Get
    End Property
#End Region

#Region "Events"

    Public Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged

#End Region
End Class
