Imports OBRIVIA.Exceptions

Public Class SecurityTests
    <Fact>
    Public Sub CheckUserPasswordTakesTheRightPasswordAndRefusesAWrongOne()
        SignIn("user", "user123")
        ' The right password returns True; a wrong one, with the first argument True, throws a
        ' LocalizedException.
        Assert.True(Security.checkUserPassword(False, "user123"))
        Assert.Throws(Of LocalizedException)(Sub() Security.checkUserPassword(True, "user124"))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheCurrentOneAndTwoEqualNewOnes()
        SignIn("user", "user123")
        ' The script answers Success False for a wrong current password, two different new ones,
        ' or a five-character new one; the valid change is undone at the end, so the demo password
        ' is user123 again for later tests.
        Assert.False(CBool(Security.getChangePasswordScript("wrong", "newpass1", "newpass1")("Success")))
        Assert.False(CBool(Security.getChangePasswordScript("user123", "newpass1", "newpass2")("Success")))
        Assert.False(CBool(Security.getChangePasswordScript("user123", "short", "short")("Success")))
        Assert.True(CBool(Security.getChangePasswordScript("user123", "newpass1", "newpass1")("Success")))
        SignIn("user", "newpass1")
        Assert.True(CBool(Security.getChangePasswordScript("newpass1", "user123", "user123")("Success")))
    End Sub

    <Fact>
    Public Sub UserEditScriptAsksPasswordsOfANewUserOnly()
        SignIn()
        ' For a new user, matching passwords give a 64-character Password value and empty ones
        ' fail; for an existing user, empty passwords succeed and no Password key is returned.
        Dim created = Security.getUserEditScript(True, "secret1", "secret1", "UserEdit")
        Assert.True(CBool(created("Success")))
        Assert.Equal(64, created("Password").ToString().Length)
        Assert.False(CBool(Security.getUserEditScript(True, "", "", "UserEdit")("Success")))
        Dim kept = Security.getUserEditScript(False, "", "", "UserEdit")
        Assert.True(CBool(kept("Success")))
        Assert.False(kept.ContainsKey("Password"))
    End Sub
End Class
