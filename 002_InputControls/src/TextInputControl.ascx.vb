' Shows one text value as a title label plus a single TextBox, as the plain-text IInputControl.
' CreateChildControls builds the pair, and most accessors call EnsureChildControls so they work
' before the page creates the children. Title, Required and RequiredText persist in ViewState and
' rebuild the label text when set. Value, widths, classes and AutoPostBack pass straight through
' to the label or the box. Editable works by hiding the box rather than disabling it.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web.UI.WebControls

Public Class TextInputControl
    Inherits System.Web.UI.WebControls.WebControl
    Implements IInputControl, System.Web.UI.INamingContainer

    ''' <summary>
    ''' Created in CreateChildControls and Nothing before it runs.
    ''' </summary>
    Private lblTitle As Label
    Private txtValue As TextBox

    Protected Overrides Sub CreateChildControls()

        'Create the classes for the inner controls
        lblTitle = New Label()

        'Set properties for inner controls
        lblTitle.Visible = True

        'Add the inner controls
        Me.Controls.Add(lblTitle)
        ' The label takes this control's own ID. Inside the naming container its UniqueID still
        ' differs from the container's.
        lblTitle.ID = Me.ID
        txtValue = New TextBox()
        txtValue.ID = "inpt"
        ' txtValue already exists at this point, so Editable reads the box's default Visible of
        ' True and the box starts shown. The Nothing check in Editable matters only before this
        ' method runs.
        txtValue.Visible = Editable
        Me.Controls.Add(txtValue)

        ' Points the label's for attribute at the box through its fixed ID "inpt".
        lblTitle.AssociatedControlID = "inpt"

    End Sub

    Private Sub PlaceControls()


    End Sub
    Public Property ControlWidth() As System.Web.UI.WebControls.Unit Implements IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Return txtValue.Width
        End Get
        Set(value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
            txtValue.Width = value
        End Set
    End Property

    Public Property cssClassControl() As String Implements IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return txtValue.CssClass
        End Get
        Set(value As String)

            EnsureChildControls()
            txtValue.CssClass = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in ViewState. When it is empty, SetTitleLabel falls back to "*" as the required
    ''' marker.
    ''' </summary>
    Public Property RequiredText() As String Implements IInputControl.RequiredText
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

    Public Property Editable() As Boolean Implements IInputControl.Editable
        Get
            ' Unlike the other accessors, this getter does not create the children, so it reports
            ' False before CreateChildControls has run.
            If txtValue Is Nothing Then
                Return False
            End If
            Return txtValue.Visible
        End Get
        Set(value As Boolean)
            EnsureChildControls()
            ' A hidden box is left out of the rendered output, while the label still shows.
            txtValue.Visible = value
        End Set
    End Property

    Public Property LabelWidth() As System.Web.UI.WebControls.Unit Implements IInputControl.LabelWidth
        Get
            EnsureChildControls()
            Return lblTitle.Width
        End Get
        Set(value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()

            lblTitle.Width = value
        End Set
    End Property

    Public Property Required() As Boolean Implements IInputControl.Required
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

    ''' <summary>
    ''' Stored in ViewState so it survives postbacks. Setting it rebuilds the label so the shown
    ''' text follows.
    ''' </summary>
    Public Property Title() As String Implements IInputControl.Title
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


    ''' <summary>
    ''' Writes Title, then the marker, then a colon. For example, Title "Name" with Required set and
    ''' RequiredText "(req)" gives "Name(req):" in bold. Reading Required first creates the
    ''' children, so lblTitle exists when the RequiredText setter calls this without ensuring them.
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
    ''' Passes straight through to the box's Text, with no trimming or format check.
    ''' </summary>
    Public Property Value() As String Implements IInputControl.Value
        Get
            EnsureChildControls()
            Return txtValue.Text
        End Get
        Set(value As String)

            EnsureChildControls()
            txtValue.Text = value
        End Set
    End Property

    Public Property BoundProperty() As String Implements IInputControl.BoundProperty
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

    Public Property DataSource As Object Implements IInputControl.DataSource
        Get
            Return Nothing
        End Get
        Set(value As Object)

        End Set
    End Property

    Public Property DataValueField() As String Implements IInputControl.DataValueField
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property DataTextField() As String Implements IInputControl.DataTextField
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property IsSpecialFieldControl() As Boolean Implements IInputControl.IsSpecialFieldControl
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

    Public Property ControlType() As String Implements IInputControl.ControlType
        Get
            Return "Text"
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Passes through to the box, so when set, a change of text posts the page back.
    ''' </summary>
    Public Property AutoPostBack() As Boolean Implements IInputControl.AutoPostBack
        Get
            EnsureChildControls()
            Return txtValue.AutoPostBack
        End Get
        Set(value As Boolean)
            EnsureChildControls()
            txtValue.AutoPostBack = value
        End Set
    End Property

    Public ReadOnly Property Items As System.Web.UI.WebControls.ListItemCollection Implements IInputControl.Items
        Get
            Return Nothing
        End Get
    End Property

    Public Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged
    ''' <summary>
    ''' Same as Value, since a text box has no separate display form.
    ''' </summary>
    Public ReadOnly Property DisplayText As String Implements IInputControl.DisplayText
        Get
            Return Value
        End Get
    End Property
    ''' <summary>
    ''' Does not ensure the children exist. Call it after CreateChildControls has run, or txtValue
    ''' is Nothing.
    ''' </summary>
    Public Sub SetMaxTextLength(ByVal maxTextLength As Integer)
        txtValue.MaxLength = maxTextLength
    End Sub


End Class
