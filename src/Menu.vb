Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Security
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Web
Imports OBRIVIA.Utilities.SQL

''' <summary>
''' Serves the navigation menu and the user's favourite modules. MenuList builds the menu from the
''' profile's MenuCollection for a given seId and optional current node. setFavorites replaces the
''' stored favourites with a whole list, and setFavorite stores a single module name. LoadFavDBData
''' reads the favourite module names back through a stored procedure. The public fields hold the
''' desktop and mobile menu parts plus the recent and favourite lists of a serializable menu.
''' </summary>
<Serializable()> _
Public Class Menu
    Public Item As MenuItem
    Public SubMenus As MenuCollection
    Public Modules As MenuCollection
    Public MobileItem As MenuItem
    Public MobileSubmenus As MenuCollection
    Public MobileModules As MenuCollection
    Public RecentList As BaseCollection
    Public Favorites As BaseCollection

    ' Method: MenuList
    ' Purpose: To load the menu information on a variable in order to be sended to the menu functions
    Public Shared Function MenuList(ByVal seId As String, Optional actualNode As String = Nothing) As MenuCollection

        Dim dm As DataManager = Nothing
        Try
            ' The menu is built on every call from the profile's MenuCollection. seId and
            ' actualNode are passed through unchanged.
            Return MenuCollection.FromMenuCollection(GlobalVars.ConfToken.UserSecurity.Profile.MenuCollection, False, seId, actualNode)
        Catch ex As Exception
            ' Failures are logged with the seId in the description and rethrown wrapped as
            ' CSCErrorLoadingMenu.
            Sentinel.logControllerErrors(Exception:=ex, severityType:=Sentinel.eErrorSeverity.Error, environment:=My.Resources.Page, objectName:=ConstantData.RequestOpenModule, where:=ConstantData.Empty, method:=My.Resources.ActionOpen, action:=My.Resources.ActionLoad, userId:=GlobalVars.ConfToken.UserSecurity.UserName, object_id:=GlobalVars.ConfToken.UserSecurity.UserId, description:=My.Resources.MenuList + seId)
            Throw New LocalizedException(ex, My.Resources.CSCErrorLoadingMenu)
        Finally
            If Not dm Is Nothing Then dm.Close()
        End Try
    End Function

    ' Method: setFavorites
    ' Purpose: Saves user favorites
    ' Input: sArray() <>
    ' Returns: Boolean
    Public Shared Function setFavorites(sArray() As String) As Boolean
        Using dm = New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(GlobalVars.ConfToken.UserSecurity.EntityDbConnId).ConnString, GlobalVars.ConfToken.UserSecurity.ConnectionStrings(GlobalVars.ConfToken.UserSecurity.EntityDbConnId).DBType)

        dm.Execute(ConstantData.SQLDeleteFromFavorites, Nothing)

        Dim insertCommand As String = ConstantData.Empty
        Dim success As Boolean = True
        For Each fav In sArray
            ' Each value is formatted as a string literal by FormatField and placed between the
            ' insert prefix and SQLClose.
            insertCommand = ConstantData.SQLInsertFavorite & SQLUtilities.FormatField(GetType(String), fav) & ConstantData.SQLClose
            If Not dm.Execute(insertCommand, Nothing) = True Then
                success = False
                Exit For
            End If
        Next
        Return success
        End Using
    End Function

    ''' <summary>
    ''' Deletes the favourite rows for the same module name, passing it as the ModuleName parameter,
    ''' then inserts it again, so repeated calls do not stack the same module.
    ''' SQLDeleteFromFavorites must end in a WHERE condition for the appended and clause to be
    ''' valid. id appears only in the log description.
    ''' </summary>
    Public Shared Function setFavorite(id As String, modulename As String) As Boolean
        Dim dm As DataManager = Nothing
        Dim insertCommand As String = ConstantData.Empty
        Try
            dm = New DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings(GlobalVars.ConfToken.UserSecurity.EntityDbConnId).ConnString, GlobalVars.ConfToken.UserSecurity.ConnectionStrings(GlobalVars.ConfToken.UserSecurity.EntityDbConnId).DBType)

            Dim delallCommand As String = ConstantData.SQLDeleteFromFavorites & " and [modulename] = @ModuleName"
            dm.Execute(delallCommand, New BaseCollection From {{"ModuleName", modulename}})

            insertCommand = ConstantData.SQLInsertFavorite & SQLUtilities.FormatField(GetType(String), modulename) & ConstantData.SQLClose
            ' A failed insert becomes an exception, so True is returned only after the insert
            ' succeeds.
            If Not dm.Execute(insertCommand, Nothing) = True Then
                Throw New LocalizedException(My.Resources.ErrorInsertingFavorites)
            End If

            Return True
        Catch ex As Exception
            Sentinel.logControllerErrors(Exception:=ex, severityType:=Sentinel.eErrorSeverity.Error, environment:=My.Resources.List, objectName:=ConstantData.RequestOpenModule, where:=ConstantData.Empty, method:=My.Resources.ActionOpen, action:=My.Resources.ActionLoad, userId:=GlobalVars.ConfToken.UserSecurity.UserName, object_id:=GlobalVars.ConfToken.UserSecurity.UserId, description:=My.Resources.MenuList + id)
            Throw New LocalizedException(ex, My.Resources.CSCErrorLoadingMenu)
        Finally
            ' The DataManager is closed on both success and failure.
            If Not dm Is Nothing Then dm.Close()
        End Try
    End Function

    ' Method: LoadFavDBData
    ' Purpose: Loads user's favorites from database
    ' Returns: BaseCollection
    Public Shared Function LoadFavDBData() As BaseCollection
        Dim favs As New BaseCollection
        Using dm = New DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType)
        Dim dt = New DataTable()
        Dim collection = New BaseCollection()
        ' The profile's GetSeIdString goes in as the Matrix parameter, next to the user id.
        collection.Add("Matrix", GlobalVars.ConfToken.UserSecurity.Profile.GetSeIdString)
        collection.Add("UserId", GlobalVars.ConfToken.UserSecurity.UserId)
        If dm.ExecuteStoredResult("spGetFavoritesLight", collection, dt) AndAlso Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Dim i As Integer = 0
            For Each row As DataRow In dt.Rows
                favs.Add(i.ToString(), row("modulename").ToString())
                i += 1
            Next
        Else
            If Not dm.LastException Is Nothing Then
                Sentinel.logControllerErrors(Exception:=dm.LastException, severityType:=Sentinel.eErrorSeverity.Error, environment:=My.Resources.Menu, objectName:=ConstantData.Empty, where:=ConstantData.Empty, method:=My.Resources.ActionLoadFavorites, action:=My.Resources.ActionLoad, userId:=GlobalVars.ConfToken.UserSecurity.UserName, object_id:=GlobalVars.ConfToken.UserSecurity.UserId, description:=My.Resources.ErrorGettingFavorites)
                Throw New LocalizedException(My.Resources.ErrorGettingFavorites)
            End If
        End If
        End Using
        'Favs is a list of String.
        'I don't need anything else for favs. No need for big objetc with DB data or badge counts.
        Return favs

    End Function
End Class
