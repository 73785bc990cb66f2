''' <summary>
''' Checks the menu tree and the favorites of the signed-in user against the demo data, signing in
''' again whenever the user must change. The base constructor copies the favorites table and
''' disposal writes it back, so favorites saved here don't reach other tests.
''' </summary>
Public Class MenuTests
    Inherits RestoresTables

    Public Sub New()
        MyBase.New("favorites")
    End Sub

    <Fact>
    Public Sub MenuListIsTheTreeOfTheSecurityElementWithTheActualNodeActive()
        SignIn()
        Dim menus = Menu.MenuList("SALES", "CustomersMap")
        Dim sales = Assert.Single(menus)
        Assert.True(sales.Active)
        Assert.Equal({"CustomersList", "CustomersMap"}, sales.Items.Select(Function(m) m.ModuleName).ToArray())
        Assert.True(sales.Items(1).Active)
        Assert.False(sales.Items(0).Active)
        Assert.Equal(2, Menu.MenuList("").Count)
    End Sub

    <Fact>
    Public Sub FavoritesAreSavedPerUserAndReadThroughTheProfilesMatrix()
        SignIn("user", "user123")
        ' setFavorites answers True, yet only CustomersMap comes back for this user when read, so
        ' UsersList is not among the plain user's favorites.
        Assert.True(Menu.setFavorites({"CustomersMap", "UsersList"}))
        Assert.Equal({"CustomersMap"}, Menu.LoadFavDBData().Values.Cast(Of String)().ToArray())
        Assert.True(Menu.setFavorite("2", "CustomersList"))
        Assert.Equal({"CustomersList", "CustomersMap"}, Menu.LoadFavDBData().Values.Cast(Of String)().OrderBy(Function(m) m).ToArray())
        ' Signing in as the admin shows the admin's own favorites, CustomersList and UsersList,
        ' which the plain user's saves above leave untouched.
        SignIn()
        Assert.Equal({"CustomersList", "UsersList"}, Menu.LoadFavDBData().Values.Cast(Of String)().ToArray())
    End Sub
End Class
