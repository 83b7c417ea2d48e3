' Runs against the site started by run.sh, with slapd standing in for the Windows domain.
Public Class SiteTests
    Private Const User As String = "localhost\uid=woof"
    Private ReadOnly Browser As New Browser

    Private Sub SignIn(ByVal Query As String, ByVal Username As String, ByVal Password As String)
        ' The fresh login page must not show the failure message, so a later match on lblFailed
        ' can only come from this attempt.
        Assert.DoesNotContain("lblFailed", Browser.Open("Login.aspx" & Query))
        Browser.Press("btnLogin", "txtUsername", Username, "txtPassword", Password)
    End Sub

    <Fact>
    Public Sub SigningInSetsTheCookieAndOpensMain()
        SignIn("", User, "growl")
        Assert.Equal("/Main.aspx", Browser.Url.AbsolutePath)
        Dim Cookie As Cookie = Browser.Cookies.GetCookies(Browser.Site)("SECURITY")
        Assert.Equal("USERNAME=" & User, Cookie.Value)
        ' The cookie should last about ten minutes, and the minute allowed on either side covers
        ' the clock moving during the request.
        Assert.InRange(Cookie.Expires, DateTime.Now.AddMinutes(9), DateTime.Now.AddMinutes(11))
    End Sub

    <Theory>
    <InlineData(User, "wrong")>
    <InlineData(User, "")>
    <InlineData("uid=woof", "growl")>
    <InlineData("127.0.0.1\uid=woof", "growl")>
    Public Sub AWrongPasswordOrDomainStaysOnLoginWithTheMessage(ByVal Username As String, ByVal Password As String)
        SignIn("", Username, Password)
        Assert.Equal("/Login.aspx", Browser.Url.AbsolutePath)
        Assert.Contains("<span id=""lblFailed"">Sign-in failed", Browser.Page)
    End Sub

    <Theory>
    <InlineData("//example.org/")>
    <InlineData("http://example.org/")>
    Public Sub ARedirectThatIsNotLocalOpensMain(ByVal Target As String)
        ' Neither a protocol-relative nor an absolute outside address may be followed, so sign-in
        ' must land on this site's Main.aspx.
        SignIn("?Redirect=" & WebUtility.UrlEncode(Target), User, "growl")
        Assert.Equal(New Uri(Browser.Site, "Main.aspx"), Browser.Url)
    End Sub

    <Fact>
    Public Sub MainsUsersButtonOpensTheDeleteTask()
        SignIn("", User, "growl")
        Browser.Press("btnUsers")
        ' The users button leads to ID 7 with the Delete task, and the greeting names both the
        ' user and that task.
        Assert.Equal("/Users.aspx?ID=7&Task=Delete", Browser.Url.PathAndQuery)
        Assert.StartsWith("Hello " & User & ", your task today is Delete", Browser.Page)
    End Sub

    <Fact>
    Public Sub UsersSendsAStrangerToLoginAndBack()
        ' Without the cookie the users page shows the login button, and pressing it goes to
        ' Login.aspx with the page's path and query kept in Redirect.
        Assert.Contains("id=""btnLogin""", Browser.Open("Users.aspx?ID=7&Task=Delete"))
        Browser.Press("btnLogin")
        Assert.Equal("?Redirect=/Users.aspx?ID=7&Task=Delete", Uri.UnescapeDataString(Browser.Url.Query))
        Browser.Press("btnLogin", "txtUsername", User, "txtPassword", "growl")
        Assert.StartsWith("Hello " & User & ", your task today is Delete", Browser.Page)
        Assert.DoesNotContain("btnLogin", Browser.Page)
        ' After sign-in the task is read from the query, so opening the page with no query shows
        ' the unknown task.
        Assert.StartsWith("Hello " & User & ", your task today is ***Unknown***", Browser.Open("Users.aspx"))
    End Sub

    <Fact>
    Public Sub TheCookieNeitherSignsInNorNamesTheUser()
        SignIn("", User, "growl")
        Dim Stranger As New Browser
        ' A copy of the cookie does not sign a second browser in, and changing its value does not
        ' change the name shown, so both must come from something other than this cookie.
        Stranger.Cookies.Add(Browser.Cookies.GetCookies(Browser.Site)("SECURITY"))
        Assert.Contains("id=""btnLogin""", Stranger.Open("Users.aspx"))
        Browser.Cookies.GetCookies(Browser.Site)("SECURITY").Value = "USERNAME=localhost\uid=other"
        Assert.StartsWith("Hello " & User & ",", Browser.Open("Users.aspx"))
    End Sub
End Class
