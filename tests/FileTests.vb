Imports OBRIVIA.Web

Public Class FileTests
    <Fact>
    Public Sub SavedFileLandsUnderThePropertysRoot()
        SignIn()
        ' A fresh GUID name keeps this run's file apart from any file an earlier run left in the
        ' same folder.
        Dim name = Guid.NewGuid().ToString("N") & ".pdf"
        Dim result = OBRIVIA.UI.File.SaveFile("", "Customer", "contract", Convert.ToBase64String({1, 2, 3}), name, Nothing)
        Assert.False(result.fileError)
        Assert.Equal("uploads/contracts/" & name, result.path)
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, IO.File.ReadAllBytes(GlobalVars.ConfToken.MapPath(result.path)))
        ' Empty content for the city property is expected to come back flagged as an error, not
        ' saved.
        Assert.True(OBRIVIA.UI.File.SaveFile("", "Customer", "city", "", "x.pdf", Nothing).fileError)
    End Sub
End Class
