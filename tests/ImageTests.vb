Imports OBRIVIA.Web

Public Class ImageTests
    <Fact>
    Public Sub SavedImageLandsUnderThePropertysRoot()
        SignIn()
        Dim name = Guid.NewGuid().ToString("N") & ".png"
        ' The same GUID name goes in twice; the answered Value is a site-relative path, mapped
        ' back to disk below to compare bytes.
        Dim saved = Image.SaveFile("", "Customer", "photo", name, Convert.ToBase64String({7, 8}), "", Nothing, name)
        Assert.Equal("pictures/customers/" & name, saved.Value)
        Assert.Equal({CByte(7), CByte(8)}, IO.File.ReadAllBytes(GlobalVars.ConfToken.MapPath(saved.Value)))
    End Sub
End Class
