Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class Login
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnLogin As System.Web.UI.WebControls.Button
    Protected WithEvents lblFailed As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Dim designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Me.Page.IsPostBack = False Then
            lblFailed.Visible = False
        End If
    End Sub

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        Login(txtUsername.Text, txtPassword.Text)
    End Sub

    Private Sub Login(ByVal Username As String, ByVal Password As String)

        ' Instantiate the authentication class and validate the provided credentials
        Dim objAuthentication As New Authentication
        If objAuthentication.ValidateLogin(Username, Password, Authentication.LoginMode.Windows) Then


            ' if you need an authentication ticket, make one here. not used in this example!

            ' Create a new cookie
            Dim Cookie As New System.Web.HttpCookie("SECURITY")

            ' Set the cookie to expire in 10 minutes
            Cookie.Expires = DateTime.Now.AddMinutes(10)

            ' Set a cookie value that can identify the current user
            Cookie.Values.Add("USERNAME", Username)

            ' Send the cookie to the browser
            Response.Cookies.Add(Cookie)


            ' Has the user asking for login come from a specific page and wants 
            ' to be redirected back to that Page?
            Dim RedirectPage As String = Request.QueryString("Redirect")
            If RedirectPage = String.Empty Then
                RedirectPage = "Main.aspx"
            Else
                RedirectPage = Server.UrlDecode(RedirectPage)
                If Not IsLocalUrl(RedirectPage) Then
                    RedirectPage = "Main.aspx"
                End If
            End If

            ' Set Session variable Validated = True
            Session("VALIDATED") = True
            ' and keep the user's name where the browser can't change it
            Session("USERNAME") = Username

            Response.Redirect(RedirectPage)

        Else
            ' Display the error message if failed
            lblFailed.Visible = True
        End If

    End Sub

    Private Function IsLocalUrl(ByVal Url As String) As Boolean
        If Url Is Nothing OrElse Url.Length = 0 OrElse Url.Chars(0) <> "/"c Then
            Return False
        End If
        If Url.Length > 1 AndAlso (Url.Chars(1) = "/"c OrElse Url.Chars(1) = "\"c) Then
            Return False
        End If
        For Each ch As Char In Url
            If Char.IsControl(ch) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
