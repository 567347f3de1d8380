Option Strict Off
Option Explicit On

Namespace WebMail
Partial Public Class RightHeader

    '''<summary>
    '''XmlRightHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents XmlRightHeader As Global.System.Web.UI.WebControls.Xml
End Class
End Namespace
