' Exposes shared entry points that read and change the navigation tree of the current user's
' active interface, reached through Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface
' on every call. The read methods return node collections from that interface. For processes, they
' return rows fetched by a stored procedure and converted to a list. The delete and relocate
' methods first require the user to be a designer, then pass the user security object on to the
' interface. Every method routes any exception through ThrowLocalizedException with Critical
' severity, so callers see one error shape.
Imports OBRIVIA.Utilities.General.BaseCollection
Imports OBRIVIA.User.Interface.UserNavigateNodes
Imports System.Data
Imports OBRIVIA.Utilities.SQL
Imports App.Strings

Public Class Navigation

    ''' <summary>
    ''' Get the navigation main nodes
    ''' </summary>
    Public Shared Function GetMainNodes() As OBRIVIA.User.Interface.UserNavigateNodes.NavigationNodes
        Try
            ' The count check keeps First from running on an empty collection. With entries, only
            ' the first root's children are returned; with none, the caller gets Nothing instead
            ' of an empty collection.
            If Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.MainNavigationNodes.Count > 0 Then
                Return Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.MainNavigationNodes.First.Value.ChildNodes
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Get the navigation nodes
    ''' </summary>
    Public Shared Function GetNavNodes() As OBRIVIA.User.Interface.UserNavigateNodes.NavigationNodes
        Try
            ' Same pattern as GetMainNodes, but over NavigationNodes instead of
            ' MainNavigationNodes.
            If Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.NavigationNodes.Count > 0 Then
                Return Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.NavigationNodes.First.Value.ChildNodes
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Get the navigation nodes
    ''' </summary>
    Public Shared Function GetNodesById(ParentId As String, HideAutoSQLNodes As Boolean) As OBRIVIA.User.Interface.UserNavigateNodes.NavigationNodes
        Try
            Dim ParentIdValue As String = ParentId

            ' Two reserved aliases, compared case-insensitively through ToLower, are swapped for
            ' the active interface's NavigateId or MainNavigateId. Any other value is used as a
            ' literal parent id.
            If ParentId.ToLower() = StringTable.LookupString469() Then
                ParentIdValue = Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.NavigateId
            ElseIf ParentId.ToLower() = StringTable.LookupString470() Then
                ParentIdValue = Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.MainNavigateId
            End If

            ' The True flag and HideAutoSQLNodes are passed straight through to GetNodes, along
            ' with the user security object.
            Return Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.GetNodes(ParentIdValue, Web.GlobalVars.ConfToken.UserSecurity, True, HideAutoSQLNodes)

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Get the area Node
    ''' </summary>
    Public Shared Function GetAreaNode(ParentId As String) As OBRIVIA.User.Interface.UserNavigateNodes.NavigationNodes
        Try
            Return Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.GetAreaNodes(ParentId)

        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Get the process list by the area ID
    ''' </summary>
    ''' <param name="AreaId">The area ID</param>
    ''' <returns>Collection with process</returns>
    Public Shared Function GetProcessesNodes(AreaId As String, Source As String, Target As String) As List(Of OBRIVIA.Utilities.General.BaseCollection)
        Try
            ' The Using block disposes the data manager on every exit, including the early Return
            ' Nothing and the rethrow of its LastException.
            Using d_Mgr As New OBRIVIA.Data.DataManager(StringTable.GetText022(), False, Nothing)
            Dim d_Parms As New OBRIVIA.Utilities.General.BaseCollection()
            ' Area, source and target values are bound as the stored procedure's three named
            ' parameters.
            d_Parms.Add(StringTable.LookupString471(), AreaId)
            d_Parms.Add(StringTable.LookupString472(), Source)
            d_Parms.Add(StringTable.LookupString473(), Target)
            Dim d_Result As New DataSet

            ' ExecuteStoredResult fills d_Result and reports failure through its Boolean return
            ' value, so the failure branch throws the manager's LastException to reach the shared
            ' handler.
            If d_Mgr.ExecuteStoredResult(StringTable.LookupString474(), d_Parms, d_Result, StringTable.LookupString475()) Then
                ' Table count is tested first, and OrElse then skips the lookup by name when the
                ' dataset has no tables. A result table with no rows yields Nothing rather than an
                ' empty list.
                If d_Result.Tables.Count = 0 OrElse d_Result.Tables(StringTable.LookupString475()).Rows.Count = 0 Then
                    Return Nothing
                End If
                Return SQLUtilities.DataTableToList(d_Result.Tables(StringTable.LookupString475()), Web.GlobalVars.ConfToken)
            Else
                Throw d_Mgr.LastException
            End If
            End Using
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Delete a node
    ''' </summary>
    Public Shared Function DeleteNode(NodeId As String) As Boolean
        Try
            ' The designer check runs before the id is touched. Its exception is caught by this
            ' method's own handler and rewrapped at Critical severity like any other failure.
            If Not Web.GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Throw New OBRIVIA.Exceptions.LocalizedException(StringTable.LookupString476(), Exceptions.LocalizedException.SeverityTypes.Error, StringTable.GetText122())
            End If

            ' The first four characters of the incoming id are dropped, so "abcd12" becomes "12".
            ' An id shorter than four characters throws and goes to the handler.
            Dim node As String = NodeId.Substring(4)

            Return Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.deleteNode(Web.GlobalVars.ConfToken.UserSecurity, node)
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Relocate a node
    ''' </summary>
    Public Shared Function RelocateNode(Id As String, ParentId As String, Order As String) As Boolean
        Try
            If Not Web.GlobalVars.ConfToken.UserSecurity.IsDesigner Then
                Throw New OBRIVIA.Exceptions.LocalizedException(StringTable.LookupString477(), Exceptions.LocalizedException.SeverityTypes.Error, StringTable.GetText122())
            End If

            ' CInt converts the text position, so "3" gives 3 and "2.5" gives 2 by
            ' round-half-to-even. Non-numeric text throws and goes to the handler.
            Dim orderValue As Integer = CInt(Order)

            Return Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.relocateNode(Web.GlobalVars.ConfToken.UserSecurity, Id, ParentId, orderValue)
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Refresh the nodes
    ''' </summary>
    Public Shared Function RefreshNodes() As Boolean
        Try
            ' Reloads through the interface with the current user security and returns its success
            ' flag.
            Return Web.GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface.refreshNodes(Web.GlobalVars.ConfToken.UserSecurity)
        Catch ex As Exception
            Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
        End Try
    End Function

End Class
