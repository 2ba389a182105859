Option Strict On
Option Explicit On 
Imports System.web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
''' <summary>
''' A caption beside a CheckBoxList, exposed through IInputControl. Its Value is a comma-separated
''' list of the checked items.
''' </summary>
<System.Web.UI.ToolboxData("<{0}:CheckBoxListInputControl runat=server></{0}:CheckBoxListInputControl>"), _
   System.ComponentModel.DefaultProperty("Text")> _
Public Class CheckBoxListInputControl : Inherits WebControl : Implements INamingContainer, IInputControl

    Dim lblTitle As Label
    ''' <summary>
    ''' WithEvents is needed for the Handles clause below. Assigning the new list in
    ''' CreateChildControls hooks that handler to it.
    ''' </summary>
    Dim WithEvents chkValueList As CheckBoxList

    Public Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged

    'USED MAINLY FOR SPECIALIZED CONTROL FOR DAYS OF THE WEEK, WHERE STRENGTH OF SATISFACTION
    'IS WHETHER TRAINING DONE ON A GIVEN DAY OF THE WEEK
    'WE ARE USING IT FOR NOW FOR MONTHS IN THE YEAR
    'WILL EXPECT VALUES AS BIT STRING - 0 for NO and 1 for YES which
    'can be translated into Boolean, if necessary
    Protected Overrides Sub CreateChildControls()
        'FIRST CONTROL CREATED. SET VARIABLES
        Me.lblTitle = New Label
        Me.lblTitle.Visible = True
        Me.chkValueList = New CheckBoxList
        Me.chkValueList.ID = "chklist"
        Me.chkValueList.Visible = True

        'THEN ADD CONTROLS TO THE CONTAINER
        Me.lblTitle.AssociatedControlID = "chklist"
        ' IsSpecialFieldControl is read here, when the children are built. It must therefore be
        ' set before anything triggers EnsureChildControls. When it is true, only the row is
        ' emitted and the host must supply the enclosing table.
        If Not Me.IsSpecialFieldControl Then Me.Controls.Add(New LiteralControl("<TABLE>"))
        Me.Controls.Add(New LiteralControl("<TR><TD align=right>"))
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(New LiteralControl("</TD><TD align=left>"))
        Me.Controls.Add(Me.chkValueList)
        Me.Controls.Add(New LiteralControl("</TD></TR>"))
        If Not Me.IsSpecialFieldControl Then Me.Controls.Add(New LiteralControl("</TABLE>"))
    End Sub


#Region "Input Control Properties"

    Public Property BoundProperty() As String Implements IInputControl.BoundProperty
        Get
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
    'INDICATE THE SIZE OF THE CONTROL. NOTE THAT THE
    'CONTROLWIDTH MAY BE SET USING THE TEXT PROPERTIES
    'DESIRED: "XX%" or "XXpt" or "XX" (XX%, XXpt or XX will
    'be interpreted as %, pixels or pixels respectively
    'with the VB.NET text conversion
    Public Property ControlWidth() As Unit Implements IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Return chkValueList.Width()
        End Get
        Set(ByVal value As Unit)
            EnsureChildControls()
            chkValueList.Width = value
        End Set
    End Property

    Public Property cssClassControl() As String Implements IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return chkValueList.CssClass()
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            chkValueList.CssClass = value
        End Set
    End Property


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
            Return chkValueList.Enabled()
        End Get
        Set(ByVal value As Boolean)
            EnsureChildControls()
            If value Then
                chkValueList.BackColor = Color.White
                chkValueList.Enabled = True
            Else
                chkValueList.BackColor = Color.LightGray
                chkValueList.Enabled = False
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
    ''' Same caption rule as the single checkbox: Title, then the required mark ("*" when
    ''' RequiredText is empty), then ":".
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
            ' THE LIST WILL RETURN AMONGST SELECTED ITEMS. RETURN VALUES AS CSV STRING
            ' NOTE THAT VALUES ARE STORED IN DB AS CSV
            ' VALUES MAY BE MONTHS 1 - 12 only, 0 - 6 only, etc
            EnsureChildControls()
            Dim i As Integer
            Dim CSV As String = ""
            Dim sep As String = ""
            ' Checked items are joined in list order, not in the order they were checked. Example:
            ' items 1 to 12 with 7 and 3 checked gives "3,7". With none checked the result is "".
            For i = 0 To chkValueList.Items.Count - 1
                If chkValueList.Items(i).Selected Then
                    CSV = CSV & sep & ListItemValue(i)
                    sep = ","
                End If
            Next i
            Return CSV
        End Get
        Set(ByVal Value As String)
            'WE HAVE A LIST OF VALUES FOR THIS ITEM (MULTI-SELECT).'
            'WE WILL CHECK EACH ITEM IN LIST, TO SEE IF THEY ARE ONE OF THE
            'ITEMS IN THE VALUE STRING. IF SO, SET THAT ITEM AS 'SELECTED'
            EnsureChildControls()
            ' Value must not be Nothing, since Split is called on it directly. The pieces are not
            ' trimmed, so "3, 7" checks item 3 but not item 7. Items are only ever checked here,
            ' never cleared, so earlier selections stay checked.
            Dim selvalues() As String = Value.Split(CChar(","))
            Dim i As Integer
            For i = 0 To chkValueList.Items.Count - 1
                ' The items must already be loaded, usually by DataBind, or there is nothing to
                ' match against.
                If IsInList(ListItemValue(i), selvalues) Then _
                    chkValueList.Items(i).Selected = True
            Next i
        End Set

    End Property
    ''' <summary>
    ''' A special field control compares and returns the item Text, otherwise the item Value. The
    ''' Value getter and setter both go through this, so they stay consistent.
    ''' </summary>
    Private Function ListItemValue(ByVal i As Integer) As String
        If Me.IsSpecialFieldControl Then
            Return chkValueList.Items(i).Text
        Else
            Return chkValueList.Items(i).Value
        End If
    End Function
    ''' <summary>
    ''' Exact match ignoring case, by linear scan. "jan" matches "JAN", but "Jan " does not.
    ''' </summary>
    Private Function IsInList(ByVal itemText As String, ByVal selectedList() As String) As Boolean
        Dim i As Integer
        For i = 0 To selectedList.Length - 1
            If itemText.ToUpper.Equals(selectedList(i).ToUpper) Then Return True
        Next
        Return False
    End Function
#End Region

#Region "WebControl Properties"

    ''' <summary>
    ''' These pass straight through to the inner list, built first if need be.
    ''' </summary>
    Public Property DataSource() As Object Implements IInputControl.DataSource
        Get
            EnsureChildControls()
            Return chkValueList.DataSource
        End Get
        Set(ByVal value As Object)
            EnsureChildControls()
            chkValueList.DataSource = value
        End Set
    End Property

    Public Property DataValueField() As String Implements IInputControl.DataValueField
        Get
            EnsureChildControls()
            Return chkValueList.DataValueField
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            chkValueList.DataValueField = Value
        End Set
    End Property

    Public Property DataTextField() As String Implements IInputControl.DataTextField
        Get
            EnsureChildControls()
            Return chkValueList.DataTextField
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            chkValueList.DataTextField = Value
        End Set
    End Property

    ''' <summary>
    ''' Only ArgumentOutOfRangeException is caught, and it falls back to checking just the first
    ''' item. Any other binding error propagates to the caller.
    ''' </summary>
    Public Overrides Sub DataBind()
        Try
            chkValueList.DataBind()
        Catch ex As ArgumentOutOfRangeException
            'IF BOUND FIELD DOES NOT CORRESPOND TO POSSIBLE VALUE OF COMBO BOX, IT GIVES
            'ERROR.  SET VALUES TO FIRST ITEM IN LIST, CAUSING VALUE IN DATABASE TO BE SELECTED.
            'BOUND FIELDS WHEN VALUES ARE KNOWN, WILL BE BOUND PROGRAMMATICALLY.
            chkValueList.SelectedIndex = 0
        End Try
    End Sub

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

    Public Property ControlType() As String Implements IInputControl.ControlType
        Get
            Return "CheckBoxList"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

#End Region


#Region "Properties specific to CheckBoxList"

    Public Property AutoPostBack() As Boolean Implements IInputControl.AutoPostBack
        Get
            EnsureChildControls()
            Return Me.chkValueList.AutoPostBack()
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            Me.chkValueList.AutoPostBack = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the index of the first checked item, or -1 when none is checked. Setting it leaves
    ''' only that one item checked.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return Me.chkValueList.SelectedIndex()
        End Get
        Set(ByVal Value As Integer)
            Me.chkValueList.SelectedIndex = Value
        End Set

    End Property

    Public ReadOnly Property Items() As ListItemCollection Implements IInputControl.Items
        Get
            Return Me.chkValueList.Items
        End Get
    End Property

#End Region

    'HANDLES THE CHANGE OF THE SELECTION OF THE COMBO BOX.
    'NOTE THAT THE SELECTEDINDEXCHAnGED EVENT OF THE LISTBOX
    'MAY BE NECESSARY TO PROGRAM, AS IT PASSES THIS EVENT
    'TO THE HOST FORM FOR POSSIBLE PROGRAMMING.
    'IT IS IMPORTANT THAT THIS CLASS RAISE THE SelectedIndexChanged
    'EVENT, ONCE, AND ONLY ONCE.

    Private Sub chkValueList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkValueList.SelectedIndexChanged
        ' Relays the inner list's event to the host once per change. Without AutoPostBack it fires
        ' on the next postback rather than on the click.
        RaiseEvent SelectedIndexChanged()
    End Sub
    'RETURN ONE STRING WITH THE TEXT OF THE SELECTED OPTIONS
    Public ReadOnly Property DisplayText() As String Implements IInputControl.DisplayText
        Get
            ' Always uses the item Text, whatever IsSpecialFieldControl says. Example: items with
            ' Text "Jan" and "Mar" and Values "1" and "3", both checked, give Value "1,3" but
            ' DisplayText "Jan,Mar".
            EnsureChildControls()
            Dim i As Integer
            Dim CSV As String = ""
            Dim sep As String = ""
            For i = 0 To chkValueList.Items.Count - 1
                If chkValueList.Items(i).Selected Then
                    CSV = CSV & sep & chkValueList.Items(i).Text
                    sep = ","
                End If
            Next i
            Return CSV
        End Get
    End Property

End Class
