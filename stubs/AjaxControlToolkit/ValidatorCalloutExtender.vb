' Stand-in for AjaxControlToolkit's ValidatorCalloutExtender: no package registry here serves the toolkit.
' It has only the members the input controls use, and it renders, where it stands, a hidden callout
' element with the target validator's ErrorMessage that the page's script shows.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class ValidatorCalloutExtender
    Inherits Control

    ''' <summary>
    ''' The ID of the validator, in this control's naming container, whose message the callout shows.
    ''' </summary>
    Public Property TargetControlID As String

    Public Property Width As Unit

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Dim validator As BaseValidator = TryCast(NamingContainer.FindControl(TargetControlID), BaseValidator)
        If validator Is Nothing Then
            Return
        End If
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "validatorCallout")
        writer.AddAttribute("data-validator", validator.ClientID)
        If Not Width.IsEmpty Then
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, Width.ToString())
        End If
        writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
        writer.RenderBeginTag(HtmlTextWriterTag.Div)
        writer.WriteEncodedText(validator.ErrorMessage)
        writer.RenderEndTag()
    End Sub

End Class
