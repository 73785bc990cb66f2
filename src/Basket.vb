Imports OBRIVIA.Data
Imports OBRIVIA.Web
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Environment
Imports OBRIVIA.Security

''' <summary>
''' Keeps a basket of values in the ftcBasketDef table and prepares basket data for the UI.
''' AddToBasket and RemoveFromBasket open a DataManager from the session token and put the value
''' into inline SQL with its single quotes doubled. GetBasketList reads one user's basket for an
''' object through a stored procedure on that object's own connection. GetBasketAction takes a
''' toolbar button entry and rewrites its Id and Values from an action string, using GetFirstObject
''' to turn a collection into its default child.
''' </summary>
Public Class Basket
    Public Shared Function AddToBasket(sArray() As String, ObjectName As String, UniqueIdentifier As String) As Boolean
        Dim result As Boolean = False
        'Improved 20150323--- Now use the sArray to carrí all the information. If the value is already in 
        ' the basket will make an error without messages.
        Dim dm As New DataManager(HttpContext.Current.Session(GlobalVars.OBRIVIAGlobalConfig.TokenName), Nothing)
        Dim td As New DataTable()
        ' Only sArray(0) is stored. The insert runs only when TestSQL reports success for the
        ' lookup of that value; otherwise nothing is written and False is returned. Doubling
        ' quotes keeps the value inside the literal, so it's becomes it''s.
        If dm.TestSQL("select * from ftcBasketDef where value='" & Replace(sArray(0), "'", "''") & "'", td) Then
            dm.Execute("insert into ftcBasketDef(value) values ('" & Replace(sArray(0), "'", "''") & "')", Nothing)
            result = True
        End If
        Return result
    End Function
    Public Shared Function RemoveFromBasket(Id As String) As Boolean
        Dim result As Boolean = False
        Dim dm As New DataManager(HttpContext.Current.Session(GlobalVars.OBRIVIAGlobalConfig.TokenName), Nothing)
        If dm.Execute("delete from ftcBasketDef where value='" & Replace(Id, "'", "''") & "'", Nothing) Then
            result = True
        End If
        Return result
    End Function
    Public Shared Function GetBasketList(ObjectName As String, configuration As EnvironmentSettings, userSecurity As UserSecurity) As DataTable
        Dim conString As String = userSecurity.ConnectionStrings(configuration.Objects(ObjectName).ConnStringId).ConnString
        Dim dbType As eDBType = userSecurity.ConnectionStrings(configuration.Objects(ObjectName).ConnStringId).DBType
        If configuration.Objects.Objects(ObjectName).IsCollection = False Then
            conString = userSecurity.ConnectionStrings(configuration.Objects.Objects(ObjectName).ConnStringId).ConnString
            dbType = userSecurity.ConnectionStrings(configuration.Objects(ObjectName).ConnStringId).DBType
        End If

        Dim dm As New DataManager(conString, dbType)
        Dim dt As New DataTable()
        Dim collection As BaseCollection = New BaseCollection()

        collection.Add("ObjectName", ObjectName)
        collection.Add("UserId", userSecurity.Userid)

        ' The Boolean from ExecuteStoredResult is not checked, so the table is returned as the
        ' call left it.
        dm.ExecuteStoredResult("spGetBasketList", collection, dt)
        Return dt
    End Function
    Public Shared Function GetBasketAction(actionId As String, actString As String, ModuleDef As ModuleDefinition) As ModuleToolbarEntry
        Dim actKeys() As String = OBRIVIA.Utilities.General.Util.jfcut(actString, "/")
        Dim ObjectName As String = OBRIVIA.Utilities.General.Util.jfcut(actKeys(0), ":")
        Dim ObjectWhere As String = OBRIVIA.Utilities.General.Util.jfcut(actString, ":")

        Dim result As ModuleToolbarEntry = ModuleDef.Toolbar.GetButtonEntry(actionId)
        ' For example, with a first action part of Orders:... and Orders not a collection, Id
        ' becomes Action_0_Orders.
        result.Id = "Action_0_" & GetFirstObject(actKeys, GlobalVars.ConfToken)
        result.Values = ObjectName & ":"

        Return result
    End Function
    Private Shared Function GetFirstObject(actKeys() As String, config As EnvironmentSettings) As String
        ' The object name is the text of actKeys(0) before its first colon. Without a colon,
        ' IndexOf gives -1 and Substring throws ArgumentOutOfRangeException.
        If config.ObjectsConfiguration(actKeys(0).Substring(0, actKeys(0).IndexOf(":"))).IsCollection Then
            Return config.ObjectsConfiguration(actKeys(0).Substring(0, actKeys(0).IndexOf(":"))).DefaultChild
        Else
            Return actKeys(0).Substring(0, actKeys(0).IndexOf(":"))
        End If
    End Function

End Class
