' Shows a value as plain label text under an optional title and meets IInputControl without
' offering any input. The raw value and a lookup table from SetItems are kept in ViewState.
' Setting Value maps it through the table to display text and HTML-encodes it into lblValue, and
' DisplayText decodes it back. Title, Required and RequiredText follow the same ViewState and
' SetTitleLabel scheme as the editable controls, and the title label is hidden whenever Title is
' empty. Data, list and postback members return fixed empty values and ignore writes.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ReadOnlyInputControl
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer
    Implements IInputControl

#Region "Member Controls"


    Private lblTitle As Label
    Private lblValue As Label

    ''' <summary>
    ''' Held in a field rather than ViewState, so it starts False on every request. Nothing else
    ''' here reads it; the Editable getter only reports it.
    ''' </summary>
    Private isEditable As Boolean = False


#End Region
#Region "Overrides"
    Protected Overrides Sub CreateChildControls()
        Me.lblTitle = New Label()
        ' Hiding an empty title keeps a lone ":" from rendering, since SetTitleLabel always
        ' appends one.
        If Not String.IsNullOrEmpty(Me.Title) Then
            Me.lblTitle.Visible = True
        Else
            Me.lblTitle.Visible = False
        End If

        Me.Controls.Add(Me.lblTitle)
        Me.lblValue = New Label()
        Me.lblValue.Visible = True
        Me.Controls.Add(Me.lblValue)

    End Sub

    Private Sub PlaceControls()
    End Sub

#End Region
#Region "Property Impl"
    ''' <summary>
    ''' Width and class apply to the value label, because there is no input box.
    ''' </summary>
    Public Property ControlWidth As Unit Implements IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Return Me.lblValue.Width
        End Get
        Set(value As Unit)
            EnsureChildControls()
            Me.lblValue.Width = value
        End Set
    End Property

    Public Property cssClassControl As String Implements IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return Me.lblValue.CssClass
        End Get
        Set(value As String)
            EnsureChildControls()
            Me.lblValue.CssClass = value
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

    Public Property cssClassLabel As String Implements IInputControl.cssClassLabel
        Get
            EnsureChildControls()
            Return Me.lblTitle.CssClass
        End Get
        Set(value As String)
            EnsureChildControls()
            Me.lblTitle.CssClass = value
        End Set
    End Property
    Public Property Editable As Boolean Implements IInputControl.Editable
        Get
            Return Me.isEditable
        End Get
        Set(value As Boolean)
            EnsureChildControls()
            Me.isEditable = value

        End Set
    End Property

    Public Property LabelWidth As Unit Implements IInputControl.LabelWidth
        Get
            EnsureChildControls()
            Return Me.lblTitle.Width
        End Get
        Set(value As Unit)
            EnsureChildControls()
            Me.lblTitle.Width = value
        End Set
    End Property

    Public Property Required As Boolean Implements IInputControl.Required
        Get
            EnsureChildControls()
            If Me.ViewState.Item("required") Is Nothing Then
                Return False
            Else
                Return CType(Me.ViewState.Item("required"), Boolean)
            End If
        End Get
        Set(value As Boolean)
            EnsureChildControls()
            Me.ViewState.Item("required") = value
            SetTitleLabel()
        End Set
    End Property

    Public Property Title As String Implements IInputControl.Title
        Get
            EnsureChildControls()
            If Me.ViewState.Item("title") Is Nothing Then
                Return ""
            Else
                Return CStr(Me.ViewState.Item("title"))
            End If
        End Get
        Set(value As String)
            EnsureChildControls()
            Me.ViewState.Item("title") = value
            ' Visibility follows every set, so clearing Title later hides the label again.
            If String.IsNullOrEmpty(value) Then
                Me.lblTitle.Visible = False
            Else
                Me.lblTitle.Visible = True
            End If

            SetTitleLabel()
        End Set
    End Property
    ''' <summary>
    ''' Example: Title "Status" with Required on and RequiredText empty gives "Status*:". Reading
    ''' Required first builds the children, which the RequiredText setter relies on.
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
    ''' The raw value lives in ViewState while the label holds the mapped text. An empty string is
    ''' returned if it was never set, as by the other input controls, which take it over on a swap.
    ''' </summary>
    Public Property Value As String Implements IInputControl.Value
        Get
            EnsureChildControls()
            If Me.ViewState.Item("value") Is Nothing Then Return ""
            Return CStr(Me.ViewState.Item("value"))
        End Get
        Set(value As String)
            EnsureChildControls()
            Me.ViewState.Item("value") = value
            ' Mapping happens only here, so SetItems must be called before Value is set. A later
            ' SetItems does not relabel the value. The label writes its text as it stands, so the
            ' text is HTML-encoded here.
            lblValue.Text = System.Web.HttpUtility.HtmlEncode(GetDisplayTextFrom(value))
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

    Public Property DataSource As Object Implements IInputControl.DataSource
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property

    Public Property DataValueField As String Implements IInputControl.DataValueField
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property DataTextField As String Implements IInputControl.DataTextField
        Get
            Return ""
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property IsSpecialFieldControl As Boolean Implements IInputControl.IsSpecialFieldControl
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property ControlType As String Implements IInputControl.ControlType
        Get
            Return "ReadOnly"
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property AutoPostBack As Boolean Implements IInputControl.AutoPostBack
        Get
            Return False
        End Get
        Set(value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Builds the value-to-text table, keyed by item Value and compared case-sensitively; the first
    ''' text seen for a key is kept. A leading item valued "0" is shown as "None Selected" instead
    ''' of its own text. Example: ("0","Pick"), ("1","Red"), ("1","Rose") gives 0 to "None Selected"
    ''' and 1 to "Red".
    ''' </summary>
    Public Sub SetItems(ByVal lstItems As ListItemCollection)
        Dim ht As New Hashtable
        Dim i As Integer

        If Not lstItems Is Nothing Then

            For i = 0 To lstItems.Count - 1
                If i = 0 And lstItems.Item(i).Value = "0" Then
                    ht.Add(lstItems.Item(i).Value, "None Selected")
                ElseIf Not ht.ContainsKey(lstItems.Item(i).Value) Then
                    ht.Add(lstItems.Item(i).Value, lstItems.Item(i).Text)
                End If
            Next
        End If

        ' An empty list or a Nothing list stores Nothing, so values set later are shown unmapped.
        If ht.Count > 0 Then
            Me.ViewState.Item("items") = ht
        Else
            Me.ViewState.Item("items") = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Nothing when SetItems never stored a table.
    ''' </summary>
    Private ReadOnly Property HashTableItems As Hashtable
        Get
            Return CType(Me.ViewState.Item("items"), Hashtable)
        End Get
    End Property

    Public ReadOnly Property Items As ListItemCollection Implements IInputControl.Items
        Get
            Return Nothing
        End Get
    End Property
#End Region

    Public Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged

    ''' <summary>
    ''' With a table present, a value missing from it maps to Nothing, so the label shows nothing.
    ''' A value of Nothing is shown as nothing, table or not.
    ''' </summary>
    Private Function GetDisplayTextFrom(ByVal newValue As String) As String
        Dim result As String

        ' Without a table the value is shown as given, so "ABC" stays "ABC"; with a table of {"1":
        ' "Red"}, a value of "1" shows "Red".
        If Me.HashTableItems Is Nothing OrElse newValue Is Nothing Then
            Return newValue
        Else
            result = CStr(Me.HashTableItems.Item(newValue))
            Return result
        End If
    End Function

    ''' <summary>
    ''' The mapped label text, decoded, not Value. lblValue must already exist, since
    ''' EnsureChildControls is not called.
    ''' </summary>
    Public ReadOnly Property DisplayText As String Implements IInputControl.DisplayText
        Get
            Return System.Web.HttpUtility.HtmlDecode(Me.lblValue.Text)
        End Get
    End Property
End Class
