Imports OBRIVIA.Objects.Settings

Public Class WalkthroughTests
    <Fact>
    Public Sub WalkthroughListLeavesOutWhatTheUserHasDone()
        ' Signs in with a given name and password before asking for the walkthrough steps, so the
        ' list below is the one for that user.
        SignIn("user", "user123")
        Dim steps = Walkthrough.DBGetWalkthroughList("Customers")
        ' Assert.Equal on arrays compares element by element, so both the order and the exact text
        ' of the remaining actions must match.
        Assert.Equal({"Open the list", "Add a customer"}, steps.Values.Cast(Of WalkthroughAction)().Select(Function(w) w.Action).ToArray())
        SignIn()
        ' Signing in again with no arguments yields three steps for the same module, so the list
        ' depends on who is signed in.
        Assert.Equal(3, Walkthrough.DBGetWalkthroughList("Customers").Count)
    End Sub

    <Fact>
    Public Sub UserPreferencesAreTheSignedInUsers()
        SignIn()
        ' Preferences come back as strings, and their order is part of the check.
        Assert.Equal({"Tips", "Walkthrough"}, Walkthrough.DBGetUserPreferences().Values.Cast(Of String)().ToArray())
    End Sub
End Class
