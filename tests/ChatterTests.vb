Imports System.Reflection
Imports Newtonsoft.Json.Linq
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web

' Every chatter job reads the chatter configuration of the record's object first, through an object of hidden
' name: with the StringTable stand-in it is unknown to the configuration, and the job stops there, after finding
' the destination object's table and before any message is read or written. These tests assert where.
Public Class ChatterTests
    Private Const DemoMessage As String = "c4a70000-0000-4000-8000-000000000001"

    Private Shared Sub StopsAtTheConfigurationObject(name As String, args As Object)
        ' CallJob invokes the job by reflection, so the job's own exception arrives wrapped in a
        ' TargetInvocationException and is unwrapped here.
        Dim ex = Assert.Throws(Of TargetInvocationException)(Function() Start.ApiHandler.CallJob("Chatter", name, JObject.FromObject(args), GlobalVars.ConfToken)).InnerException
        Assert.IsType(Of LocalizedException)(ex)
        ' Exactly two LocalizedException layers with nothing beneath are required, so a failure
        ' raised inside a library would not pass.
        Assert.IsType(Of LocalizedException)(ex.InnerException)
        Assert.Null(ex.InnerException.InnerException)
    End Sub

    Private Shared Function Messages(where As String) As Object
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            ' The where text is concatenated into the query, so callers pass fixed text only.
            ' @Code is always bound, even when the clause doesn't use it. The count comes back as
            ' Object, for comparison or CLng.
            Return dm.GetValue("select count(*) from [chattermessages] where " & where, New BaseCollection From {{"Code", DemoMessage}})
        End Using
    End Function

    <Fact>
    Public Sub GetMessagesStopsAtTheConfigurationObject()
        SignIn()
        StopsAtTheConfigurationObject("GetMessages", New With {.ObjectName = "Customer", .ObjectId = "1"})
    End Sub

    <Fact>
    Public Sub SetMessageStopsBeforeWritingAMessage()
        SignIn()
        ' The count is taken before and after the call. Equal counts show no message was added for
        ' Customer.
        Dim before = Messages("[objectname] = 'Customer'")
        ' Typed Nothing values make JObject.FromObject write these members as nulls, so every
        ' parameter the job reads is present.
        StopsAtTheConfigurationObject("SetMessage", New With {.DestinationObjectName = "Customer", .DestinationObjectId = "1", .DestinationParentMessage = CType(Nothing, Guid?),
            .Content = "Hello", .Attachments = CType(Nothing, Object()), .ContentMarked = "Hello", .Mentions = "[]", .ChatterLink = ""})
        Assert.Equal(before, Messages("[objectname] = 'Customer'"))
    End Sub

    <Fact>
    Public Sub UpdateMessageStopsBeforeChangingIt()
        SignIn()
        StopsAtTheConfigurationObject("UpdateMessage", New With {.MessageId = DemoMessage, .Content = "Changed", .Attachments = CType(Nothing, Object()),
            .ContentMarked = "Changed", .Mentions = "[]", .DestinationObjectName = "Customer", .DestinationObjectId = "1", .ChatterLink = ""})
        ' No row has the new content, so the message was never changed.
        Assert.Equal(0L, CLng(Messages("[CODE] = @Code and [content] = 'Changed'")))
    End Sub

    <Fact>
    Public Sub DeleteMessageStopsBeforeDeletingIt()
        SignIn()
        StopsAtTheConfigurationObject("DeleteMessage", New With {.MessageId = DemoMessage, .DestinationObjectName = "Customer", .DestinationObjectId = "1"})
        ' The seeded message is still there, exactly once.
        Assert.Equal(1L, CLng(Messages("[CODE] = @Code")))
    End Sub

    <Fact>
    Public Sub SetMentionsStopsAtTheConfigurationObject()
        SignIn()
        StopsAtTheConfigurationObject("SetMentions", New With {.ObjectName = "Customer"})
    End Sub
End Class
