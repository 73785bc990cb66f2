Imports OBRIVIA.Web

Public Class BasketTests
    <Fact>
    Public Sub AddedRowsComeBackInTheBasketListUntilRemoved()
        SignIn()
        Dim token = GlobalVars.ConfToken
        ' AddToBasket takes the key values, the object name and its key field; record 3 is then
        ' expected among the list rows under its name, Cedar & Co.
        Assert.True(Basket.AddToBasket({"3"}, "Customers", "customerid"))
        Dim rows = Basket.GetBasketList("Customers", token.EnvironmentSettings, token.UserSecurity)
        Assert.Contains(rows.Rows.Cast(Of DataRow)(), Function(r) r("name").ToString() = "Cedar & Co")
        Assert.True(Basket.RemoveFromBasket("3"))
        rows = Basket.GetBasketList("Customer", token.EnvironmentSettings, token.UserSecurity)
        Assert.DoesNotContain(rows.Rows.Cast(Of DataRow)(), Function(r) r("name").ToString() = "Cedar & Co")
    End Sub

    <Fact>
    Public Sub EachUserRemovesOnlyFromTheirOwnBasket()
        ' Both users put record 5 in their own basket, so the removal made under the default
        ' sign-in must leave the other user's entry alone, as the exact one-name list below shows.
        SignIn("user", "user123")
        Assert.True(Basket.AddToBasket({"5"}, "Customers", "customerid"))
        SignIn()
        Assert.True(Basket.AddToBasket({"5"}, "Customers", "customerid"))
        Assert.True(Basket.RemoveFromBasket("5"))
        SignIn("user", "user123")
        Dim token = GlobalVars.ConfToken
        ' GlobalVars.ConfToken is read only after the last SignIn, so the settings and security
        ' passed here belong to the user signed in at that moment.
        Assert.Equal({"Evergreen Labs"}, Basket.GetBasketList("Customers", token.EnvironmentSettings, token.UserSecurity).Rows.Cast(Of DataRow)().Select(Function(r) r("name").ToString()))
        Assert.True(Basket.RemoveFromBasket("5"))
        Assert.Empty(Basket.GetBasketList("Customers", token.EnvironmentSettings, token.UserSecurity).Rows)
    End Sub

    <Fact>
    Public Sub BasketActionTakesTheButtonAndTheDefaultChild()
        SignIn()
        Dim moduleDef = GlobalVars.ConfToken.EnvironmentSettings.GetModule("CustomersList")
        ' The action's id and caption come from the module definition, not from the values string:
        ' a trailing second part here and the form Customer:4 below both give the same id.
        Dim action = Basket.GetBasketAction("Basket", "Customers:customerid=4/Other:1", moduleDef)
        Assert.Equal("Action_0_Customer", action.Id)
        Assert.Equal("Customers:", action.Values)
        Assert.Equal("To basket", action.Caption)
        Assert.Equal("Basket", moduleDef.Toolbar.GetButtonEntry("Basket").Id)
        Assert.Equal("Action_0_Customer", Basket.GetBasketAction("Basket", "Customer:4", moduleDef).Id)
    End Sub
End Class
