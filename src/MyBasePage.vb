Imports System.Web
Imports System.Web.UI
''' <summary>
''' Base page for site pages. It reads the login state kept in the session and gives typed access to
''' query string values.
''' </summary>
Public Class MyBasePage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' status is True only when the SECURITY cookie exists and Session("VALIDATED") is True. A
    ''' missing session value converts to False. When not validated and ForceLogin is set, the
    ''' request is sent to the login page.
    ''' </summary>
    Public Function ValidateLogin(ByVal ForceLogin As Boolean) As Boolean

        Dim cookie As HttpCookie
        Dim status As Boolean

        cookie = Request.Cookies("SECURITY")
        If Not cookie Is Nothing Then
            status = CType(Session("VALIDATED"), Boolean)
        End If

        ' If we should have validated clients redirect them,
        ' otherwise return the value from the session.

        If Not status And ForceLogin Then
            ' Whoa don't think that fool has validated
            RedirectToLoginPage()
        Else
            ValidateLogin = status
        End If

    End Function

    Public Sub RedirectToLoginPage()

        ' Passes the encoded current path and query to the login page so the user can be sent back
        ' after logging in.
        Response.Redirect("Login.aspx?Redirect=" & Server.UrlEncode(CurrentURL))

    End Sub

    Public ReadOnly Property CurrentURL() As String
        Get
            Return Request.Url.PathAndQuery
        End Get
    End Property

    Public Overloads Function GetQueryString(ByVal Key As String, _
            ByVal DefaultValue As Integer) As Integer

        Try
            ' A value that will not convert, such as "abc" or an empty "?id=", returns
            ' DefaultValue, while "12" returns 12.
            Return CType(SelectQueryStringValue(Key, DefaultValue), Integer)
        Catch
            Return DefaultValue
        End Try

    End Function

    Public Overloads Function GetQueryString(ByVal Key As String, _
        ByVal DefaultValue As String) As String

        ' This overload has no Try, and a key that is present but empty returns "" rather than the
        ' default.
        Return CType(SelectQueryStringValue(Key, DefaultValue), String)

    End Function

    Public Overloads Function GetQueryString(ByVal Key As String, _
        ByVal DefaultValue As Boolean) As Boolean

        Try
            ' "true" or "False" convert, while a value such as "yes" throws and gives
            ' DefaultValue.
            Return CType(SelectQueryStringValue(Key, DefaultValue), Boolean)
        Catch
            Return DefaultValue
        End Try

    End Function

    Public Overloads Function GetQueryString(ByVal Key As String, _
            ByVal DefaultValue As DateTime) As DateTime

        Try
            Return CType(SelectQueryStringValue(Key, DefaultValue), DateTime)
        Catch
            Return DefaultValue
        End Try

    End Function

    Private Function SelectQueryStringValue(ByVal Key As String, _
        ByVal DefaultObject As Object) As Object
        ' QueryString returns Nothing only when the key is absent. A present key is returned as a
        ' string for the caller to convert.
        Dim strValue As String = Request.QueryString(Key)
        ' Assume none value objects are always null
        If strValue Is Nothing Then
            Return DefaultObject
        Else
            Return strValue
        End If
    End Function

    ''' <summary>
    ''' Returns the session USERNAME only when the SECURITY cookie exists; otherwise it returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Username() As String
        Get
            Dim strValue As String
            Dim cookie As HttpCookie

            cookie = Request.Cookies("SECURITY")
            If Not cookie Is Nothing Then
                strValue = CType(Session("USERNAME"), String)
            Else
            End If

            Return strValue

        End Get
    End Property

End Class
