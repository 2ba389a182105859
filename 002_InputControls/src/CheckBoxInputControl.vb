Option Strict On
Option Explicit On 
Imports System.web.ui
Imports System.Web.UI.WebControls
Imports System.Drawing
''' <summary>
''' A caption label plus one checkbox, exposed through IInputControl. Its Value is the text "True"
''' or "False".
''' </summary>
Public Class CheckBoxInputControl : Inherits Webcontrol : Implements IInputControl, INamingContainer
    Dim lblTitle As Label
    Dim chkValue As CheckBox

    Public Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged
    ''' <summary>
    ''' The label is added before the checkbox so it renders first. INamingContainer scopes the ID
    ''' "chk" to this control, which lets AssociatedControlID below find it.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        'FIRST CONTROL CREATED. SET VARIABLES
        Me.lblTitle = New Label
        Me.lblTitle.Visible = True
        Me.chkValue = New CheckBox
        Me.chkValue.ID = "chk"
        Me.chkValue.Visible = True

        'THEN ADD CONTROLS TO THE CONTAINER
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.chkValue)

        'THIS ONE ASSOCIATES THE LABEL OBJECT WITH
        'THE CHECKBOX. CLICKING ON THE LABEL
        'WILL TRANSFER FOCUS TO THE CONTROL
        lblTitle.AssociatedControlID = "chk"
    End Sub

#Region "Input Control Properties"

    'INDICATE THE SIZE OF THE CONTROL. NOTE THAT THE
    'CONTROLWIDTH MAY BE SET USING THE TEXT PROPERTIES
    'DESIRED: "XX%" or "XXpt" or "XX" (XX%, XXpt or XX will
    'be interpreted as %, pixels or pixels respectively
    'with the VB.NET text conversion
    Public Property ControlWidth() As Unit Implements IInputControl.ControlWidth
        Get
            ' The width applies to the checkbox only. LabelWidth sizes the caption.
            EnsureChildControls()
            Return chkValue.Width()
        End Get
        Set(ByVal value As Unit)
            EnsureChildControls()
            chkValue.Width = value
        End Set
    End Property

    'THE cssClassControl, cssClassLabel and cssClassLabel
    'properties allow the developer to pass in a "style" string that
    'may be whatever the developer desires. These correspond to the
    'CSS style declarations (to be placed as a control's class=" "
    'attribute). The designer may pass in any such style.

    'THIS PROPERTY ALLOWS FOR THE CONTROL ITSELF TO HAVE A DIFFERENT
    'CSS STYLE THAN THE LABEL
    Public Property cssClassControl() As String Implements IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return chkValue.CssClass()
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            chkValue.CssClass = value
        End Set
    End Property

    'THE TEXT ASSIGNED TO THE REQUIRED MARK SET FROM REQUIRED
    'PROPERTY. THE CONVENTION FOR REQUIRED INPUTS IS A RED '*',
    'BUT THIS ALLOWS IT TO BE CHANGED IF NEEDED
    Public Property RequiredText() As String Implements IInputControl.RequiredText
        Get
            If Me.ViewState("requiredtext") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState("requiredtext"))
            End If
        End Get
        Set(ByVal Value As String)
            Me.ViewState("requiredtext") = Value
            SetTitleLabel()
        End Set
    End Property

    'THIS PROPERTY ALLOWS FOR THE LABEL TO HAVE A DIFFERENT
    'CSS STYLE THAN THE CONTROL ITSELF

    Public Property cssClassLabel() As String Implements IInputControl.cssClassLabel
        Get
            EnsureChildControls()
            Return lblTitle.CssClass()
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            lblTitle.CssClass = value
        End Set
    End Property


    'INDICATE WHETHER THE CONTROL IS EDITABLE. INSTEAD OF
    'ENABLED AND DISABLED, WHICH ARE UGLY BY DEFAULT, WE WILL USE
    'A WHITE BACKGROUND FOR EDITABLE AND LIGHT GRAY FOR NON_EDITABLE.
    'DISABLED VALUES ARE NOT SAVE WHEN THE FORM IS POSTED BACK,
    'WHICH IN THIS APPLICATION IS UNDESIRABLE
    Public Property Editable() As Boolean Implements IInputControl.Editable
        Get
            EnsureChildControls()
            Return chkValue.Enabled()
        End Get
        Set(ByVal value As Boolean)
            EnsureChildControls()
            ' The getter reports Enabled only. The background colour is just a visual cue set
            ' alongside it.
            If value Then
                Me.chkValue.Enabled = True
                Me.chkValue.BackColor = Color.White
            Else
                Me.chkValue.Enabled = False
                Me.chkValue.BackColor = Color.LightGray
            End If
        End Set
    End Property


    'INDICATE THE SIZE OF THE LABEL. NOTE THAT THE
    'LABELWIDTH MAY BE SET USING THE TEXT PROPERTIES
    'DESIRED: "XX%" or "XXpt" or "XX" (XX%, XXpt or XX will
    'be interpreted as %, pixels or pixels respectively
    'with the VB.NET text conversion
    Public Property LabelWidth() As Unit Implements IInputControl.LabelWidth
        Get
            EnsureChildControls()
            Return lblTitle.Width()
        End Get
        Set(ByVal value As Unit)
            EnsureChildControls()
            lblTitle.Width = value
        End Set
    End Property

    'USED ONLY FOR INPUT. DETERMINES WHETHER AN '*' IS APPENDED
    '(OR OTHERWISE SHOWN) TO THE LABEL
    Public Property Required() As Boolean Implements IInputControl.Required
        Get
            EnsureChildControls()
            If Me.ViewState("required") Is Nothing Then
                Return False
            Else
                Return CBool(Me.ViewState("required"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            Me.ViewState("required") = Value
            SetTitleLabel()
        End Set
    End Property

    'THE LABEL DESCRIBING THE INPUT FIELD. CAPTION OF LABEL
    Public Property Title() As String Implements IInputControl.Title
        Get
            EnsureChildControls()
            If Me.ViewState("title") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState("title"))
            End If
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            Me.ViewState("title") = Value
            SetTitleLabel()
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the caption from Title, Required and RequiredText. Example: Title "Active",
    ''' required, with no RequiredText gives "Active*:" in bold. Not required gives "Active:" in
    ''' normal weight. The colon is always appended, even when the title is empty.
    ''' </summary>
    Private Sub SetTitleLabel()
        Dim Reqd As String
        If Me.Required Then
            Reqd = RequiredText
            If Reqd.Equals("") Then Reqd = "*"
        Else
            Reqd = ""
        End If
        lblTitle.Text = Title() & Reqd & ":"
        lblTitle.Font.Bold = Me.Required()
    End Sub

    'ASSIGN AND RETRIEVE THE VALUE OF THE INPUT. CONVERSION TO
    'ANOTHER TYPE OF NECESSARY MAY BE MADE LATER
    Public Property Value() As String Implements IInputControl.Value
        Get
            EnsureChildControls()
            ' Always one of the two literals "True" or "False", never empty, so the setter below
            ' can read it back.
            If chkValue.Checked Then
                Return "True"    'FOR COMPATIBLILTY WITH SQL BIT VALUE CONVENTION
            Else
                Return "False"
            End If
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ' Matching ignores case, and only "true" checks the box. Any other text, including "1"
            ' or an empty string, leaves it unchecked.
            If UCase(Value) = "TRUE" Then
                chkValue.Checked = True
            Else
                chkValue.Checked = False
            End If
        End Set

    End Property

    'THIS IS THE NAME OF THE FIELD IN THE DATABASE TO WHICH
    'THIS CONTROL IS MAPPED. USED TO INSTANTIATE CLASS
    Public Property BoundProperty() As String Implements IInputControl.BoundProperty
        Get
            ' Kept in ViewState so it survives postback without the child controls being built.
            If Me.ViewState("boundproperty") Is Nothing Then
                Return ""
            Else
                Return Me.ViewState("boundproperty").ToString
            End If
        End Get
        Set(ByVal value As String)
            Me.ViewState("boundproperty") = value
        End Set
    End Property

#End Region

#Region "CheckBox Specific Properties"

    'IF STATE OF CONTROL MAY BE HELD IN STATE. DO WE NEED THIS? FOR NOW
    'WILL NOT USE, BUT MAY WITH POSTBACK
    Public Property Checked() As Boolean
        Get
            EnsureChildControls()
            Return chkValue.Checked
        End Get
        Set(ByVal value As Boolean)
            EnsureChildControls()
            chkValue.Checked = value
        End Set
    End Property

#End Region
#Region "WebControl Properties"

    ''' <summary>
    ''' The data-binding members exist only to satisfy IInputControl. Their getters return Nothing
    ''' or an empty string, and their setters discard the value.
    ''' </summary>
    Public Property DataSource() As Object Implements IInputControl.DataSource
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property

    Public Property DataValueField() As String Implements IInputControl.DataValueField
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property DataTextField() As String Implements IInputControl.DataTextField
        Get
            Return ""
        End Get
        Set(ByVal Value As String)
        End Set
    End Property


#End Region


#Region "Identifiers and Indicators"

    Public Property IsSpecialFieldControl() As Boolean Implements IInputControl.IsSpecialFieldControl
        Get
            If Me.ViewState("isspecialfieldcontrol") Is Nothing Then
                Return False
            Else
                Return CBool(Me.ViewState("isspecialfieldcontrol"))
            End If
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("isspecialfieldcontrol") = Value
        End Set
    End Property

    ''' <summary>
    ''' Fixed type tag. Assignments are ignored.
    ''' </summary>
    Public Property ControlType() As String Implements IInputControl.ControlType
        Get
            Return "CheckBox"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

#End Region


#Region "Properties specific to CheckBox"

    Public Property AutoPostBack() As Boolean Implements IInputControl.AutoPostBack
        Get
            EnsureChildControls()
            Return Me.chkValue.AutoPostBack()
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            Me.chkValue.AutoPostBack = Value
        End Set
    End Property

    ''' <summary>
    ''' Always Nothing for a single checkbox, so callers going through IInputControl.Items must
    ''' allow for that.
    ''' </summary>
    Public ReadOnly Property Items() As ListItemCollection Implements IInputControl.Items
        Get
            Return Nothing
        End Get
    End Property


#End Region
    ''' <summary>
    ''' Same text as Value, either "True" or "False".
    ''' </summary>
    Public ReadOnly Property DisplayText() As String Implements IInputControl.DisplayText
        Get
            Return Value
        End Get
    End Property
End Class
