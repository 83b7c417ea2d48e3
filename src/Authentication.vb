Imports System.DirectoryServices

''' <summary>
''' Checks a username and password against one of three sources, chosen by the caller through
''' LoginMode.
''' </summary>
Public Class Authentication

    ' Simulate some enumerated data
    Enum LoginMode
        Database
        HardCoded
        Windows
    End Enum

    ''' <summary>
    ''' Sends the credentials to the checker for the given mode and returns its result. bReturn
    ''' starts as False, so any path that assigns nothing returns False.
    ''' </summary>
    Public Function ValidateLogin(ByVal Username As String,
            ByVal Password As String,
            ByVal AuthenticationMethod As LoginMode) As Boolean

        Dim bReturn As Boolean

        Select Case AuthenticationMethod
            Case LoginMode.Database
                bReturn = ValidateDBLogin(Username, Password)
            Case LoginMode.HardCoded
                bReturn = ValidateHardCodedLogin(Username, Password)
            Case LoginMode.Windows

                ' If the site's domain (the Domain setting) was given, validate the user against that domain
                If Username.IndexOf("\") > 0 Then
                    ' With more than one backslash, as in "A\b\c", only the first two parts are
                    ' used.
                    Dim UserDetails() As String = Username.Split("\"c)
                    ' The domain part must match the Domain app setting, ignoring case, or the
                    ' login fails.
                    If String.Compare(UserDetails(0), System.Configuration.ConfigurationManager.AppSettings("Domain"), True) = 0 Then
                        bReturn = ValidateActiveDirectoryLogin(UserDetails(0), UserDetails(1), Password)
                    End If
                Else
                End If
        End Select
        Return bReturn

    End Function

    ''' <summary>
    ''' Reads the stored password for the username through a parameterized query and compares it
    ''' with the given one. If no row is found, the function returns its default value, False.
    ''' </summary>
    Private Function ValidateDBLogin(ByVal Username As String,
            ByVal Password As String) As Boolean

        Dim objConnection As New System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
        Dim strSelect As String = "SELECT Password "
        strSelect &= "FROM Users "
        strSelect &= "WHERE Username = @Username "
        Dim myCommand As New System.Data.SqlClient.SqlCommand(strSelect, objConnection)
        Dim pUsername As New System.Data.SqlClient.SqlParameter("@Username", Data.SqlDbType.VarChar)
        pUsername.Direction = ParameterDirection.Input
        pUsername.Value = Username
        myCommand.Parameters.Add(pUsername)
        Dim daUsers As New System.Data.SqlClient.SqlDataAdapter(myCommand)
        Dim dtUsers As New Data.DataTable

        ' Fill opens and closes the connection itself. An exception here is not caught and reaches
        ' the caller.
        daUsers.Fill(dtUsers)
        objConnection.Close()
        objConnection.Dispose()

        If dtUsers.Rows.Count > 0 Then
            ' If several rows share the username, only the first row is compared.
            ValidateDBLogin = (dtUsers.Rows(0).Item("Password").ToString = Password)
        End If

    End Function

    Private Function ValidateHardCodedLogin(ByVal UserName As String,
            ByVal Password As String) As Boolean

        ' Both values must equal the fixed pair.
        Return (UserName = "Woof" And Password = "Growl")

    End Function

    Private Function ValidateActiveDirectoryLogin(ByVal Domain As String,
            ByVal Username As String,
            ByVal Password As String) As Boolean

        ' A bind without a password is anonymous and proves nothing
        If Password = "" Then Return False
        Dim Success As Boolean = False
        Dim Entry As New System.DirectoryServices.DirectoryEntry("LDAP://" & Domain, Username, Password)
        Dim Searcher As New System.DirectoryServices.DirectorySearcher(Entry)
        ' OneLevel searches only the direct children of the domain root. Success means the bind
        ' worked and at least one entry was returned.
        Searcher.SearchScope = SearchScope.OneLevel

        Try
            Dim Results As System.DirectoryServices.SearchResult = Searcher.FindOne
            Success = Not (Results Is Nothing)
        Catch
            Success = False
        End Try

        Return Success

    End Function
End Class
