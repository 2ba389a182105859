' Renders a message box: a centered table titled "User Message:", an optional icon, the message,
' and one entry per stored error in a definition list. Message and the image properties live on an
' internal Label and Image. CreateChildControls creates them, and Render writes them out itself
' instead of adding them to Controls. The error list is set with SetErrors, SetSingleError or
' ClearErrors, and it is read only when Render runs.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


<ToolboxData("<{0}:ValidationErrorSummary runat=server></{0}:ValidationErrorSummary>"), DefaultProperty("Text")> _
Public Class ValidationErrorSummary
    Inherits System.Web.UI.WebControls.WebControl

    ''' <summary>
    ''' Holds the list passed to SetErrors by reference, so later changes to that list still appear
    ''' when the control renders. Nothing means no error entries.
    ''' </summary>
    Private errorList As ArrayList
    Protected messageLabel As New Label()
    Protected iconImage As New Image()

    <Localizable(True), DefaultValue(""), Category("Appearance"), Bindable(True)> _
    Property Text() As String
        Get
            Dim s As String = CStr(ViewState("Text"))
            Return If((s Is Nothing), String.Empty, s)
        End Get
        Set(value As String)
            ViewState("Text") = value
        End Set
    End Property

    ' render the content
    Protected Overrides Sub RenderContents(ByVal output As HtmlTextWriter)
        output.Write(Text)
    End Sub

    ''' <summary>
    ''' Replaces the instances from the field initializers. The property accessors run
    ''' EnsureChildControls, so this happens before they touch either object.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()
        messageLabel = New Label()
        iconImage = New Image
    End Sub

    'set  error summary text
    <Localizable(True), DefaultValue(""), Category("Appearance"), Bindable(True)> _
    Public Property Message() As String
        Get
            EnsureChildControls()
            Return messageLabel.Text
        End Get
        Set(value As String)
            EnsureChildControls()
            messageLabel.Text = value
        End Set
    End Property


    'Set the name of the image used for the alert icon
    <Category("Appearance"), Bindable(True), Localizable(True), DefaultValue("")> _
    Public Property ImageURL() As String
        Get
            EnsureChildControls()
            Return iconImage.ImageUrl
        End Get
        Set(value As String)
            EnsureChildControls()
            iconImage.ImageUrl = value
        End Set
    End Property

    'Set the width of the icon image
    <Bindable(True), Localizable(True), DefaultValue(""), Category("Appearance")> _
    Public Property ImageWidth() As Unit
        Get
            EnsureChildControls()
            Return iconImage.Width
        End Get
        Set(value As Unit)
            EnsureChildControls()
            iconImage.Width = value
        End Set
    End Property


    'Set the height of the icon image
    <Category("Appearance"), Bindable(True), Localizable(True), DefaultValue("")> _
    Public Property ImageHeight() As Unit
        Get
            EnsureChildControls()
            Return iconImage.Height
        End Get
        Set(value As Unit)
            EnsureChildControls()
            iconImage.Height = value
        End Set
    End Property

    'set  error list
    Public Sub SetErrors(ByVal newErrorList As ArrayList)
        errorList = newErrorList
    End Sub

    'Set  error list to contain one error
    Public Sub SetSingleError(ByVal oneError As String)
        errorList = New ArrayList()
        errorList.Add(oneError)
    End Sub
    'Set  error list to null
    Public Sub ClearErrors()
        errorList = Nothing
    End Sub
    'Override render function to write Html for the error summary
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        If Visible = False Then
            Exit Sub

        End If
        ' An unset Width has Value 0 and falls back to 500. A set width is written in its string
        ' form, so 600 pixels becomes width='600px'.
        If Width.Value > 0 Then
            writer.Write("<table width='" & Width.ToString & "' cellSpacing='0' cellPadding='5' align='center' border='0'><tr><td class='userAlertTitle'>User Message:</td></tr><tr><td class='userAlertBox'>")
        Else
            writer.Write("<table width='500' cellSpacing='0' cellPadding='5' align='center' border='0'><tr><td class='userAlertTitle'>User Message:</td></tr><tr><td class='userAlertBox'>")
        End If

        ' Reading ImageURL and Message runs EnsureChildControls, so both objects exist before they
        ' render. The icon is skipped when no URL is set.
        iconImage.ImageUrl = ImageURL
        If iconImage.ImageUrl <> "" Then iconImage.RenderControl(writer)

        writer.Write("<dl><dt class='userAlertDT'>")
        messageLabel.CssClass = "userAlert"
        messageLabel.Text = Message
        'Render the message Label
        messageLabel.RenderControl(writer)


        writer.Write("</dt>")
        ' Each error is written through its ToString into its own dd, in list order. A Nothing or
        ' empty list writes only the message.
        If errorList IsNot Nothing Then
            Dim n As Integer
            For n = 0 To errorList.Count - 1
                Dim l As Label
                l = New Label()
                l.CssClass = "userAlertDD"
                l.Text = errorList(n).ToString
                writer.Write("<dd class='userAlertDD'>")
                l.RenderControl(writer)
                writer.Write("</dd>")
            Next
        End If

        writer.Write("</dl></td></tr></table>")
    End Sub

End Class
