Option Strict On
Option Explicit On


Partial Public Class PhoneInputControl

    '''<summary>
    '''lblTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected lblTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblLeftParenthesis control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected lblLeftParenthesis As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblRightParenthesis control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected lblRightParenthesis As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblSeperator control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected lblSeperator As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtAreaCode control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected txtAreaCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtPhone_1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected txtPhone_1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtPhone_2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected txtPhone_2 As Global.System.Web.UI.WebControls.TextBox
End Class
