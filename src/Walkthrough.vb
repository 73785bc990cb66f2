Imports OBRIVIA.Data
Imports OBRIVIA.Localization
Imports OBRIVIA.Web
Imports OBRIVIA.Filtering
Imports OBRIVIA.Utilities.General

''' <summary>
''' Reads the current user's walkthrough actions and preference flags from the configuration
''' database through stored procedures, passing the user id. Both methods return a BaseCollection
''' keyed by row position from 0, which is empty when the procedure gives no rows. A failed call is
''' logged as a warning and not rethrown, so callers cannot tell a failure from an empty result.
''' </summary>
Public Class Walkthrough
    Public Shared Function DBGetWalkthroughList(ObjectName As String) As BaseCollection
        Dim dm As New DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType)
        Dim dt As New DataTable()
        Dim collection As New BaseCollection()
        Dim WaRows As New BaseCollection()
        collection.Add("ObjectName", ObjectName)
        collection.Add("UserId", GlobalVars.ConfToken.UserSecurity.UserId)

        ' Each row contributes a WalkthroughAction holding only its action, icon class and icon
        ' name. A new instance is created per row so entries do not share one object.
        If dm.ExecuteStoredResult("spGetWalkthroughList", collection, dt) AndAlso Not (dt Is Nothing) AndAlso Not (dt.Rows.Count = 0) Then
            Dim Wt As String = Nothing
            Dim wa As New OBRIVIA.Objects.Settings.WalkthroughAction
            Dim iWa As Integer = 0

            For Each dr As DataRow In dt.Rows
                wa = New Objects.Settings.WalkthroughAction

                Wt = dr("Walkthrough").ToString()
                wa.Action = dr("action")
                wa.IconClass = dr("iconclass")
                wa.IconName = dr("iconname")

                ' Keys are integers 0, 1, 2 and so on, in the order the procedure returns rows.
                WaRows.Add(iWa, wa)
                iWa += 1
            Next
        Else
            If Not dm.LastException Is Nothing Then
                OBRIVIA.Environment.Sentinel.logControllerErrors(Exception:=dm.LastException, severityType:=OBRIVIA.Environment.Sentinel.eErrorSeverity.Warning, environment:=My.Resources.Walkthrough, objectName:=ConstantData.Empty, where:=ConstantData.Empty, method:=My.Resources.DBGetWalkthroughList, action:=My.Resources.ActionRead, userId:=GlobalVars.ConfToken.UserSecurity.UserName, object_id:=GlobalVars.ConfToken.UserSecurity.UserId, description:=ConstantData.Empty)
            End If
        End If

        Return WaRows
    End Function

    Public Shared Function DBGetUserPreferences() As BaseCollection
        Dim dm As New DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType)
        Dim dt As New DataTable()
        Dim collection As New BaseCollection()
        Dim uppRows As New BaseCollection()
        collection.Add("UserId", GlobalVars.ConfToken.UserSecurity.UserId)


        ' Each row contributes only its showpreferences value, under integer keys counted from 0.
        If dm.ExecuteStoredResult("spGetPreferences", collection, dt) AndAlso Not (dt Is Nothing) AndAlso Not (dt.Rows.Count = 0) Then
            Dim t As String = Nothing
            Dim uP As New OBRIVIA.Objects.Settings.UserPreferences
            Dim iUp As Integer = 0

            For Each dr As DataRow In dt.Rows
                uP = New Objects.Settings.UserPreferences

                t = dr("showpreferences")
                uP.userid = dr("userid")

                uppRows.Add(iUp, t)
                iUp += 1
            Next
        Else
            ' Logged and not thrown, unlike the favourites and saved-search loaders; the caller
            ' receives the empty collection.
            If Not dm.LastException Is Nothing Then
                OBRIVIA.Environment.Sentinel.logControllerErrors(Exception:=dm.LastException, severityType:=OBRIVIA.Environment.Sentinel.eErrorSeverity.Warning, environment:=My.Resources.Walkthrough, objectName:=ConstantData.Empty, where:=ConstantData.Empty, method:=My.Resources.DBGetUserPreferences, action:=My.Resources.ActionRead, userId:=GlobalVars.ConfToken.UserSecurity.UserName, object_id:=GlobalVars.ConfToken.UserSecurity.UserId, description:=ConstantData.Empty)
            End If
        End If

        Return uppRows
    End Function

End Class
