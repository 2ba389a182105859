' Wraps one input control chosen at run time by the ControlType string, so a single tag can act as
' a checkbox, text box, dropdown, date, checkbox list, radio list, SSN, phone or read-only field.
' CreateChildControls picks or keeps the wrapped IInputControl and adds it as a child. When it
' replaces an earlier child, it copies that child's settings and value across before removing it.
' ControlType, Editable and EditableChanged live in view state, and setting ControlType, Editable
' or FieldType re-runs CreateChildControls at once, while most other IInputControl members call
' EnsureChildControls and then pass straight through to the wrapped control. When Editable is
' False a ReadOnlyInputControl is wrapped whatever ControlType says, and the wrapped control's
' SelectedIndexChanged event is re-raised as this control's own.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class GenericInputControl
    Inherits WebControl
    Implements IInputControl
    Implements INamingContainer

    ''' <summary>
    ''' The wrapped control that nearly every property forwards to. Because it is declared
    ''' WithEvents, assigning a new control moves the SelectedIndexChanged handler to the new
    ''' instance.
    ''' </summary>
    Private WithEvents inputcontrol As IInputControl

    ''' <summary>
    ''' Finds the previous child, decides whether to keep it or build a replacement, adds the
    ''' result, and then migrates and removes the old child. The old child is removed only after the
    ''' new one is added and filled, so its values are still readable during the copy.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Dim i As Integer
        Dim old As IInputControl = Nothing

        ' Only the first child implementing IInputControl counts as the previous wrapped control;
        ' it is held in old so its settings can be carried over later.
        For i = 0 To Me.Controls.Count - 1
            If Me.isInputControl(Me.Controls.Item(i)) Then
                old = Me.Controls.Item(i)
                Exit For
            End If
        Next

        'EditableChanged only tracks changes if it is read only or not.  
        'If it is read only the inputcontrol will be readonly, so we only want to reproduce the control
        'if it was previously editable.
        If Not Me.Editable Then
            ' Not editable always ends with a ReadOnlyInputControl; an existing read-only instance
            ' is reused rather than replaced.
            SetReadOnlyInputControl()
        ElseIf Me.ControlTypeUnchanged(old) Then
            ' Returning here skips resetting EditableChanged, but this branch is only reached when
            ' the flag is already False, since ControlTypeUnchanged returns False while it is set.
            Exit Sub
        Else
            ' Matching is case-insensitive through ToUpper. For example, "Dropdown" builds a
            ' DropDownInputContol, while an empty or unrecognised ControlType falls to a
            ' ReadOnlyInputControl.
            Select Case ControlType.ToUpper()
                Case "CHECKBOX"
                    Me.inputcontrol = New CheckBoxInputControl
                Case "TEXT"
                    Me.inputcontrol = New TextInputControl
                Case "DROPDOWN"
                    Me.inputcontrol = New DropDownInputContol
                Case "DATE"
                    Me.inputcontrol = New DateInputControl
                Case "CHECKBOXLIST"
                    Me.inputcontrol = New CheckBoxListInputControl
                Case "RADIO"
                    Me.inputcontrol = New RadioButtonListInputControl
                Case "SSN"
                    Me.inputcontrol = New SSNInputControl
                Case "PHONE"
                    Me.inputcontrol = New PhoneInputControl
                Case Else
                    Me.inputcontrol = New ReadOnlyInputControl
            End Select
        End If


        If Not Me.inputcontrol Is Nothing Then
            Me.Controls.Add(DirectCast(Me.inputcontrol, Control))
        End If


        ' Runs only when a different control took over. Bound property, widths, CSS classes,
        ' required flag, title, items and value move to the new child before the old one is
        ' dropped, so switching type or editability keeps the field's settings and entered value.
        If Not old Is Nothing AndAlso Not old Is Me.inputcontrol Then
            Me.CopyValuesBetweenControls(old, Me.inputcontrol)
            Me.Controls.Remove(DirectCast(old, Control))
            old = Nothing
        End If

        ' Clears the flag set by the Editable setter, so a later call with the same type can keep
        ' the existing child instead of rebuilding it.
        Me.EditableChanged = False
    End Sub

    ''' <summary>
    ''' Leaves inputcontrol untouched if it already is a ReadOnlyInputControl, otherwise assigns a
    ''' new one; CreateChildControls then adds it and migrates the old child.
    ''' </summary>
    Private Sub SetReadOnlyInputControl()
        Dim isReadOnly As Boolean = False

        If inputcontrol Is Nothing Then
            isReadOnly = False
        ElseIf TypeOf (inputcontrol) Is ReadOnlyInputControl Then
            isReadOnly = True
        Else
            isReadOnly = False
        End If

        If Not isReadOnly Then
            Me.inputcontrol = New ReadOnlyInputControl
        End If
    End Sub


    ''' <summary>
    ''' Given a Control, attempts to cast to an IInputControl.  If successful returns true, if not (exception) returns false
    ''' </summary>
    Private Function isInputControl(ByVal ctl As Control) As Boolean
        ' DirectCast throws for any control not implementing IInputControl; every exception maps
        ' to False, so the cast serves as a type test.
        Try
            Dim ci As IInputControl = DirectCast(ctl, IInputControl)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the existing child can be kept. It returns False when editability has just
    ''' changed or there is no child. Otherwise it returns True only if the child is, or derives
    ''' from, the class that ControlType maps to in CreateChildControls. Example: ControlType
    ''' "text", an existing TextInputControl and no editability change give True.
    ''' </summary>
    Private Function ControlTypeUnchanged(ByVal ctl As IInputControl) As Boolean
        If EditableChanged Then
            Return False
        End If

        If ctl Is Nothing Then
            Return False
        End If

        Dim ct As String = ControlType.ToUpper()
        If ct = "CHECKBOX" Then
            Try
                Dim c As CheckBoxInputControl = DirectCast(ctl, CheckBoxInputControl)
                Return True
            Catch ex As InvalidCastException
                Return False
            End Try
        ElseIf ct = "TEXT" Then
            Try
                Dim t As TextInputControl = DirectCast(ctl, TextInputControl)
                Return True
            Catch ex As InvalidCastException
                Return False
            End Try
        ElseIf ct = "DROPDOWN" Then
            Try
                Dim d As DropDownInputContol = DirectCast(ctl, DropDownInputContol)
                Return True
            Catch ex As Exception
                Return False
            End Try
        ElseIf ct = "DATE" Then
            Try
                Dim d As DateInputControl = DirectCast(ctl, DateInputControl)
                Return True
            Catch ex As Exception
                Return False
            End Try
        ElseIf ct = "CHECKBOXLIST" Then
            Try
                Dim cb As CheckBoxListInputControl = DirectCast(ctl, CheckBoxListInputControl)
                Return True
            Catch ex As InvalidCastException
                Return False
            End Try
        ElseIf ct = "RADIO" Then
            Try
                Dim rdl As RadioButtonListInputControl = DirectCast(ctl, RadioButtonListInputControl)
                Return True
            Catch ex As InvalidCastException
                Return False
            End Try
        ElseIf ct = "SSN" Then
            Try
                Dim ssn As SSNInputControl = DirectCast(ctl, SSNInputControl)
                Return True
            Catch ex As Exception
                Return False
            End Try
        ElseIf ct = "PHONE" Then
            Try
                Dim pn As PhoneInputControl = DirectCast(ctl, PhoneInputControl)
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            ' Unrecognised types, including the empty default, are matched against
            ' ReadOnlyInputControl, mirroring the Case Else in CreateChildControls.
            Try
                Dim r As ReadOnlyInputControl = DirectCast(ctl, ReadOnlyInputControl)
                Return True
            Catch ex As InvalidCastException
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Carries the shared IInputControl settings from the outgoing child to its replacement;
    ''' DataSource, the data fields, RequiredText and AutoPostBack are not copied.
    ''' </summary>
    Private Sub CopyValuesBetweenControls(ByVal previous As IInputControl, ByVal current As IInputControl)
        current.BoundProperty = previous.BoundProperty
        current.ControlWidth = previous.ControlWidth
        current.cssClassControl = previous.cssClassControl
        current.cssClassLabel = previous.cssClassLabel
        current.LabelWidth = previous.LabelWidth
        current.Required = previous.Required
        current.Title = previous.Title
        ' Only a read-only target receives the previous control's list items, through SetItems,
        ' since Items is read-only on the interface.
        If TypeOf (current) Is ReadOnlyInputControl Then
            Dim newReadOnly As ReadOnlyInputControl = DirectCast(current, ReadOnlyInputControl)
            If Not previous.Items Is Nothing Then
                newReadOnly.SetItems(previous.Items)
            End If
        End If
        ' Value is assigned last, after every other setting and any items are already in place.
        current.Value = previous.Value
    End Sub

    ''' <summary>
    ''' Like the other forwarding properties, it calls EnsureChildControls first, so using it before
    ''' the page builds children still creates the wrapped control.
    ''' </summary>
    Property BoundProperty() As String Implements IInputControl.BoundProperty
        Get
            EnsureChildControls()
            Return Me.inputcontrol.BoundProperty
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            Me.inputcontrol.BoundProperty = value
        End Set
    End Property

    Property ControlWidth() As System.Web.UI.WebControls.Unit Implements IInputControl.ControlWidth
        Get
            EnsureChildControls()
            Return Me.inputcontrol.ControlWidth
        End Get
        Set(ByVal value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
            Me.inputcontrol.ControlWidth = value
        End Set
    End Property

    Property cssClassControl() As String Implements IInputControl.cssClassControl
        Get
            EnsureChildControls()
            Return Me.inputcontrol.cssClassControl
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            Me.inputcontrol.cssClassControl = value
        End Set
    End Property

    Property cssClassLabel() As String Implements IInputControl.cssClassLabel
        Get
            EnsureChildControls()
            Return Me.inputcontrol.cssClassLabel
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            Me.inputcontrol.cssClassLabel = value
        End Set
    End Property

    Property Editable() As Boolean Implements IInputControl.Editable
        Get
            ' Defaults to True and writes that default into view state on first read.
            If Me.ViewState("editable") Is Nothing Then
                ViewState("editable") = True
                Return True
            Else
                Return CBool(ViewState("editable"))
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Only a real change sets EditableChanged. Setting the same value still re-runs
            ' CreateChildControls, which can then keep the existing child.
            If Not value = Me.Editable Then
                Me.EditableChanged = True
            End If
            ViewState("editable") = value

            ' Calls CreateChildControls directly rather than through EnsureChildControls, so the
            ' swap happens at once even if children were already built.
            Me.CreateChildControls()
        End Set
    End Property

    ''' <summary>
    ''' Kept in view state, so a change made on one request still forces a rebuild when
    ''' CreateChildControls next runs; CreateChildControls resets it to False.
    ''' </summary>
    Private Property EditableChanged() As Boolean
        get
            if Me.ViewState("editableChanged") Is Nothing Then
                Me.ViewState("editableChanged") = False
            End If
            Return CBool(ViewState("editableChanged"))
        end get
        set(value as Boolean)
            Me.ViewState("editableChanged") = value
        end set
    End Property

    Property LabelWidth() As Web.UI.WebControls.Unit Implements IInputControl.LabelWidth
        Get
            Me.EnsureChildControls()
            Return Me.inputcontrol.LabelWidth
        End Get
        Set(ByVal value As Web.UI.WebControls.Unit)
            Me.EnsureChildControls()
            Me.inputcontrol.LabelWidth = value
        End Set
    End Property

    Property Required() As Boolean Implements IInputControl.Required
        Get
            Me.EnsureChildControls()
            Return Me.inputcontrol.Required
        End Get
        Set(ByVal value As Boolean)
            Me.EnsureChildControls()
            Me.inputcontrol.Required = value
        End Set
    End Property

    Property Title() As String Implements IInputControl.Title
        Get
            Me.EnsureChildControls()
            Return Me.inputcontrol.Title
        End Get
        Set(ByVal value As String)
            Me.EnsureChildControls()
            Me.inputcontrol.Title = value
        End Set
    End Property

    Property Value() As String Implements IInputControl.Value
        Get
            Me.EnsureChildControls()
            Return Me.inputcontrol.Value
        End Get
        Set(ByVal value As String)
            Me.EnsureChildControls()
            Me.inputcontrol.Value = value
        End Set
    End Property


#Region "GenericCustomControlProperties"
    '''<summary>
    ''' Possible Values Are: TEXT, DROPDOWN, DATE, CHECKBOXLIST, RADIO
    ''' </summary>
    ''' <remarks>All required fields must be of type TEXT, DROPDOWN, or DATE</remarks>
    <Localizable(True)> _
        <DefaultValue("")> _
        <Category("Appearance")> _
        <Bindable(True)> _
    Property ControlType() As String Implements IInputControl.ControlType
        Get
            ' Defaults to the empty string, which CreateChildControls treats as an unknown type.
            ' Besides the values listed above, CHECKBOX, SSN and PHONE are also recognised.
            If ViewState("controltype") Is Nothing Then
                ViewState("controltype") = ""
                Return ""
            Else
                Return ViewState("controltype").ToString()
            End If
        End Get
        Set(ByVal value As String)
            ' The case-insensitive comparison avoids a rebuild when only the casing differs, e.g.
            ' "text" to "TEXT".
            If value.ToUpper().Equals(ControlType.ToUpper()) Then
                Return
            End If
            ViewState("controltype") = value
            Me.CreateChildControls()
        End Set
    End Property
    ''' <summary>
    ''' Only stored in view state; setting it re-runs CreateChildControls, which does not read it.
    ''' </summary>
    Property FieldType() As String
        Get
            If ViewState("fieldtype") Is Nothing Then
                ViewState("fieldtype") = ""
                Return ""
            Else
                Return ViewState("fieldtype").ToString()
            End If
        End Get
        Set(ByVal value As String)
            ViewState("fieldtype") = value
            Me.CreateChildControls()
        End Set
    End Property

    Property RequiredText() As String Implements IInputControl.RequiredText
        Get
            Me.EnsureChildControls()
            Return Me.inputcontrol.RequiredText
        End Get
        Set(ByVal value As String)
            Me.EnsureChildControls()
            Me.inputcontrol.RequiredText = value
        End Set
    End Property

    ''' <summary>
    ''' Source of the dropdown list, checkbox list, or radio button list
    ''' </summary>
    ''' <remarks>Either this or items must be set when type is one of the list types</remarks>
    Property DataSource() As Object Implements IInputControl.DataSource
        Get
            EnsureChildControls()
            Return Me.inputcontrol.DataSource
        End Get
        Set(ByVal value As Object)
            EnsureChildControls()
            Me.inputcontrol.DataSource = value
        End Set
    End Property

    ''' <summary>
    ''' A Comma-Separated list of fields that will be the values for the control. 
    '''  NOTE:  This list must be the same number of fields as for the DataTextField
    ''' </summary>
    Property DataValueField() As String Implements IInputControl.DataValueField
        Get
            EnsureChildControls()
            Return Me.inputcontrol.DataValueField
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            Me.inputcontrol.DataValueField = value
        End Set
    End Property

    ''' <summary>
    ''' A Comma-Separated list of fields that will be the text of the dropdown.
    ''' </summary>
    ''' <remarks>Example: "FirstName, Lastname" would parse to "John Doe" where ValueField was "UserID" would use UserID as value for John Doe</remarks>
    Property DataTextField() As String Implements IInputControl.DataTextField
        Get
            EnsureChildControls()
            Return Me.inputcontrol.DataTextField
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            Me.inputcontrol.DataTextField = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike most forwarding properties, it skips EnsureChildControls, so the wrapped control must
    ''' already exist when it is read or set.
    ''' </summary>
    Property IsSpecialFieldControl() As Boolean Implements IInputControl.IsSpecialFieldControl
        Get
            Return Me.inputcontrol.IsSpecialFieldControl
        End Get
        Set(ByVal value As Boolean)
            Me.inputcontrol.IsSpecialFieldControl = value
        End Set
    End Property

#End Region

#Region "SelectionListProperties"
    ''' <summary>
    ''' This is only valid if the type is DropDown, RadioButtonList or CheckBoxList.
    ''' </summary>
    ''' <value>Index of the selected item, -1 if no item is selected</value>
    ''' <returns>Index of the selected item, -1 if no item is selected</returns>
    Property SelectedIndex() As Integer
        Get
            ' Chooses by ControlType and casts to the matching list class. Non-list types, unknown
            ' types and a wrapped control of another class all give -1, e.g. a
            ' ReadOnlyInputControl while Editable is False.
            Select Case Me.ControlType.ToUpper
                Case "CHECKBOX", "TEXT", "DATE"
                    Return -1
                Case "DROPDOWN"
                    Try
                        Dim dd As DropDownInputContol = DirectCast(Me.inputcontrol, DropDownInputContol)
                        Return dd.SelectedIndex
                    Catch ex As Exception
                        Return -1
                    End Try
                Case "CHECKBOXLIST"
                    Try
                        Dim cbl As CheckBoxListInputControl = DirectCast(Me.inputcontrol, CheckBoxListInputControl)
                        Return cbl.SelectedIndex
                    Catch ex As InvalidCastException
                        Return -1
                    End Try
                Case "RADIO"
                    Try
                        Dim rbl As RadioButtonListInputControl = DirectCast(Me.inputcontrol, RadioButtonListInputControl)
                        Return rbl.SelectedIndex
                    Catch ex As InvalidCastException
                        Return -1
                    End Try
                Case Else
                    Return -1
            End Select
        End Get
        Set(ByVal Value As Integer)
            ' Assignment is silently ignored for non-list types, unknown types, or when the cast
            ' to the matching list class fails.
            Select Case Me.ControlType.ToUpper
                Case "CHECKBOX", "TEXT", "DATE"
                    Return
                Case "DROPDOWN"
                    Try
                        Dim dd As DropDownInputContol = DirectCast(Me.inputcontrol, DropDownInputContol)
                        dd.SelectedIndex = Value
                        Return
                    Catch ex As Exception

                    End Try
                Case "CHECKBOXLIST"
                    Try
                        Dim cbl As CheckBoxListInputControl = DirectCast(Me.inputcontrol, CheckBoxListInputControl)
                        cbl.SelectedIndex = Value
                        Return
                    Catch ex As InvalidCastException

                    End Try
                Case "RADIO"
                    Try
                        Dim rbl As RadioButtonListInputControl = DirectCast(Me.inputcontrol, RadioButtonListInputControl)
                        rbl.SelectedIndex = Value
                        Return
                    Catch ex As InvalidCastException

                    End Try
                Case Else
            End Select
        End Set
    End Property


    ReadOnly Property SelectedValue() As String
        Get
            ' Only DROPDOWN yields a value; any exception while casting or reading the selection
            ' returns Nothing instead of propagating.
            Select Case Me.ControlType.ToUpper
                Case "DROPDOWN"
                    Try
                        Dim dd As DropDownInputContol = DirectCast(Me.inputcontrol, DropDownInputContol)
                        Return dd.SelectedValue.ToString()

                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ReadOnly Property SelectedItem() As String

        Get
            ' Same rule as SelectedValue: only a DROPDOWN returns text, and any exception while
            ' casting or converting the selected item gives Nothing.
            Select Case Me.ControlType.ToUpper
                Case "DROPDOWN"
                    Try
                        Dim dd As DropDownInputContol = DirectCast(Me.inputcontrol, DropDownInputContol)
                        Return dd.SelectedItem.ToString()
                    Catch ex As Exception
                        Return Nothing
                    End Try
                Case Else
                    Return Nothing
            End Select
        End Get

    End Property
    ''' <summary>
    ''' Also forwards without EnsureChildControls, so the wrapped control must already have been
    ''' created.
    ''' </summary>
    Property AutoPostBack() As Boolean Implements IInputControl.AutoPostBack
        Get
            Return Me.inputcontrol.AutoPostBack
        End Get
        Set(ByVal value As Boolean)
            Me.inputcontrol.AutoPostBack = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Re-raises the wrapped control's event; because the field is WithEvents, this stays attached
    ''' to whichever control is currently wrapped.
    ''' </summary>
    Private Sub inputcontrol_SelectedIndexChanged() Handles inputcontrol.SelectedIndexChanged
        RaiseEvent SelectedIndexChanged()
    End Sub

    Event SelectedIndexChanged() Implements IInputControl.SelectedIndexChanged

    ''' <summary>
    ''' Forwards without EnsureChildControls; CopyValuesBetweenControls reads this interface member
    ''' from the outgoing child when moving items to a read-only replacement.
    ''' </summary>
    ReadOnly Property Items() As System.Web.UI.WebControls.ListItemCollection Implements IInputControl.Items
        Get
            Return Me.inputcontrol.Items
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the wrapped control without EnsureChildControls, so it depends on the child
    ''' already having been built.
    ''' </summary>
    ReadOnly Property DisplayText() As String Implements IInputControl.DisplayText
        Get
            Return Me.inputcontrol.DisplayText
        End Get
    End Property

    ''' <summary>
    ''' Acts only when ControlType is TEXT, casting the wrapped control to TextInputControl; for any
    ''' other type the call does nothing.
    ''' </summary>
    Public Sub SetMaxTextLength(ByVal maxLength As Integer)
        If Me.ControlType.ToUpper().Equals("TEXT") Then
            Dim tic As TextInputControl = DirectCast(inputcontrol, TextInputControl)
            tic.SetMaxTextLength(maxLength)
        End If
    End Sub


End Class
