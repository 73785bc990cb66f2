Imports OBRIVIA.Data
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.User.Interface.UserNavigateNodes

    <Serializable()>
    Public Class NavigationNode
        Public Id As String
        Public ParentId As String
        Public Caption As String
        Public PageName As String
        Public Icon As String
        Public NodeType As String
        Public AutoSQL As String
        Public Order As Integer
        ''' <summary>
        ''' Starts as an empty collection, so nodes built here never have Nothing children.
        ''' </summary>
        Public ChildNodes As New NavigationNodes()
    End Class

    ''' <summary>Navigation nodes by id, in their order.</summary>
    <Serializable()>
    Public Class NavigationNodes
        Inherits NamedCollection(Of NavigationNode)
    End Class

    ''' <summary>The interface of a profile: its navigation trees, as the profile may see them.</summary>
    <Serializable()>
    Partial Public Class UserInterface
        Public ReadOnly InterfaceName As String
        Public NavigateId As String
        Public MainNavigateId As String
        Public NavigationNodes As NavigationNodes
        Public MainNavigationNodes As NavigationNodes
        ''' <summary>
        ''' Holds the flat list of nodes that the user may see. It is not serialized, so after
        ''' deserialization Root, GetNodes and GetAreaNodes cannot work until refreshNodes is called
        ''' again.
        ''' </summary>
        <NonSerialized()> Private _nodes As List(Of NavigationNode)

        Public Sub New(interfaceName As String, userSecurity As UserSecurity)
            Me.InterfaceName = interfaceName
            ' The trees are built at construction, filtered by the given user's page rights.
            refreshNodes(userSecurity)
        End Sub

        ''' <summary>
        ''' Returns a new DataManager on each call; each caller disposes it with Using.
        ''' </summary>
        Private Shared Function Config() As DataManager
            Return New DataManager(ConnectionStringCollection.ConfigurationId)
        End Function

        ''' <summary>Reads the interface and its nodes again; nodes of pages the user may not view are left out.</summary>
        Public Function refreshNodes(userSecurity As UserSecurity) As Boolean
            Using dm = Config()
                Dim args As New BaseCollection From {{"InterfaceName", InterfaceName}}
                Dim ui = dm.DataTable("select [navigateid], [mainnavigateid] from [interfaces] where [interfacename] = @InterfaceName", args)
                ' When the interface has no row, NavigateId and MainNavigateId keep their previous
                ' values, and Root then finds whatever node those ids name, if any.
                If ui IsNot Nothing AndAlso ui.Rows.Count > 0 Then
                    NavigateId = ui.Rows(0)("navigateid").ToString()
                    MainNavigateId = ui.Rows(0)("mainnavigateid").ToString()
                End If
                _nodes = New List(Of NavigationNode)
                ' Rows arrive sorted by ordering and then nodeid. GetNodes keeps this order when
                ' it picks the children of a parent.
                For Each row As DataRow In dm.DataTable("select * from [navigationnodes] where [interfacename] = @InterfaceName order by [ordering], [nodeid]", args).Rows
                    Dim page = row("pagename").ToString()
                    ' Nodes without a page always stay in the list. A node whose page is denied is
                    ' dropped, and so its children are never reached when the trees are built from
                    ' the top down.
                    If page <> String.Empty AndAlso Not userSecurity.CanViewPage(page) Then Continue For
                    _nodes.Add(New NavigationNode With {
                        .Id = row("nodeid").ToString(), .ParentId = row("parentid").ToString(), .Caption = row("caption").ToString(),
                        .PageName = page, .Icon = row("icon").ToString(), .NodeType = row("nodetype").ToString(),
                        .AutoSQL = row("autosql").ToString(), .Order = CInt(row("ordering"))})
                Next
            End Using
            ' Both trees are rebuilt from the same flat list, with AutoSQL nodes expanded and not
            ' hidden.
            NavigationNodes = Root(NavigateId, userSecurity)
            MainNavigationNodes = Root(MainNavigateId, userSecurity)
            Return True
        End Function

        ''' <summary>
        ''' Returns at most one top node, a copy of the node with that id, with its whole subtree
        ''' below it. The collection is empty when the id is missing or its node was filtered out.
        ''' </summary>
        Private Function Root(id As String, userSecurity As UserSecurity) As NavigationNodes
            Dim result As New NavigationNodes()
            Dim node = _nodes.FirstOrDefault(Function(n) n.Id = id)
            If node IsNot Nothing Then
                Dim top = Copy(node)
                top.ChildNodes = GetNodes(id, userSecurity, True, False)
                result.Add(top.Id, top)
            End If
            Return result
        End Function

        ''' <summary>
        ''' ChildNodes is not copied; the copy gets a new empty collection, so the trees built here
        ''' never share child collections with _nodes.
        ''' </summary>
        Private Shared Function Copy(node As NavigationNode) As NavigationNode
            Return New NavigationNode With {.Id = node.Id, .ParentId = node.ParentId, .Caption = node.Caption, .PageName = node.PageName,
                                            .Icon = node.Icon, .NodeType = node.NodeType, .AutoSQL = node.AutoSQL, .Order = node.Order}
        End Function

        ''' <summary>The children of a node (with theirs when recursive). A node with AutoSQL is left out when
        ''' hideAutoSQLNodes, else its children are the rows of its SQL (id, caption).</summary>
        Public Function GetNodes(parentId As String, userSecurity As UserSecurity, recursive As Boolean, hideAutoSQLNodes As Boolean) As NavigationNodes
            Dim result As New NavigationNodes()
            ' Children are looked up in the flat list on each call. The parentid links must form a
            ' tree, because a cycle would make the recursion endless.
            For Each node In _nodes.Where(Function(n) n.ParentId = parentId)
                If hideAutoSQLNodes AndAlso node.AutoSQL <> String.Empty Then Continue For
                Dim item = Copy(node)
                ' The SQL rows stand in for stored children, and recursion stops at this node. For
                ' example, node "n5" with a row (12, "Sales") gets child "n5_12", captioned
                ' "Sales", with the parent's page and node type.
                If node.AutoSQL <> String.Empty Then
                    Using dm = Config()
                        Dim rows = dm.DataTable(userSecurity.ParseDefaultVars(node.AutoSQL))
                        ' A Nothing table means the query failed; the DataManager's last error is
                        ' wrapped with the node's caption.
                        If rows Is Nothing Then Throw New Exceptions.LocalizedException(dm.LastException, "The nodes of " & node.Caption & " could not be read.")
                        For Each row As DataRow In rows.Rows
                            Dim child As New NavigationNode With {.Id = node.Id & "_" & row(0).ToString(), .ParentId = node.Id,
                                                                  .Caption = row(1).ToString(), .PageName = node.PageName, .NodeType = node.NodeType}
                            item.ChildNodes.Add(child.Id, child)
                        Next
                    End Using
                ElseIf recursive Then
                    ' When recursive is False, the child keeps the empty ChildNodes that Copy gave
                    ' it.
                    item.ChildNodes = GetNodes(node.Id, userSecurity, True, hideAutoSQLNodes)
                End If
                result.Add(item.Id, item)
            Next
            Return result
        End Function

        ''' <summary>The area nodes under a node.</summary>
        Public Function GetAreaNodes(parentId As String) As NavigationNodes
            Dim result As New NavigationNodes()
            ' Only direct children of type "area" are returned, without recursion and without
            ' running AutoSQL.
            For Each node In _nodes.Where(Function(n) n.ParentId = parentId AndAlso n.NodeType = "area")
                result.Add(node.Id, Copy(node))
            Next
            Return result
        End Function

        ''' <summary>Deletes a node with all below it in the table, whether the user may view them or not.</summary>
        Public Function deleteNode(userSecurity As UserSecurity, nodeId As String) As Boolean
            ' The table is walked breadth-first, not the filtered list, so nodes hidden from the
            ' user are deleted as well. For example, A with children B and C, and D under B, grows
            ' [A], then [A,B,C], then [A,B,C,D], and the loop ends when i reaches the count.
            Dim doomed As New List(Of String) From {nodeId}
            Using dm = Config()
                Dim i = 0
                While i < doomed.Count
                    Dim below = dm.DataTable("select [nodeid] from [navigationnodes] where [parentid] = @ParentId and [interfacename] = @InterfaceName",
                                             New BaseCollection From {{"ParentId", doomed(i)}, {"InterfaceName", InterfaceName}})
                    If below Is Nothing Then Throw dm.LastException
                    doomed.AddRange(below.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()))
                    i += 1
                End While
                ' Rows are deleted one statement at a time, in the order they were collected,
                ' parents before their descendants.
                For Each id In doomed
                    If Not dm.Execute("delete from [navigationnodes] where [nodeid] = @NodeId and [interfacename] = @InterfaceName",
                                      New BaseCollection From {{"NodeId", id}, {"InterfaceName", InterfaceName}}) Then Throw dm.LastException
                Next
            End Using
            ' The trees are refreshed so that they no longer show the deleted nodes.
            Return refreshNodes(userSecurity)
        End Function

        ''' <summary>Moves a node under parentId at position order; its new siblings from there on move one down.</summary>
        Public Function relocateNode(userSecurity As UserSecurity, id As String, parentId As String, order As Integer) As Boolean
            ' Siblings are shifted first and the node is placed second. For example, siblings at
            ' 1, 2 and 3 with order 2 move to 1, 3 and 4, and the node takes 2. Placing the node
            ' first would push it along with its new siblings. Gaps left under the old parent
            ' stay.
            Using dm = Config()
                Dim args As New BaseCollection From {{"NodeId", id}, {"ParentId", parentId}, {"Ordering", order}, {"InterfaceName", InterfaceName}}
                ' OrElse skips the second update when the first one fails.
                If Not dm.Execute("update [navigationnodes] set [ordering] = [ordering] + 1 where [parentid] = @ParentId and [ordering] >= @Ordering and [interfacename] = @InterfaceName", args) OrElse
                   Not dm.Execute("update [navigationnodes] set [parentid] = @ParentId, [ordering] = @Ordering where [nodeid] = @NodeId and [interfacename] = @InterfaceName", args) Then
                    Throw dm.LastException
                End If
            End Using
            ' The trees are rebuilt so that the node appears in its new place.
            Return refreshNodes(userSecurity)
        End Function
    End Class
End Namespace
