' Wraps a RadioButtonList and a title label behind IInputControl. Title, Required, RequiredText,
' BoundProperty and IsSpecialFieldControl live in ViewState. Width, classes, data source fields
' and AutoPostBack pass straight through to the list. IsSpecialFieldControl switches Value between
' the selected item's Text and its Value, both on read and when matching on write. Selection
' changes on the list are re-raised as this control's parameterless SelectedIndexChanged event.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text")> _
<ToolboxData("<{0}:RadioButtonListInputControl runat=server></{0}:RadioButtonListInputControl>")> _
Partial Public Class RadioButtonListInputControl
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer
    Implements IInputControl

#Region "Overrides"
    ''' <summary>
    ''' The list's ID "radList" is what the title's AssociatedControlID names. Assigning the new
    ''' list to the field hooks radValueList_SelectedIndexChanged through its Handles clause. Flow
    ''' layout renders the buttons without a surrounding table.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Me.lblTitle = New Label()
        Me.lblTitle.Visible = True
        Me.radValueList = New RadioButtonList()
        Me.radValueList.ID = "radList"
        lblTitle.AssociatedControlID = "radList"

        Me.radValueList.Visible = True
        Me.radValueList.RepeatLayout = RepeatLayout.Flow

        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.radValueList)
    End Sub
#End Region
#Region "Properties Impl"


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

    Public Property ControlWidth As Unit Implements IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Return Me.radValueList.Width
        End Get
        Set(value As Unit)
            EnsureChildControls()
            Me.radValueList.Width = value
        End Set
    End Property

    Public Property cssClassControl As String Implements IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return Me.radValueList.CssClass
        End Get
        Set(value As String)
            EnsureChildControls()
            Me.radValueList.CssClass = value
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

    ''' <summary>
    ''' Disabling also greys the list's background, and enabling sets it back to white.
    ''' </summary>
    Public Property Editable As Boolean Implements IInputControl.Editable
        Get
            EnsureChildControls()
            Return Me.radValueList.Enabled
        End Get
        Set(value As Boolean)
            EnsureChildControls()
            If value = True Then
                Me.radValueList.BackColor = Drawing.Color.White
                Me.radValueList.Enabled = True
            Else
                Me.radValueList.BackColor = Drawing.Color.LightGray
                Me.radValueList.Enabled = False
            End If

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


    ''' <summary>
    ''' Defaults to False when unset; setting it rewrites the title label at once.
    ''' </summary>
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
            SetTitleLabel()
        End Set
    End Property

    ''' <summary>
    ''' Example: Title "Gender" with Required on and no RequiredText gives "Gender*:". Reading
    ''' Required first builds the children, so lblTitle exists even when this is called from the
    ''' RequiredText setter.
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
    ''' With no selection, SelectedItem is Nothing and reading its Text throws; the Catch below
    ''' turns that into "". SelectedValue already gives "" in that case.
    ''' </summary>
    Public Property Value As String Implements IInputControl.Value
        Get
            EnsureChildControls()
            Try
                If Me.IsSpecialFieldControl Then
                    Return Me.radValueList.SelectedItem.Text
                Else
                    Return Me.radValueList.SelectedValue
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            ' Matching ignores case and the first matching item wins: with items valued "Y" and
            ' "N", setting "n" selects index 1. No match leaves the current selection in place,
            ' and a Nothing value throws once the list has items.
            EnsureChildControls()
            For i As Integer = 0 To Me.radValueList.Items.Count - 1
                If value.ToUpper.Equals(ListItemValue(i)) Then
                    Me.radValueList.SelectedIndex = i
                    Exit For
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Upper-cases the Text or the Value of item i, whichever one the written Value is compared
    ''' against, so both sides of the match are in the same case.
    ''' </summary>
    Private Function ListItemValue(ByVal i As Integer) As String
        If Me.IsSpecialFieldControl Then
            Return Me.radValueList.Items(i).Text.ToUpper
        Else
            Return Me.radValueList.Items(i).Value.ToUpper
        End If

    End Function

    ''' <summary>
    ''' From here on, members use radValueList; the data members and AutoPostBack build it first if
    ''' need be.
    ''' </summary>
    Public Property DataSource As Object Implements IInputControl.DataSource
        Get
            EnsureChildControls()
            Return Me.radValueList.DataSource
        End Get
        Set(value As Object)
            EnsureChildControls()
            Me.radValueList.DataSource = value
        End Set
    End Property
    Public Property DataValueField As String Implements IInputControl.DataValueField
        Get
            EnsureChildControls()
            Return Me.radValueList.DataValueField
        End Get
        Set(value As String)
            EnsureChildControls()
            Me.radValueList.DataValueField = value
        End Set
    End Property

    Public Property DataTextField As String Implements IInputControl.DataTextField
        Get
            EnsureChildControls()
            Return Me.radValueList.DataTextField
        End Get
        Set(value As String)
            EnsureChildControls()
            Me.radValueList.DataTextField = value
        End Set
    End Property

    ''' <summary>
    ''' Binds only the inner list and does not build the children first, so DataSource or another
    ''' list member must have been set beforehand.
    ''' </summary>
    Public Overrides Sub DataBind()

        Try
            Me.radValueList.DataBind()
        Catch ex As ArgumentOutOfRangeException
            ' Thrown after binding when the selection set beforehand is not among the new items:
            ' the list is then left with nothing selected.
            Me.radValueList.SelectedIndex = -1
        End Try
    End Sub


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

    Public Property ControlType As String Implements IInputControl.ControlType
        Get
            Return "Radio"
        End Get
        Set(value As String)
        End Set
    End Property


    Public Property AutoPostBack As Boolean Implements IInputControl.AutoPostBack
        Get
            EnsureChildControls()
            Return Me.radValueList.AutoPostBack
        End Get
        Set(value As Boolean)
            EnsureChildControls()
            Me.radValueList.AutoPostBack = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the members above, SelectedIndex reads the list without EnsureChildControls, and
    ''' Items does the same, so both need the list built already.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return Me.radValueList.SelectedIndex
        End Get
        Set(value As Integer)
            Me.radValueList.SelectedIndex = value
        End Set
    End Property

    Public ReadOnly Property Items As ListItemCollection Implements IInputControl.Items
        Get
            Return Me.radValueList.Items
        End Get
    End Property
#End Region
#Region "Events Impl"
    Public Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged


    ''' <summary>
    ''' Relays the list's event to listeners of this control without passing its sender or
    ''' arguments.
    ''' </summary>
    Private Sub radValueList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles radValueList.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged()
    End Sub
    ''' <summary>
    ''' Returns the selected item's Text whatever IsSpecialFieldControl says, and "" when nothing is
    ''' selected.
    ''' </summary>
    Public ReadOnly Property DisplayText As String Implements IInputControl.DisplayText
        Get
            If SelectedIndex = -1 Then
                Return ""
            Else
                Return radValueList.SelectedItem.Text
            End If

        End Get
    End Property
#End Region

End Class
