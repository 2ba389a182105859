Imports System
Imports System.ComponentModel

''' <summary>
''' Common contract for the input controls. DataSource, DataTextField, DataValueField, Items and
''' SelectedIndexChanged serve the list controls. The other controls return Nothing or empty
''' strings for them, and their setters discard the input.
''' </summary>
Public Interface IInputControl

    ''' <summary>
    ''' These attributes affect only designer and property-grid behaviour, not runtime values.
    ''' </summary>
    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("Gets/Sets whether the field is required")> _
    Property Required As Boolean

    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("Gets/Sets whether the field is enabled")> _
    Property Editable As Boolean

    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("Gets/Sets the Object Property whose value to bind with this control")> _
    Property BoundProperty As String

    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("Text for accompanying label ")> _
    Property Title As String

    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("Value of display control")> _
    Property Value As String

    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("cssClass for accompanying label")> _
    Property cssClassLabel As String

    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("cssclass for control")> _
    Property cssClassControl As String

    <DefaultValue(""), Category("Appearance")> _
    <Bindable(True), Localizable(True)> _
    <Description("Width of Accompanying label")> _
    Property LabelWidth As System.Web.UI.WebControls.Unit

    <DefaultValue(""), Category("Appearance")> _
     <Bindable(True), Localizable(True)> _
     <Description("Width of Input control")> _
     Property ControlWidth As System.Web.UI.WebControls.Unit

    <DefaultValue(""), Category("Appearance")> _
   <Bindable(True), Localizable(True)> _
   <Description("Width of Input control")> _
   Property RequiredText As String
    <DefaultValue(""), Category("Appearance")> _
     <Bindable(True), Localizable(True)> _
     <Description("Width of Input control")> _
    Property AutoPostBack As Boolean

    Property DataSource As Object
    Property DataTextField As String
    Property DataValueField As String
    Property IsSpecialFieldControl As Boolean

    ''' <summary>
    ''' Fixed per class, e.g. "SSN" or "Text". Setting it has no effect.
    ''' </summary>
    Property ControlType As String

    ReadOnly Property Items As System.Web.UI.WebControls.ListItemCollection

    ''' <summary>
    ''' The value as shown to a reader, e.g. a list item's text instead of its value.
    ''' </summary>
    ReadOnly Property DisplayText As String
    Event SelectedIndexChanged()

End Interface
