Namespace WebMail
Public Class SignOut
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Session.Abandon()
        ' Abandon takes effect only after this request ends, so the values are blanked to keep
        ' them from being read later in this request.
        Session("User_Name") = ""
        Session("Password") = ""
        Response.Cookies.Remove("Show")
        Request.Cookies.Remove("Show")
        GC.Collect()

        ' Host names are case-insensitive, hence the lowercase comparison.
        If LCase(Request.ServerVariables("Server_Name")) = "productsite.example" Then
            Response.Redirect("../index.cfm")
        Else
            Response.Redirect("Default.aspx")
        End If


    End Sub
End Class
End Namespace
