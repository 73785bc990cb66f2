Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General

Public Class NavigationTests
    Inherits RestoresTables

    Public Sub New()
        MyBase.New("navigationnodes")
    End Sub

    ''' <summary>
    ''' Runs a statement on the configuration database and fails the test with the last error
    ''' message when Execute answers False, or with an empty message if no exception was kept.
    ''' </summary>
    Private Shared Sub Sql(text As String)
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            Assert.True(dm.Execute(text, Nothing), If(dm.LastException Is Nothing, "", dm.LastException.Message))
        End Using
    End Sub

    <Fact>
    Public Sub MainAndNavigationTreesHoldOnlyPagesTheUserMayView()
        SignIn()
        ' The admin sees main nodes 101 and 102 and, under node 2, children 3, 4 and 5; the plain
        ' user sees only 3 and 5, so node 4 is left out by the user's rights.
        Assert.Equal({"101", "102"}, Navigation.GetMainNodes().Keys.ToArray())
        Assert.Equal({"3", "4", "5"}, Navigation.GetNavNodes()("2").ChildNodes.Keys.ToArray())
        SignIn("user", "user123")
        Assert.Equal({"3", "5"}, Navigation.GetNavNodes()("2").ChildNodes.Keys.ToArray())
    End Sub

    <Fact>
    Public Sub NodesByIdExpandOrHideTheirAutoSQLNodes()
        SignIn()
        ' With False, the auto-SQL node 5 is expanded into one child per row, each keyed 5_ plus
        ' the row's value; with True node 5 is left out altogether.
        Dim shown = Navigation.GetNodesById("2", False)
        Assert.Equal({"5_France", "5_Germany", "5_Portugal", "5_Spain"}, shown("5").ChildNodes.Keys.ToArray())
        Assert.False(Navigation.GetNodesById("2", True).ContainsKey("5"))
    End Sub

    <Fact>
    Public Sub AreaNodesAreTheAreasUnderANode()
        SignIn()
        Assert.Equal({"2", "6"}, Navigation.GetAreaNode("1").Keys.ToArray())
        Assert.Empty(Navigation.GetAreaNode("2"))
    End Sub

    <Fact>
    Public Sub ProcessesNodesStopAtTheHiddenProcedureName()
        SignIn()
        Assert.Throws(Of LocalizedException)(Function() Navigation.GetProcessesNodes("6", "", ""))
    End Sub

    <Fact>
    Public Sub DesignersDeleteAndRelocateNodesAndRefreshShowsTheDatabase()
        SignIn("user", "user123")
        ' The plain user is refused both designer jobs before anything in the table changes.
        Assert.Throws(Of LocalizedException)(Function() Navigation.DeleteNode("node7"))
        Assert.Throws(Of LocalizedException)(Function() Navigation.RelocateNode("4", "6", "1"))
        SignIn()
        ' Node 90 is inserted straight into the table, so it shows in the session's tree only
        ' after RefreshNodes reads the table again.
        Sql("insert into navigationnodes (nodeid, interfacename, parentid, caption, nodetype, ordering) values ('90', 'Desktop', '6', 'Temp', 'area', 5)")
        Assert.True(Navigation.RefreshNodes())
        Assert.True(Navigation.GetAreaNode("6").ContainsKey("90"))
        ' Nodes below that the session's tree does not hold: added after it was read.
        Sql("insert into navigationnodes (nodeid, interfacename, parentid, caption, nodetype, ordering) values ('91', 'Desktop', '90', 'Below', 'node', 1), ('92', 'Desktop', '91', 'Deeper', 'node', 1)")
        ' The count below shows that deleting node90 also removes 91 and 92, which the session's
        ' tree never held.
        Assert.True(Navigation.DeleteNode("node90"))
        Assert.False(Navigation.GetAreaNode("6").ContainsKey("90"))
        Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
            Assert.Equal(0L, dm.GetValue("select count(*) from navigationnodes where nodeid in ('90', '91', '92')"))
        End Using
        ' Node 4 goes under area 6 at position 1, so it sorts before node 7; the second move puts
        ' it back under node 2 at position 2, between 3 and 5.
        Assert.True(Navigation.RelocateNode("4", "6", "1"))
        Assert.Equal({"4", "7"}, Navigation.GetNodesById("6", True).Keys.ToArray())
        Assert.True(Navigation.RelocateNode("4", "2", "2"))
        Assert.Equal({"3", "4", "5"}, Navigation.GetNodesById("2", False).Keys.ToArray())
    End Sub
End Class
