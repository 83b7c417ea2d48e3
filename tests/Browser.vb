Imports System.Net.Http
Imports System.Text.RegularExpressions

' Drives the running site as a browser would: cookies kept, redirects followed, forms posted back.
Public Class Browser
    Public Shared ReadOnly Site As New Uri("http://localhost:8080/")
    Public ReadOnly Cookies As New CookieContainer
    Public Url As Uri
    Public Page As String
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies})

    Public Function Open(ByVal Path As String) As String
        Return Load(Client.GetAsync(New Uri(Site, Path)).Result)
    End Function

    ' Posts the page's form back with its hidden fields, the given name/value pairs and the pressed button
    Public Function Press(ByVal Button As String, ByVal ParamArray Fields() As String) As String
        Dim Form As New Dictionary(Of String, String) From {{Button, Button}}
        For Each Hidden As Match In Regex.Matches(Page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            Form(Hidden.Groups(1).Value) = WebUtility.HtmlDecode(Hidden.Groups(2).Value)
        Next
        For Index As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(Index)) = Fields(Index + 1)
        Next
        Dim Action As String = WebUtility.HtmlDecode(Regex.Match(Page, "action=""([^""]*)""").Groups(1).Value)
        Return Load(Client.PostAsync(New Uri(Url, Action), New FormUrlEncodedContent(Form)).Result)
    End Function

    Private Function Load(ByVal Response As HttpResponseMessage) As String
        Url = Response.RequestMessage.RequestUri
        Page = Response.Content.ReadAsStringAsync().Result
        Return Page
    End Function
End Class
