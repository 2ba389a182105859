Option Strict On
Option Explicit On


Partial Public Class RadioButtonListInputControl

    '''<summary>
    '''lblTitle control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Private lblTitle As Global.System.Web.UI.WebControls.Label


    Private WithEvents radValueList As Global.System.Web.UI.WebControls.RadioButtonList
End Class
