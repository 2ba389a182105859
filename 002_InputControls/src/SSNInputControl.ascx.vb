' Collects a nine-digit SSN in three text boxes of three, two and four digits, shown with a title
' label and dash separators, as one IInputControl. CreateChildControls builds the boxes, the
' client-side validators with their callouts, and the keyup script that moves focus from a full
' box to the next one. Most properties call EnsureChildControls first, so they can be read or set
' before the page creates the children. Value joins the three boxes on read and splits a
' nine-character string on write. Validate and IsValid check the boxes on the server, and
' SetValueFromRequest copies posted values back into them. Title, Required and RequiredText
' persist in ViewState, and each rebuilds the label text when set.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class SSNInputControl
    Inherits System.Web.UI.WebControls.WebControl
    Implements InputControls.IInputControl, INamingContainer

    Private Const _CLASS_NAME As String = "SSNInputControl"

    ''' <summary>
    ''' Created in CreateChildControls and Nothing until then, which is why the accessors below call
    ''' EnsureChildControls before touching them.
    ''' </summary>
    Protected lblTitle As Label
    Protected lblDash_1 As Label
    Protected lblDash_2 As Label

    ''' <summary>
    ''' The three SSN parts in order. Their MaxLength values (3, 2, 4) also feed the tab-to-next
    ''' script.
    ''' </summary>
    Protected txtSSN_1 As TextBox
    Protected txtSSN_2 As TextBox
    Protected txtSSN_3 As TextBox

    ''' <summary>
    ''' Server-side check. A blank optional field passes. Once anything is typed, or the field
    ''' is required, each trimmed part must be exactly its full length (3, 2, 4) of digits. "123", "45", "6789" passes; "123", "4", "6789" fails.
    ''' </summary>
    Public Function Validate() As Boolean

        ' A required field goes on to the format check even when all boxes are blank, so blank
        ' required input returns False.
        If Required Or (txtSSN_1.Text.Trim.Length > 0 Or txtSSN_2.Text.Trim.Length > 0 Or txtSSN_3.Text.Trim.Length > 0) Then

            ' Like with # matches exactly one digit, so "12" or "12a" fails the first part.
            If txtSSN_1.Text.Trim Like "###" And (txtSSN_2.Text.Trim Like "##") And (txtSSN_3.Text.Trim Like "####") Then
                Return True
            Else

                Return False
            End If

        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Builds the label as Title, then the required marker, then a colon. Title "SSN" with Required
    ''' set and RequiredText empty gives "SSN*:" in bold; when not required it gives "SSN:". Reading
    ''' Required first runs EnsureChildControls, so lblTitle exists before it is written, even when
    ''' the RequiredText setter calls this without ensuring the children itself.
    ''' </summary>
    Private Sub SetTitleLabel()
        Dim sReq As String
        If Required Then
            sReq = RequiredText
            If sReq.Equals("") Then
                sReq = "*"
            End If
        Else
            sReq = ""
        End If
        lblTitle.Text = Title & sReq & ":"
        lblTitle.Font.Bold = Required
    End Sub
    ''' <summary>
    ''' Only a string of exactly nine characters is split, by positions 1-3, 4-5 and 6-9, so
    ''' "123456789" gives "123", "45", "6789". Any other length clears all three boxes. The
    ''' characters are not checked for digits here.
    ''' </summary>
    Private Sub SetControlsFromValue(ByVal value As String)
        ' A Nothing value throws on .Length and lands in the Catch, so it also clears the boxes.
        Try

            If value.Length <> 9 Then

                txtSSN_1.Text = String.Empty
                txtSSN_2.Text = String.Empty
                txtSSN_3.Text = String.Empty

            Else


                txtSSN_1.Text = Mid(value, 1, 3)
                txtSSN_2.Text = Mid(value, 4, 2)
                txtSSN_3.Text = Mid(value, 6, 4)


            End If
        Catch ex As Exception

            txtSSN_1.Text = String.Empty
            txtSSN_2.Text = String.Empty
            txtSSN_3.Text = String.Empty

        End Try
    End Sub

    ''' <summary>
    ''' Adds the children in render order: title, first part, dash, middle part, dash, last part,
    ''' then the validators and their callouts.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        'Create the classes for the inner controls
        lblTitle = New Label

        lblDash_1 = New Label

        lblDash_2 = New Label
        txtSSN_1 = New TextBox
        txtSSN_2 = New TextBox
        txtSSN_3 = New TextBox

        ' Fixed IDs give predictable UniqueID and ClientID values inside this naming container.
        ' The label, the validators, the keyup script and SetValueFromRequest all find the boxes
        ' through them.
        txtSSN_1.ID = "SSN1"
        txtSSN_2.ID = "SSN2"
        txtSSN_3.ID = "SSN3"

        ' Renders the title as a label for the first box, so clicking the title focuses that box.
        lblTitle.AssociatedControlID = "SSN1"

        txtSSN_1.CssClass = "formNoWidthOrAlign"
        txtSSN_2.CssClass = "formNoWidthOrAlign"
        txtSSN_3.CssClass = "formNoWidthOrAlign"

        ' An integer Unit is in pixels, sized roughly to the 3, 2 and 4 characters each box holds.
        txtSSN_1.Width = New Unit(40)
        txtSSN_2.Width = New Unit(20)
        txtSSN_3.Width = New Unit(60)

        If cssClassLabel = "" Then
            cssClassLabel = "labelSmallNoWidth"
        End If
        If cssClassControl = "" Then
            cssClassControl = "formNoWidthOrAlign"
        End If

        'Set properties for inner controls
        lblTitle.Visible = True

        lblDash_1.Visible = True
        lblDash_1.Text = "-"
        lblDash_2.Visible = True
        lblDash_2.Text = "-"


        lblDash_2.CssClass = "labelDateSep"
        lblDash_1.CssClass = "labelDateSep"

        txtSSN_1.Visible = True
        txtSSN_1.MaxLength = 3

        txtSSN_2.Visible = True
        txtSSN_2.MaxLength = 2

        txtSSN_3.Visible = True
        txtSSN_3.MaxLength = 4

        txtSSN_1.ToolTip = "SSN - 1st three digits"
        txtSSN_2.ToolTip = "SSN - middle two digits"
        txtSSN_3.ToolTip = "SSN - last four digits"

        'Add the inner controls
        Me.Controls.Add(lblTitle)
        Me.Controls.Add(txtSSN_1)
        Me.Controls.Add(lblDash_1)
        Me.Controls.Add(txtSSN_2)
        Me.Controls.Add(lblDash_2)
        Me.Controls.Add(txtSSN_3)
        AddValidators()

        ' Only the first two boxes get the tab-to-next handler, each pointing at the box after it.
        ' The last box has nowhere to move to.
        txtSSN_1.Attributes.Add("onkeyup", GetOnKeyUpJavascript(txtSSN_1, txtSSN_2))
        txtSSN_2.Attributes.Add("onkeyup", GetOnKeyUpJavascript(txtSSN_2, txtSSN_3))

        ' The control emits only the calls. The focusevent, tabToNext and validation script
        ' functions have to exist on the page for these handlers and validators to run.
        txtSSN_1.Attributes.Add("onfocus", "focusevent()")
        txtSSN_2.Attributes.Add("onfocus", "focusevent()")
    End Sub

    ''' <summary>
    ''' Adds one CustomValidator per box, each with Display None, so its message appears only in an
    ''' AjaxControlToolkit callout whose TargetControlID names that validator's ID. The checks run
    ''' in the named client functions. No ServerValidate handler is attached here; server-side
    ''' checking goes through Validate.
    ''' </summary>
    Private Sub AddValidators()
        'for first part of SSN
        Dim cv1 As CustomValidator = New CustomValidator()
        cv1.ID = "compare_One"
        cv1.ClientValidationFunction = "ValidateThreeDigits"
        cv1.ErrorMessage = "The first part of the SSN needs to be 3 digits."
        cv1.ControlToValidate = txtSSN_1.ID
        cv1.Display = ValidatorDisplay.None
        Me.Controls.Add(cv1)

        Dim vCo1 As New AjaxControlToolkit.ValidatorCalloutExtender
        vCo1.ID = "vcoOne"
        vCo1.TargetControlID = "compare_One"
        vCo1.Width = "200"
        Me.Controls.Add(vCo1)


        'for middle part of SSN
        Dim cv2 As CustomValidator = New CustomValidator()
        cv2.ID = "compare_Two"
        cv2.ClientValidationFunction = "ValidateTwoDigits"
        cv2.ErrorMessage = "The second part of the SSN needs to be 2 digits."
        cv2.ControlToValidate = txtSSN_2.ID
        cv2.Display = ValidatorDisplay.None
        Me.Controls.Add(cv2)

        Dim vCo2 As New AjaxControlToolkit.ValidatorCalloutExtender
        vCo2.ID = "vcoTwo"
        vCo2.TargetControlID = "compare_Two"
        vCo2.Width = "200"
        Me.Controls.Add(vCo2)


        'for last part of SSN
        Dim cv3 As CustomValidator = New CustomValidator()
        cv3.ID = "compare_Three"
        cv3.ClientValidationFunction = "ValidateSSN"
        cv3.ErrorMessage = "SSN digits are only partially completed."
        cv3.ControlToValidate = txtSSN_3.ID
        ' ValidateEmptyText makes this validator call its client function even when the last box
        ' is empty. The first two validators are not called for an empty box.
        cv3.ValidateEmptyText = True

        cv3.Display = ValidatorDisplay.None
        Me.Controls.Add(cv3)

        Dim vCo3 As New AjaxControlToolkit.ValidatorCalloutExtender
        vCo3.ID = "vcoThree"
        vCo3.TargetControlID = "compare_Three"
        vCo3.Width = "200"
        Me.Controls.Add(vCo3)

    End Sub
    ''' <summary>
    ''' Builds the keyup call for txt1 from its client ID, its MaxLength and the next box's client
    ''' ID, giving for example tabToNext(this, '&lt;first box id&gt;', 3, '&lt;second box id&gt;');.
    ''' </summary>
    Private Function GetOnKeyUpJavascript(ByVal txt1 As TextBox, ByVal txt2 As TextBox) As String
        Dim javascriptLine As String = "tabToNext(this, '{0}', {1}, '{2}');"
        Return String.Format(javascriptLine, txt1.ClientID, txt1.MaxLength.ToString, txt2.ClientID)
    End Function

    ''' <summary>
    ''' No postback support: reads always return False and the setter ignores the value.
    ''' </summary>
    Public Property AutoPostBack As Boolean Implements IInputControl.AutoPostBack
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Stored in ViewState so it survives postbacks. It reads as an empty string when never set.
    ''' </summary>
    Public Property BoundProperty As String Implements IInputControl.BoundProperty
        Get
            If ViewState("boundproperty") Is Nothing Then
                Return ""
            Else
                Return ViewState("boundproperty").ToString
            End If
        End Get
        Set(value As String)
            ViewState("boundproperty") = value
        End Set
    End Property

    Public Property ControlType As String Implements IInputControl.ControlType
        Get
            Return "SSN"
        End Get
        Set(value As String)

        End Set
    End Property
    ''' <summary>
    ''' Kept only in ViewState. Setting an empty Unit is ignored, so it cannot clear an earlier
    ''' width. An unset width reads back as an empty Unit.
    ''' </summary>
    Public Property ControlWidth As System.Web.UI.WebControls.Unit Implements IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Dim obj As Object = ViewState("Width")
            Return If((obj Is Nothing), New Unit(), CType(obj, Unit))
        End Get
        Set(value As System.Web.UI.WebControls.Unit)
            If Not value.IsEmpty Then
                EnsureChildControls()
                ViewState("Width") = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the first box's class. The setter only ensures the children exist and discards the
    ''' value, so all three boxes keep the class set in CreateChildControls.
    ''' </summary>
    Public Property cssClassControl As String Implements IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return txtSSN_1.CssClass
        End Get
        Set(value As String)
            EnsureChildControls()
        End Set
    End Property

    Public Property cssClassLabel As String Implements IInputControl.cssClassLabel
        Get
            EnsureChildControls()
            Return lblTitle.CssClass

        End Get
        Set(value As String)
            EnsureChildControls()
            lblTitle.CssClass = value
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
    ''' <summary>
    ''' Same as Value: the nine digits, or an empty string when any part is not numeric.
    ''' </summary>
    Public ReadOnly Property DisplayText As String Implements IInputControl.DisplayText
        Get
            Return Value
        End Get
    End Property

    ''' <summary>
    ''' Reads only the first box. The setter changes all three boxes together, which keeps that read
    ''' true for the whole control.
    ''' </summary>
    Public Property Editable As Boolean Implements IInputControl.Editable
        Get
            EnsureChildControls()
            Return txtSSN_1.Enabled
        End Get
        Set(value As Boolean)
            EnsureChildControls()
            txtSSN_1.Enabled = value
            txtSSN_2.Enabled = value
            txtSSN_3.Enabled = value

        End Set
    End Property

    Public Property IsSpecialFieldControl As Boolean Implements IInputControl.IsSpecialFieldControl
        Get
            If ViewState("isspecialfieldcontrol") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("isspecialfieldcontrol"))
            End If
        End Get
        Set(value As Boolean)
            ViewState("isspecialfieldcontrol") = value
        End Set
    End Property

    Public ReadOnly Property Items As System.Web.UI.WebControls.ListItemCollection Implements IInputControl.Items
        Get
            Return Nothing
        End Get
    End Property
    Public Property LabelWidth As System.Web.UI.WebControls.Unit Implements IInputControl.LabelWidth
        Get
            EnsureChildControls()
            Return lblTitle.Width
        End Get
        Set(value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
            lblTitle.Width = value

        End Set
    End Property

    ''' <summary>
    ''' Defaults to False when nothing has been stored. Setting it rebuilds the label so the marker
    ''' and bold text follow the new value.
    ''' </summary>
    Public Property Required As Boolean Implements IInputControl.Required
        Get
            EnsureChildControls()
            If ViewState("required") Is Nothing Then
                Return False
            Else
                Return CBool(ViewState("required"))
            End If

        End Get
        Set(value As Boolean)
            EnsureChildControls()
            ViewState("required") = value
            SetTitleLabel()
        End Set
    End Property

    Public Property RequiredText As String Implements IInputControl.RequiredText
        Get
            If ViewState("requiredtext") Is Nothing Then
                Return ""
            Else
                Return CStr(ViewState("requiredtext"))
            End If
        End Get
        Set(value As String)
            ViewState("requiredtext") = value
            SetTitleLabel()
        End Set
    End Property

    Public Property Title As String Implements IInputControl.Title
        Get
            EnsureChildControls()
            If ViewState("title") Is Nothing Then
                Return ""
            Else
                Return CStr(ViewState("title"))
            End If
        End Get
        Set(value As String)
            EnsureChildControls()
            ViewState("title") = value
            SetTitleLabel()
        End Set
    End Property

    Public Property Value As String Implements IInputControl.Value
        Get
            EnsureChildControls()
            ' All three boxes must pass IsNumeric or an empty string is returned. For example,
            ' "123", "45", "6789" gives "123456789", and any blank box gives "". Lengths are not
            ' checked here, so "12", "4", "6789" joins to "1246789".
            If (IsNumeric(txtSSN_1.Text) And IsNumeric(txtSSN_2.Text) And IsNumeric(txtSSN_3.Text)) Then

                Return (txtSSN_1.Text & txtSSN_2.Text & txtSSN_3.Text)
            Else
                Return ""
            End If
        End Get
        Set(value As String)

            ' Ensuring the children first gives SetControlsFromValue boxes to write into.
            EnsureChildControls()
            SetControlsFromValue(value)

        End Set
    End Property
    ''' <summary>
    ''' Copies each box's posted text from the current request, looked up by its UniqueID. A box
    ''' with no posted value keeps its current text. The method does not call EnsureChildControls,
    ''' so the children must already exist.
    ''' </summary>
    Public Sub SetValueFromRequest()
        If Current.Request(txtSSN_1.UniqueID) IsNot Nothing Then
            txtSSN_1.Text = (Current.Request(txtSSN_1.UniqueID))
        End If
        If Current.Request(txtSSN_2.UniqueID) IsNot Nothing Then
            txtSSN_2.Text = (Current.Request(txtSSN_2.UniqueID))
        End If
        If Current.Request(txtSSN_3.UniqueID) IsNot Nothing Then
            txtSSN_3.Text = (Current.Request(txtSSN_3.UniqueID))
        End If
    End Sub
    ''' <summary>
    ''' Re-runs Validate on every read; nothing is cached.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return Validate()
        End Get
    End Property
    Public Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged
End Class
