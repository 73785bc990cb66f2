''' <summary>
''' Drives the start's API handler the way a browser would, through CallStart on a fresh session,
''' and checks the HTTP status and the JSON it writes. A call before sign-in and a wrong password
''' both answer 500 with an error body; after /login succeeds, later calls on the same session run
''' as that user.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub CallsBeforeSignInAndWrongPasswordsAnswerErrors()
        NewSession()
        Dim before = CallStart("/Menu/LoadFavDBData", "{}")
        Assert.Equal(500, before.Item1)
        Assert.Contains("""error""", before.Item2)
        Dim wrong = CallStart("/login", "{""user"":""admin"",""password"":""nope""}")
        Assert.Equal(500, wrong.Item1)
        Assert.Contains("wrong password", wrong.Item2)
    End Sub

    <Fact>
    Public Sub SignsInThenCallsAJobByNameWithTheSessionsContext()
        NewSession()
        Assert.Equal(200, CallStart("/login", "{""user"":""user"",""password"":""user123""}").Item1)
        Dim answer = CallStart("/Basket/GetBasketAction", "{""actionId"":""New"",""actString"":""Customers:1"",""ModuleDef"":""CustomersList""}")
        Assert.Equal(200, answer.Item1)
        Assert.Contains("""Id"":""Action_0_Customer""", answer.Item2)
    End Sub

    <Fact>
    Public Sub ARecordIsGivenByItsObjectAndWhere()
        SignIn()
        ' The record is chosen by its object name and where clause, and the {name} mark in the
        ' default is replaced by that record's name.
        Dim answer = CallStart("/Edit/ReportParamsDefaults", "{""Params"":{""Owner"":{""Name"":""Owner"",""DefaultValue"":""{name}""}}," &
                               """Entity"":{""ObjectName"":""Customer"",""ObjectWhere"":""customerid=3""},""Defaults"":null}")
        Assert.Equal(200, answer.Item1)
        Assert.Contains("""DefaultValue"":""Cedar & Co""", answer.Item2)
    End Sub
End Class
