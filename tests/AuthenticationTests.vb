' The database mode runs against the SQL Server stand-in started by run.sh, with the users in stubs/users.tsv.
Public Class AuthenticationTests
    Private ReadOnly objAuthentication As New Authentication

    <Fact>
    Public Sub DatabaseModeTakesTheUsersTablePassword()
        ' Only the stored password of an existing user passes, so a wrong password and an unknown
        ' user must both fail.
        Assert.True(objAuthentication.ValidateLogin("woof", "growl", Authentication.LoginMode.Database))
        Assert.False(objAuthentication.ValidateLogin("woof", "wrong", Authentication.LoginMode.Database))
        Assert.False(objAuthentication.ValidateLogin("nobody", "growl", Authentication.LoginMode.Database))
    End Sub

    <Fact>
    Public Sub HardCodedModeTakesWoofGrowlOnly()
        ' Hard-coded mode compares case by case, so changing the case of either the name or the
        ' password makes it fail.
        Assert.True(objAuthentication.ValidateLogin("Woof", "Growl", Authentication.LoginMode.HardCoded))
        Assert.False(objAuthentication.ValidateLogin("Woof", "growl", Authentication.LoginMode.HardCoded))
        Assert.False(objAuthentication.ValidateLogin("woof", "Growl", Authentication.LoginMode.HardCoded))
    End Sub
End Class
