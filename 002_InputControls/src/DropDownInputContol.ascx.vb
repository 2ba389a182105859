' Wraps a single drop-down list with a title label and exposes it through the shared input-control
' interface. CreateChildControls makes the two children, and most properties call
' EnsureChildControls before passing width, CSS, enabling, binding and postback settings straight
' to the list. Title, Required and RequiredText are kept in ViewState and rebuilt into the label
' text by SetTitleLabel. Value reads and writes either the selected item's value or, when
' IsSpecialFieldControl is set, its display text. The list's own SelectedIndexChanged is re-raised
' as this control's event.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), ToolboxData("<{0}:DropDownInputContol runat=server></{0}:DropDownInputContol>")> _
Public Class DropDownInputContol
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer
    Implements InputControls.IInputControl
    Private lblTitle As Label

    ''' <summary>
    ''' WithEvents lets the Handles clause on ddlValue_SelectedIndexChanged attach to whichever list
    ''' CreateChildControls assigns.
    ''' </summary>
    Private WithEvents ddlValue As DropDownList
    Protected Overrides Sub CreateChildControls()
        lblTitle = New Label
        lblTitle.Visible = True
        ddlValue = New DropDownList
        ddlValue.ID = "ddl"
        ddlValue.Visible = True
        ' Points the label at the list by the ID set just above, so it renders as a label for the
        ' list's client ID; the two strings must stay equal.
        lblTitle.AssociatedControlID = "ddl"
        Me.Controls.Add(lblTitle)
        Me.Controls.Add(ddlValue)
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

    Public Property ControlWidth() As System.Web.UI.WebControls.Unit Implements InputControls.IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Return Me.ddlValue.Width
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
            ddlValue.Width = Value
        End Set
    End Property
    Public Property cssClassControl() As String Implements InputControls.IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return ddlValue.CssClass
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ddlValue.CssClass = Value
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
    Public Property Editable() As Boolean Implements InputControls.IInputControl.Editable
        Get
            EnsureChildControls()
            Return ddlValue.Enabled
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            ' Disabling also paints the list light grey, and enabling restores white.
            If Value Then
                ddlValue.BackColor = Color.White
                ddlValue.Enabled = True
            Else
                ddlValue.BackColor = Color.LightGray
                ddlValue.Enabled = False
            End If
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
    Public Property RequiredText() As String Implements IInputControl.RequiredText
        Get
            If Me.ViewState("requiredtext") Is Nothing Then Return ""
            Return CStr(Me.ViewState("requiredtext"))
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            Me.ViewState("requiredtext") = Value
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
            Me.ViewState("title") = Value
            Me.SetTitleLabel()
        End Set
    End Property
    Private Sub SetTitleLabel()
        ' Example: Title "Role" with Required True and no RequiredText gives bold "Role*:"; with
        ' Required False it gives "Role:".
        Me.lblTitle.Text = Title + CStr(IIf(Required, IIf(Me.RequiredText.Equals(""), "*", Me.RequiredText), "")) + ":"
        Me.lblTitle.Font.Bold = Required
    End Sub

    Public Property Value() As String Implements InputControls.IInputControl.Value
        Get
            EnsureChildControls()

            'Setting this value equal to the SelectedText breaks other applications which require
            '       setting the Value to the SelectedValue if it is a dropdown. Selecting text is only special case func

            Try
                ' In special mode SelectedItem is Nothing when the list has no items, so reading
                ' Text throws; the Catch turns that and any other failure into "".
                If Me.IsSpecialFieldControl Then
                    Return Me.ddlValue.SelectedItem.Text
                Else
                    Return ddlValue.SelectedValue
                End If
            Catch ex As Exception
                Return ""
            End Try


        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ' Matching ignores case and surrounding spaces, so " abc " selects an item whose value
            ' is "ABC". The first match wins, and no match leaves the current selection as it was.
            For i As Integer = 0 To Me.ddlValue.Items.Count - 1 Step 1
                If Value.Trim.ToUpper.Equals(ListItemValue(i)) Then
                    Me.ddlValue.SelectedIndex = i
                    Exit Property
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' Compares on display text in special mode and on item value otherwise, mirroring what the
    ''' Value getter returns.
    ''' </summary>
    Private Function ListItemValue(ByVal i As Integer) As String
        If Me.IsSpecialFieldControl Then
            Return Me.ddlValue.Items(i).Text.ToUpper.Trim
        Else
            Return Me.ddlValue.Items(i).Value.ToUpper.Trim
        End If
    End Function
    Public Property DataSource() As Object Implements IInputControl.DataSource
        Get
            EnsureChildControls()
            Return ddlValue.DataSource
        End Get
        Set(ByVal value As Object)
            EnsureChildControls()
            ddlValue.DataSource = value
        End Set
    End Property

    Public Property DataValueField() As String Implements IInputControl.DataValueField
        Get
            EnsureChildControls()
            Return ddlValue.DataValueField
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            ddlValue.DataValueField = value
        End Set
    End Property

    Public Property DataTextField() As String Implements IInputControl.DataTextField
        Get
            EnsureChildControls()
            Return ddlValue.DataTextField
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            ddlValue.DataTextField = value
        End Set
    End Property
    ''' <summary>
    ''' DropDownList.DataBind raises ArgumentOutOfRangeException when a SelectedValue set earlier is
    ''' not among the newly bound items; the first item is then selected instead.
    ''' </summary>
    Public Overrides Sub DataBind()
        Try
            ddlValue.DataBind()
        Catch ex As ArgumentOutOfRangeException
            ddlValue.SelectedIndex = 0
        End Try

    End Sub

    ''' <summary>
    ''' Switches Value and its setter between item text and item value; kept in ViewState so it
    ''' holds across postbacks.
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
            Return "Dropdown"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    Public Property AutoPostBack() As Boolean Implements InputControls.IInputControl.AutoPostBack
        Get
            EnsureChildControls()
            Return ddlValue.AutoPostBack
        End Get
        Set(ByVal value As Boolean)
            EnsureChildControls()
            ddlValue.AutoPostBack = value
        End Set
    End Property
    ''' <summary>
    ''' This and the next two properties reach the list without EnsureChildControls, so
    ''' CreateChildControls must already have run.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return ddlValue.SelectedIndex
        End Get
        Set(ByVal value As Integer)
            ddlValue.SelectedIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Item values must convert to Integer; CInt throws on an empty or non-numeric SelectedValue.
    ''' </summary>
    Public Property SelectedValue() As Integer
        Get
            Return CInt(ddlValue.SelectedValue)
        End Get
        Set(ByVal value As Integer)
            ddlValue.SelectedValue = CStr(value)
        End Set
    End Property


    Public Property SelectedItem() As String
        Get
            ' ListItem.ToString returns the item's Text.
            Return ddlValue.SelectedItem.ToString
        End Get
        Set(ByVal value As String)
            ' Each of the four recognised keys selects the item whose text is its spaced form, and
            ' that text must be in the list because FindByText returns Nothing otherwise. Any
            ' other key selects index 0.
            Select Case value
                Case "SupportBroker"
                    ddlValue.SelectedValue = ddlValue.Items.FindByText("Support Broker").Value
                Case "SupportBrokerAdmin"
                    ddlValue.SelectedValue = ddlValue.Items.FindByText("Support Broker Admin").Value
                Case "FMSA"
                    ddlValue.SelectedValue = ddlValue.Items.FindByText("FMSA").Value
                Case "FMSAAdmin"
                    ddlValue.SelectedValue = ddlValue.Items.FindByText("FMSA Admin").Value
                Case Else
                    ddlValue.SelectedIndex = 0
            End Select
        End Set
    End Property

    Public ReadOnly Property Items() As System.Web.UI.WebControls.ListItemCollection Implements InputControls.IInputControl.Items
        Get
            Return ddlValue.Items
        End Get
    End Property
    Public Event SelectedIndexChanged() Implements InputControls.IInputControl.SelectedIndexChanged
    ''' <summary>
    ''' Re-raises the inner list's change as this control's SelectedIndexChanged so pages can handle
    ''' it without reaching the child.
    ''' </summary>
    Private Sub ddlValue_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlValue.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged()
    End Sub

    Public ReadOnly Property DisplayText() As String Implements InputControls.IInputControl.DisplayText
        Get
            ' Index 0 is treated as the no-choice entry, as is -1 for no selection, so both show
            ' "None".
            If ddlValue.SelectedIndex <= 0 Then Return "None" Else Return ddlValue.SelectedItem.Text
        End Get
    End Property

    ''' <summary>
    ''' Attributes go straight onto the rendered select element, such as an onchange script.
    ''' </summary>
    Public Sub AddDropddownAttribute(ByVal attributeName As String, ByVal attributeValue As String)
        Me.ddlValue.Attributes.Add(attributeName, attributeValue)
    End Sub

    Public ReadOnly Property DropDownClientId() As Object
        Get
            ' ClientID carries this control's ID as a prefix because it is a naming container, so
            ' client script should use this rather than "ddl".
            Return Me.ddlValue.ClientID
        End Get
    End Property

End Class
