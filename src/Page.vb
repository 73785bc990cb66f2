' Assembles page definitions and their module lists for the current user, and tracks which users
' are viewing a given module on a given record. The page builders share one pipeline: check
' rights, remove modules placed in a foreign tab or hidden by rights, remove modules whose SQL
' switch says so, copy relation defaults into modules, mark modules hidden for new records, then
' fill in titles and prepend the GlobalData script. Each step edits the returned page's module
' collection in place, so the order of the calls decides which modules the later steps see.
' Presence tracking keeps a shared bag of viewer entries that every GetSetModuleViewers call
' rebuilds under a lock, dropping entries older than 25 seconds. The remaining members save page
' layouts through a stored procedure, read external auth settings and replace tokens in strings.
Imports ObriVia.SignalR
Imports ObriVia.SignalR.Events
Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web
Imports System.Data.Common
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports OBRIVIA.Processing
Imports OBRIVIA.Security
Imports System.Collections.Concurrent
Imports App.Strings


Public Class Page
    ''' <summary>
    ''' GetExternalAuth fills this: ProjectName from an app setting, Url and AccessToken from the
    ''' first row of two separate result tables.
    ''' </summary>
    Public Class ExternalAuth
        Public AccessToken, ProjectName, Url As String
    End Class

    ''' <summary>
    ''' Looks up a page by name, checks the user's page and object rights, filters and configures
    ''' its modules and sets its window title and script. Any exception in the body goes to
    ''' ThrowLocalizedException, so a page is returned only when the whole body completes.
    ''' </summary>
    Public Shared Function GetPageByName(PageName As String, ObjectName As String, ObjectWhere As String) As OBRIVIA.Environment.Page
        Dim returnPage As OBRIVIA.Environment.Page = Nothing
        Dim objEntity As IEntity
        Try
            If ConfToken.UserSecurity.CanViewPage(PageName) = False Then Throw New LocalizedException(StringTable.GetText354(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())

            'find page by name
            Dim p As OBRIVIA.Environment.Page = ConfToken.EnvironmentSettings.GetPage(PageName)

            ' Stays Nothing when no object is named; the later steps check for Nothing, so a page
            ' without an object gets no object-based rights filtering.
            Dim objSettigns As OBRIVIA.Objects.Settings.ObjectSettings = Nothing
            If Not Util.IsBlank(ObjectName) Then
                objSettigns = ConfToken.ObjectsConfiguration.Item(ObjectName)
            End If

            If Util.IsBlank(ObjectName) = False Then
                ' For a collection, view rights are checked on an entity of its default child
                ' type, built without a where clause.
                If objSettigns.IsCollection Then
                    Dim ent As EntityObject = New EntityObject(objSettigns.DefaultChild, ConfToken)
                    If Not ent.CanViewCollection Then Throw New LocalizedException(StringTable.GetText355(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
                    objEntity = ent
                Else
                    Dim ent As EntityObject = New EntityObject(ObjectName, ObjectWhere, ConfToken)
                    If Not ent.CanView Then Throw New LocalizedException(StringTable.GetText355(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
                    objEntity = ent
                End If

                'set title
                Dim objTranslator As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator
                ' Only a page whose Descrip equals this marker text gets its title replaced by the
                ' translated entity description; other page titles are kept.
                If p.Descrip = StringTable.GetText356() Then
                    p.Descrip = objTranslator.Translate(objEntity.Description.ToString, OBRIVIA.Localization.eTranslation_Areas.Runtime)
                End If
            End If

            'check access
            If ConfToken.UserSecurity.CanViewPage(PageName) = False Then Throw New LocalizedException(StringTable.GetText354(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())

            ' With objSettigns Nothing, only the tab rule applies and no module is dropped for
            ' object rights.
            FilterModulesByTabAndRights(p.Modules, objSettigns, ObjectWhere, StringTable.GetText002())

            ' Three cases. An existing single record (where given) logs the view and runs the SQL
            ' switches and defaults against that record. A single object with no where is treated
            ' as new, so switches run without an entity and the new-record hiding applies. A
            ' collection or no object gets only the switch check without an entity.
            If Not objSettigns Is Nothing AndAlso objSettigns.IsCollection = False Then
                If Not Util.IsBlank(ObjectWhere) Then
                    Dim ent As EntityObject = New EntityObject(ObjectName, ObjectWhere, ConfToken)
                    ent.LogView()
                    RemoveDisabledModules(p.Modules, ent)
                    SetModuleObjectDefaults(p.Modules, ent)
                Else
                    ' Without an entity, any module that has an SQLEnabled query but no
                    ' ConnStringID makes RemoveDisabledModules throw.
                    RemoveDisabledModules(p.Modules, Nothing)
                    HideModulesNotShownWhenNew(p)
                End If
            Else
                RemoveDisabledModules(p.Modules, Nothing)
            End If


            'replace tokens in title
            If AppSettings.Contains(StringTable.GetText357()) Then
                Dim winDesc As String = AppSettings.Item(StringTable.GetText357()).Value
                If Util.IsBlank(winDesc) = False Then
                    If winDesc.Contains(StringTable.GetText358()) OrElse winDesc.Contains(StringTable.GetText359()) OrElse winDesc.Contains(StringTable.GetText360()) Then
                        Dim valuesTitle() As KeyValuePairs = {New KeyValuePairs(StringTable.GetText358(), StringTable.GetText002()),
                                                               New KeyValuePairs(StringTable.GetText360(), p.Descrip),
                                                               New KeyValuePairs(StringTable.GetText359(), AppSettings.Item(StringTable.GetText359()).Value)}
                        p.PageWindowDescrip = ParseStringByValues(AppSettings.Item(StringTable.GetText357()).Value, valuesTitle)
                    Else
                        p.PageWindowDescrip = winDesc
                    End If
                End If
            End If
            ' Also covers a title setting that is absent or blank; this fallback reads the setting
            ' directly, so that setting must exist.
            If Util.IsBlank(p.PageWindowDescrip) Then

                p.PageWindowDescrip = AppSettings.Item(StringTable.GetText359()).Value
            End If
            'add object script
            If GlobalData.Count > 0 Then
                Dim sbScript As New StringBuilder
                For Each o As String In GlobalData.Values
                    sbScript.AppendLine(o)
                Next
                If Util.IsBlank(p.Script) Then
                    p.Script = sbScript.ToString
                Else
                    p.Script = sbScript.ToString & StringTable.GetText093() & p.Script
                End If
            End If

            returnPage = p
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

        GetPageByName = returnPage
    End Function

    ''' <summary>
    ''' Finds the page of type StrType for an object and record, checks the right that this page
    ''' type needs, and prepares its modules and titles the same way GetPageByName does. StrType is
    ''' parsed case-insensitively into ePageType, so it must name a member of that enum.
    ''' </summary>
    Public Shared Function GetPageByObject(ByVal StrType As String, ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal IsClone As Boolean) As OBRIVIA.Environment.Page
        Dim returnPage As OBRIVIA.Environment.Page = Nothing
        Dim objEntity As IEntity
        Dim IsNew As Boolean = False
        Dim ParentName As String
        Dim ObjectParent As String
        Dim objSettigns As OBRIVIA.Objects.Settings.ObjectSettings

        Try
            ' ObjectParent is the object name used to look up the page; it may be moved to a
            ' collection's default child below.
            ObjectParent = ObjectName
            objSettigns = ConfToken.ObjectsConfiguration.Item(ObjectName)
            ' For a collection requested with either of these two page types, everything after
            ' this works on the default child. For example, collection C with DefaultChild D
            ' becomes ObjectName = ObjectParent = D, and its settings are reloaded.
            If objSettigns.IsCollection Then
                If StrType.ToLower = StringTable.GetText368() OrElse StrType.ToLower = StringTable.GetText017() Then
                    ObjectName = objSettigns.DefaultChild
                    ObjectParent = ObjectName
                    objSettigns = ConfToken.ObjectsConfiguration.Item(ObjectName)
                End If
            End If

            If ObjectWhere Is Nothing Then ObjectWhere = StringTable.GetText002()
            ' The configuration is read again by name because ObjectName may have just been
            ' switched to the default child.
            If Not Util.IsBlank(ObjectName) AndAlso ConfToken.ObjectsConfiguration.Item(ObjectName).IsCollection Then
                Dim objCollection As New EntityCollection(ObjectName, ObjectWhere, ConfToken)
                ' Collection view rights are checked only for these two page types; a collection
                ' requested with another type passes this point without a check.
                If StrType.ToLower = StringTable.GetText227() OrElse StrType.ToLower = StringTable.GetText369() Then
                    'check access
                    If Not ConfToken.UserSecurity.CanViewCollection(objCollection.ChildConfiguration.ObjectName) Then Throw New LocalizedException(StringTable.GetText370(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
                End If
                objEntity = objCollection
            Else
                Dim objObject As New EntityObject(ObjectName, ObjectWhere, ConfToken)
                IsNew = objObject.IsNew

                'check access
                If StrType.ToLower = StringTable.GetText017() AndAlso (objObject.IsNew Or IsClone) Then If Not objObject.CanInsert Then Throw New LocalizedException(StringTable.GetText371(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
                If StrType.ToLower = StringTable.GetText017() AndAlso IsClone = False AndAlso Not objObject.IsNew AndAlso Not objObject.CanUpdate AndAlso Not ConfToken.UserSecurity.IsAdministrator Then Throw New LocalizedException(StringTable.GetText372(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
                ' The other page types check view rights on the record, or view-collection rights
                ' for the two collection-style types.
                If StrType.ToLower = StringTable.GetText368() AndAlso Not objObject.CanView Then Throw New LocalizedException(StringTable.GetText355(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
                If StrType.ToLower = StringTable.GetText227() AndAlso Not objObject.CanViewCollection Then Throw New LocalizedException(StringTable.GetText370(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
                If StrType.ToLower = StringTable.GetText369() AndAlso Not objObject.CanViewCollection Then Throw New LocalizedException(StringTable.GetText370(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())

                ' A view is logged only for a record that already exists.
                If Not IsNew Then objObject.LogView()
                objEntity = objObject
            End If

            ParentName = StringTable.GetText002()

            ' For a collection the page is searched as its default child under the collection
            ' name. For example, collection C with default child D searches object D with parent
            ' C. A single object uses the parent name from its settings.
            If objSettigns.IsCollection Then
                ParentName = ObjectParent
                ObjectParent = objSettigns.DefaultChild
            Else
                ParentName = objSettigns.ParentName
            End If

            ' FindPage also gets the active interface name and the security object, so the page
            ' found can differ per interface.
            Dim p As OBRIVIA.Environment.Page = ConfToken.EnvironmentSettings.FindPage(StringEnum.Parse(GetType(ePageType), StrType, True), ObjectParent, ParentName, ConfToken.UserSecurity.Profile.ActiveInterface.InterfaceName, ConfToken.UserSecurity)
            ' A page that cannot be found is reported with the same warning text as a page the
            ' user may not view.
            If p Is Nothing Then Throw New LocalizedException(StringTable.GetText354(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())

            FilterModulesByTabAndRights(p.Modules, objEntity.Configuration, ObjectWhere, StringTable.GetText002())
            RemoveDisabledModules(p.Modules, objEntity)

            ' SetModuleObjectDefaults returns at once for a collection entity, so only single
            ' records hand defaults to modules.
            SetModuleObjectDefaults(p.Modules, objEntity)

            ' A clone is shown like a new record: modules not marked ShowWhenNew start hidden.
            If IsNew OrElse IsClone Then
                HideModulesNotShownWhenNew(p)
            End If
            For Each m As PageModule In p.Modules.Values
                ' Modules whose IconName equals this marker take their icon class and image from
                ' the object settings.
                If m.IconName = StringTable.GetText373() Then
                    m.IconClass = objSettigns.IconClass
                    m.IconImage = objSettigns.ImagePath
                End If
            Next

            'set title
            Dim objTranslator As OBRIVIA.Localization.Translator = New OBRIVIA.Localization.Translator
            If p.Descrip = StringTable.GetText356() Then
                p.Descrip = objTranslator.Translate(objEntity.Description.ToString, OBRIVIA.Localization.eTranslation_Areas.Runtime)
            End If
            ' Icon class and object name are filled from settings only where the page left them
            ' blank.
            If Util.IsBlank(p.IconCssClass) Then
                p.IconCssClass = objSettigns.IconClass
            End If
            If Util.IsBlank(p.ObjectName) Then
                p.ObjectName = objSettigns.ObjectName
            End If


            'replace tokens in title
            If AppSettings.Contains(StringTable.GetText357()) Then
                Dim winDesc As String = AppSettings.Item(StringTable.GetText357()).Value
                If Util.IsBlank(winDesc) = False Then
                    If winDesc.Contains(StringTable.GetText358()) OrElse winDesc.Contains(StringTable.GetText359()) OrElse winDesc.Contains(StringTable.GetText360()) Then
                        ' Unlike GetPageByName, the first token here gets the translated entity
                        ' description.
                        Dim valuesTitle() As KeyValuePairs = {New KeyValuePairs(StringTable.GetText358(), objTranslator.Translate(objEntity.Description.ToString, OBRIVIA.Localization.eTranslation_Areas.Runtime)),
                                                              New KeyValuePairs(StringTable.GetText360(), p.Descrip),
                                                              New KeyValuePairs(StringTable.GetText359(), AppSettings.Item(StringTable.GetText359()).Value)}
                        p.PageWindowDescrip = ParseStringByValues(AppSettings.Item(StringTable.GetText357()).Value, valuesTitle)
                    Else
                        p.PageWindowDescrip = winDesc
                    End If
                End If
            End If
            If Util.IsBlank(p.PageWindowDescrip) Then
                p.PageWindowDescrip = AppSettings.Item(StringTable.GetText359()).Value
            End If
            'add object script
            If GlobalData.Count > 0 Then
                Dim sbScript As New StringBuilder
                For Each o As String In GlobalData.Values
                    sbScript.AppendLine(o)
                Next
                If Util.IsBlank(p.Script) Then
                    p.Script = sbScript.ToString
                Else
                    p.Script = sbScript.ToString & StringTable.GetText093() & p.Script
                End If
            End If

            returnPage = p
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

        GetPageByObject = returnPage
    End Function

    'get defaults we have to merge in the page modules marked as defaults
    Public Shared Function GetPageObjectDefaults(ByVal StrType As String, ByVal ObjectName As String, ByVal ObjectWhere As String) As OBRIVIA.Environment.Page
        ' The unused page is thrown away; callers use this only for the ObjectDefaults set on the
        ' modules.
        Dim returnPage As OBRIVIA.Environment.Page = Nothing

        Try
            Dim objObject As New EntityObject(ObjectName, ObjectWhere, ConfToken)

            ' As in GetPageByObject, the record must be one the user may view. Modules are only given
            ' their ObjectDefaults from the record's relations.
            If Not objObject.CanView Then Throw New LocalizedException(StringTable.GetText355(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
            ' No tab, rights or SQL-switch filtering is done here, so every module of the page
            ' found is returned, each with its defaults set.
            Dim p As OBRIVIA.Environment.Page = ConfToken.EnvironmentSettings.FindPage(StringEnum.Parse(GetType(ePageType), StrType, True), ObjectName, objObject.ParentName, ConfToken.UserSecurity.Profile.ActiveInterface.InterfaceName, ConfToken.UserSecurity)
            If p Is Nothing Then Throw New LocalizedException(StringTable.GetText354(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
            SetModuleObjectDefaults(p.Modules, objObject)
            returnPage = p
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

        GetPageObjectDefaults = returnPage
    End Function

    ''' <summary>
    ''' Runs each module's SQLEnabled query and removes the module when the result equals
    ''' StringTable.LookupString375. A blank result, or any other result, keeps it.
    ''' </summary>
    Private Shared Sub RemoveDisabledModules(ByVal modules As PageModules, ByVal entity As IEntity)
        Dim index As Integer
        Dim pm As PageModule
        Dim dm As DataManager
        Dim result As Object
        Dim r As Regex
        If modules IsNot Nothing Then
            index = 0
            ' The index moves on only when nothing was removed, because a removal shifts the next
            ' module into the current position; modules.Count is read again on each pass.
            While index < modules.Count
                pm = modules.Values.ElementAt(index)
                ' The query runs on the module's own connection when it names one, otherwise on
                ' the entity's DataManager. With neither, the method throws.
                If Not Util.IsBlank(pm.SQLEnabled) Then
                    If Not Util.IsBlank(pm.ConnStringID) Then
                        dm = New DataManager(pm.ConnStringID, False, Nothing)
                    ElseIf entity IsNot Nothing Then
                        dm = entity.Datamanager
                    Else
                        Throw New LocalizedException(StringTable.GetText374(), LocalizedException.SeverityTypes.Error, Nothing)
                    End If
                    ' With no entity, user default variables are filled in first, and every
                    ' remaining match of the placeholder pattern is replaced by
                    ' StringTable.GetText187, so no unresolved placeholder reaches the query.
                    If entity Is Nothing Then
                        If pm.SQLEnabled.Contains(StringTable.GetText016()) Then
                            pm.SQLEnabled = ConfToken.UserSecurity.ParseDefaultVars(pm.SQLEnabled)
                        End If
                        r = New Regex(StringTable.GetText185())
                        For Each m As Match In r.Matches(pm.SQLEnabled)
                            ' SQLEnabled is overwritten on the module object itself, so the parsed
                            ' query stays on that module after this call.
                            pm.SQLEnabled = Util.FormatedReplace(pm.SQLEnabled, m.Value, StringTable.GetText187(), Nothing)
                        Next
                    ElseIf pm.SQLEnabled.Contains(StringTable.GetText016()) Then
                        ' With an entity, its ParseString fills the placeholders from the record.
                        pm.SQLEnabled = entity.ParseString(pm.SQLEnabled, True)
                    End If
                    result = dm.GetValue(pm.SQLEnabled, Nothing)
                    If Not Util.IsBlank(result) AndAlso result.ToString = StringTable.LookupString375() Then
                        modules.Remove(pm.ModuleName)
                    Else
                        index += 1
                    End If
                Else
                    index += 1
                End If
            End While
        End If
    End Sub

    'custom modules and system tabs
    Public Shared Function GetPageTabModules(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String) As PageModules
        ' Loads the modules of one tab module and applies the same pipeline as the page builders.
        ' Object rights and entity-based switches apply only when both an object and a where are
        ' given.
        Dim returnModules As PageModules = Nothing

        Try
            Dim pr As PageModules = OBRIVIA.Environment.Pages.LoadPageTabModules(ConfToken.ConfConnString, ConfToken.ConfDBType, ModuleName, ConfToken.UserSecurity)

            Dim IsNew As Boolean = False

            If Not Util.IsBlank(ObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
                FilterModulesByTabAndRights(pr, ConfToken.ObjectsConfiguration.Item(ObjectName), ObjectWhere, ModuleName)
                Dim objEntity As IEntity = Nothing

                ' A collection gets an EntityCollection, which SetModuleObjectDefaults skips, and
                ' is never treated as new.
                If ConfToken.ObjectsConfiguration.Item(ObjectName).IsCollection Then
                    objEntity = New EntityCollection(ObjectName, ObjectWhere, ConfToken)
                Else
                    objEntity = New EntityObject(ObjectName, ObjectWhere, ConfToken)
                    IsNew = CType(objEntity, EntityObject).IsNew
                End If

                RemoveDisabledModules(pr, objEntity)
                SetModuleObjectDefaults(pr, objEntity)

                If IsNew Then
                    HideModulesNotShownWhenNew(pr)
                Else
                    SetModuleObjectDefaults(pr, objEntity)
                End If
            ElseIf Not Util.IsBlank(ObjectName) Then
                ' An object with no record is treated as new unless it is a collection, and its
                ' SQL switches run without an entity.
                If ConfToken.ObjectsConfiguration.Item(ObjectName).IsCollection = False Then
                    HideModulesNotShownWhenNew(pr)
                End If
                RemoveDisabledModules(pr, Nothing)
            Else
                RemoveDisabledModules(pr, Nothing)
            End If

            returnModules = pr

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

        GetPageTabModules = returnModules
    End Function

    ''' <summary>
    ''' Removes modules that belong to a tab other than tabModuleName, and modules the user may not
    ''' see for this object and where.
    ''' </summary>
    Private Shared Sub FilterModulesByTabAndRights(ByVal modules As PageModules, ByVal settings As IObjectSettings, ByVal objectWhere As String, ByVal tabModuleName As String)
        Dim index As Integer
        Dim tabModules As ArrayList
        If modules IsNot Nothing Then
            index = 0
            tabModules = New ArrayList
            ' First pass: a module whose WebComponent, lower-cased, starts with
            ' StringTable.LookupString376 counts as a tab container, and its name is collected.
            For Each tabModule As PageModule In modules.Values
                If tabModule.WebComponent.ToLower.StartsWith(StringTable.LookupString376()) Then
                    tabModules.Add(tabModule.ModuleName)
                End If
            Next
            While index < modules.Count
                Dim pm As PageModule = modules.Values.ElementAt(index)
                ' Example: tab containers T1 and T2, and a module with TabName T2. Called with T1
                ' the module is removed; called with T2 it stays if rights allow. A module whose
                ' TabName is not a collected container name always passes this rule.
                If tabModuleName <> pm.TabName AndAlso tabModules.Contains(pm.TabName) Then
                    modules.Remove(pm.ModuleName)
                ElseIf settings IsNot Nothing AndAlso Not ConfToken.UserSecurity.CanViewObjectModule(settings, objectWhere, pm.ModuleName, Nothing) Then
                    modules.Remove(pm.ModuleName)
                Else
                    ' As in RemoveDisabledModules, the index advances only when the current module
                    ' was kept.
                    index += 1
                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Copies relation defaults from a single record into the modules that show a related object.
    ''' Entity must not be Nothing, because IsCollection is read before modules is checked.
    ''' </summary>
    Private Shared Sub SetModuleObjectDefaults(ByVal modules As PageModules, ByVal entity As IEntity)
        Try
            If entity.IsCollection Then
                Return
            End If
            If modules Is Nothing Then
                Return
            End If
            For Each pm As PageModule In modules.Values
                ' Module object names that are not configured objects are skipped.
                If Not Util.IsBlank(pm.ModuleObjectName) AndAlso ConfToken.ObjectsConfiguration.AllObjects().ContainsKey(pm.ModuleObjectName) Then
                    Dim relatedName As String = pm.ModuleObjectName
                    ' A collection object is looked up among the relations by its own name, a
                    ' single object by its ParentName. If the record has that relation, its
                    ' ParentDefaults become the module's ObjectDefaults.
                    If Not ConfToken.ObjectsConfiguration.Item(pm.ModuleObjectName).IsCollection Then
                        relatedName = ConfToken.ObjectsConfiguration.Item(pm.ModuleObjectName).ParentName
                    End If
                    If CType(entity, EntityObject).RelatedObjects().ContainsKey(relatedName) Then
                        pm.ObjectDefaults = CType(entity, EntityObject).RelatedObjects(relatedName).ParentDefaults
                    End If
                End If
            Next
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Marks modules without ShowWhenNew as InitHidden instead of removing them, so they stay in
    ''' the list and only start hidden; used for new records and clones.
    ''' </summary>
    Private Shared Sub HideModulesNotShownWhenNew(ByVal targetPage As OBRIVIA.Environment.Page)
        For index As Integer = 0 To targetPage.Modules.Count - 1
            If Not targetPage.Modules.Values.ElementAt(index).ShowWhenNew Then
                targetPage.Modules.Values.ElementAt(index).InitHidden = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rule as the Page overload, applied directly to a module collection loaded for a tab.
    ''' </summary>
    Private Shared Sub HideModulesNotShownWhenNew(ByVal modules As PageModules)
        For index As Integer = 0 To modules.Count - 1
            If Not modules.Values.ElementAt(index).ShowWhenNew Then
                modules.Values.ElementAt(index).InitHidden = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Records that UserId is viewing ModuleName on ObjectName/ObjectWhere and returns the users
    ''' currently viewing the same target, keyed by user name with full names as values. Entries
    ''' older than secondsToKeep are dropped, so a viewer must call again within 25 seconds to stay
    ''' listed. Example: an entry last seen at 10:00:00 is still kept at 10:00:25 and dropped at
    ''' 10:00:26. When the caller is new to the target, every listed viewer gets a push
    ''' notification.
    ''' </summary>
    Public Shared Function GetSetModuleViewers(ByVal UserId As String, ByVal ModuleName As String, ByVal ObjectName As String, ByVal ObjectWhere As String, Optional removeElement As Boolean = False) As BaseCollection
        Dim dm As DataManager = New DataManager(StringTable.GetText022(), False, Nothing)
        Dim secondsToKeep As Integer = 25

        Try
            Dim eventRaised = False
            Dim datetimeNow As DateTime = DateTime.Now
            ' Single quotes in UserId are doubled before it is formatted into the query text.
            Dim oUserName As Object = dm.GetValue(String.Format(StringTable.GetText361(), Replace(UserId, "'", "''")), Nothing)
            Dim oFullName As Object = dm.GetValue(String.Format(StringTable.GetText362(), Replace(UserId, "'", "''")), Nothing)
            Dim newModuleObserver As New moduleObserver With {
                    .userId = UserId,
                    .userName = oUserName.ToString(),
                    .fullName = oFullName.ToString(),
                    .moduleName = ModuleName,
                    .objectName = ObjectName,
                    .objectWhere = ObjectWhere,
                    .lastView = datetimeNow
                }


            ' This check runs before the lock and ignores lastView, so any leftover entry for this
            ' user and target, even an expired one, means no event is raised.
            If observersUsers.Any(Function(c) c.userId = UserId AndAlso c.moduleName = ModuleName AndAlso c.objectName = ObjectName AndAlso c.objectWhere = ObjectWhere) = False Then
                eventRaised = True
            End If


            ' The shared bag is rebuilt rather than edited: every entry is taken out and only the
            ' ones still wanted are copied into this new bag.
            Dim newObservers As New ConcurrentBag(Of moduleObserver)


            Dim o As moduleObserver = New moduleObserver
            Dim currentModuleViewers As New BaseCollection
            Dim alreadyIn As New ArrayList


            SyncLock observersLock
            While observersUsers.Count > 0
                If observersUsers.TryTake(o) AndAlso Not Util.IsBlank(o) Then
                    ' The caller's old entry for this target is never copied, because a fresh one
                    ' is added after the loop. Entries of other users or targets are copied only
                    ' while not expired.
                    If o.moduleName <> ModuleName OrElse o.objectName <> ObjectName OrElse o.objectWhere <> ObjectWhere OrElse o.userId <> UserId Then 'eval not this module
                        If o.lastView.AddSeconds(secondsToKeep) >= datetimeNow Then
                            newObservers.Add(o)
                        End If
                    End If

                    ' Unexpired entries for this target, the caller's old one included, make up
                    ' the viewer list; alreadyIn keeps each user name only once.
                    If o.moduleName = ModuleName AndAlso o.objectName = ObjectName AndAlso o.objectWhere = ObjectWhere Then
                        If o.lastView.AddSeconds(secondsToKeep) >= datetimeNow Then
                            If Not currentModuleViewers.ContainsKey(o.userName) AndAlso alreadyIn.Contains(o.userName) = False Then
                                'does not contain the username or the guid
                                currentModuleViewers.Add(o.userName, o.fullName)
                                alreadyIn.Add(o.userName)
                            End If
                        End If
                    End If
                End If
            End While

            ' The whole bag is replaced while observersLock is held; code that reads
            ' observersUsers outside the lock sees either the old bag or the new one.
            observersUsers = newObservers


            ' The fresh entry is added after the list was built, so on this call the caller
            ' appears in the result only through an unexpired old entry or through the eventRaised
            ' branch.
            observersUsers.Add(newModuleObserver)
            End SyncLock


            If eventRaised Then

                ' A newly arrived caller is put into the list so that the notification includes
                ' them.
                If currentModuleViewers.ContainsKey(oUserName) = False AndAlso alreadyIn.Contains(oUserName) = False Then
                    currentModuleViewers.Add(oUserName, oFullName)
                    alreadyIn.Add(oUserName)
                End If

                ' One push event per listed user name, each carrying the same viewer collection
                ' and target identifiers.
                For Each tosendTo As Object In alreadyIn
                    Dim notify As New Dictionary(Of String, Object)
                    notify.Add(StringTable.GetText363(), currentModuleViewers)
                    notify.Add(StringTable.GetText364(), ModuleName)
                    notify.Add(StringTable.GetText033(), ObjectName)
                    notify.Add(StringTable.GetText365(), ObjectWhere)

                    Dim msgEH As EventHelper = New EventHelper(EventHelper.eEventClass.Push, EventHelper.eEventType.Notify)
                    msgEH.sender = notify
                    msgEH.masterIdentity = StringTable.GetText366()

                    ObriVia.SignalR.Events.FireGenericUserEvent(msgEH, tosendTo)
                Next
            End If


            ' There is no Catch here, so unlike the other public methods, errors reach the caller
            ' without being wrapped; Finally always closes the connection.
            GetSetModuleViewers = currentModuleViewers
        Finally
            If Not dm Is Nothing Then dm.Close()
        End Try
    End Function

    ''' <summary>
    ''' One bag shared by every request in the process; GetSetModuleViewers replaces it on every
    ''' call.
    ''' </summary>
    Public Shared Property observersUsers As New ConcurrentBag(Of moduleObserver)
    ''' <summary>
    ''' Serialises the drain-and-rebuild of observersUsers.
    ''' </summary>
    Private Shared ReadOnly observersLock As New Object
    ''' <summary>
    ''' One viewing of a module on a record by a user; lastView is the time of that user's latest
    ''' GetSetModuleViewers call for this target.
    ''' </summary>
    Public Class moduleObserver
        Public Property userId As String
        Public Property userName As String
        Public Property fullName As String
        Public Property moduleName As String
        Public Property objectName As String
        Public Property objectWhere As String
        Public Property lastView As DateTime
    End Class


    ''' <summary>
    ''' Designer-only access; the page is returned as configured, with no module filtering or title
    ''' handling.
    ''' </summary>
    Public Shared Function GetModuleManagerModules(ByVal PageName As String) As OBRIVIA.Environment.Page
        Dim returnPage As OBRIVIA.Environment.Page = Nothing

        Try
            If Not ConfToken.UserSecurity.IsDesigner Then Throw New LocalizedException(StringTable.GetText367(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())

            'find page by name
            returnPage = ConfToken.EnvironmentSettings.GetPage(PageName)
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

        GetModuleManagerModules = returnPage
    End Function

    ''' <summary>
    ''' Returns the help page as EnvironmentSettings gives it; errors are wrapped like those of the
    ''' other page getters.
    ''' </summary>
    Public Shared Function GetHelpById(HelpId As String) As OBRIVIA.Environment.HelpPage
        Dim returnPage As OBRIVIA.Environment.HelpPage = Nothing

        Try
            Dim p As OBRIVIA.Environment.HelpPage = ConfToken.EnvironmentSettings.GetHelpPage(HelpId)
            returnPage = p
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try

        GetHelpById = returnPage
    End Function

    ''' <summary>
    ''' SavePageConfig turns an array of these into a DataTable with SQLUtilities.ArrayToDatatable
    ''' and passes it as a single stored procedure parameter.
    ''' </summary>
    <Serializable>
    Public Class ConfigModuleHelper
        Public Property ModuleName As String
        Public Property LayoutPositionId As String
        Public Property RelationWhere As String
        Public Property Order As Integer
        Public Property TabName As String
        Public Property TabOrder As Object
    End Class

    ''' <summary>
    ''' Designer-only: stores a page's layout and module placement through a stored procedure and
    ''' returns the page name read back from the argument collection.
    ''' </summary>
    Public Shared Function SavePageConfig(PageName As String, LayoutName As String, ObjectName As String, Modules As ConfigModuleHelper()) As String
        Dim pageName2 As String = Nothing
        Try
            If Not ConfToken.UserSecurity.IsDesigner Then Throw New LocalizedException(StringTable.LookupString377(), LocalizedException.SeverityTypes.Warning, StringTable.GetText122())
            Dim _StartTime As Date = Now
            Dim dm As New DataManager(ConfToken.ConfConnString, ConfToken.ConfDBType)
            ' Two marker values for no object are normalised first; a blank name is then stored as
            ' DBNull.
            If ObjectName = StringTable.GetText187() OrElse ObjectName = StringTable.LookupString378() Then
                ObjectName = StringTable.GetText002()
            End If
            ' A collection is stored under its default child, matching the way GetPageByObject
            ' looks pages up.
            If Not Util.IsBlank(ObjectName) AndAlso ConfToken.ObjectsConfiguration.Item(ObjectName).IsCollection Then
                ObjectName = ConfToken.ObjectsConfiguration.Item(ObjectName).DefaultChild
            End If
            Dim argColl As BaseCollection = New BaseCollection
            argColl.Add(StringTable.LookupString379(), PageName)
            argColl.Add(StringTable.GetText033(), IIf(Util.IsBlank(ObjectName), DBNull.Value, ObjectName))
            argColl.Add(StringTable.LookupString380(), LayoutName)
            ' When Modules is Nothing, the module table parameter is left out entirely instead of
            ' being sent empty.
            If Not Modules Is Nothing Then argColl.Add(StringTable.LookupString381(), SQLUtilities.ArrayToDatatable(Modules))

            If dm.ExecuteStored(StringTable.LookupString382(), argColl) Then

                Dim _EndTime As Date = Now
                ' Only a successful save is logged, together with its start and end times and the
                ' page name.
                ProcessManager.LogExternalAction(ConfToken, _StartTime, _EndTime, StringTable.LookupString383(), StringTable.LookupString384(), StringTable.LookupString385(), StringTable.LookupString386() & argColl.Item(StringTable.LookupString379()).ToString & StringTable.GetText081())
                ' The returned name is read back from argColl after the call, not taken from the
                ' PageName argument.
                pageName2 = argColl.Item(StringTable.LookupString379())
            Else
                ' A failed call rethrows the DataManager's last exception, which the Catch then
                ' wraps as a localized error.
                Throw dm.LastException
            End If
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
        Return pageName2
    End Function

    ''' <summary>
    ''' Needs the stored procedure to return at least two tables. The Url comes from the first row
    ''' of the first table and the AccessToken from the first row of the second; an empty table
    ''' leaves that field Nothing.
    ''' </summary>
    Public Shared Function GetExternalAuth(AppName As String) As ExternalAuth
        Try
            Dim ExternAuth As New ExternalAuth

            ExternAuth.ProjectName = AppSettings.Item(StringTable.GetText359()).Value

            Dim dm As DataManager = New DataManager(StringTable.GetText022(), False, Nothing)
            Dim ds As New DataSet
            Dim StoredProcedure As String

            StoredProcedure = StringTable.LookupString387()
            Dim parameters As New BaseCollection
            parameters.Add(StringTable.LookupString388(), StringTable.LookupString389())
            parameters.Add(StringTable.GetText341(), AppName)

            dm.ExecuteStoredResult(StoredProcedure, parameters, ds, StringTable.LookupString390())
            If ds.Tables(0).Rows.Count > 0 Then
                ExternAuth.Url = ds.Tables(0).Rows(0).Item(StringTable.LookupString391()).ToString
            End If
            If ds.Tables(1).Rows.Count > 0 Then
                ExternAuth.AccessToken = ds.Tables(1).Rows(0).Item(StringTable.LookupString392()).ToString
            End If
            Return ExternAuth


        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message includes AppName and the
            ' original message, with the original kept as the inner exception.
            Throw New Exception(StringTable.LookupString393() & AppName & StringTable.LookupString394() & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Replaces placeholders in str with the matching values, leaves unknown placeholders as they
    ''' are, and finally replaces every StringTable.GetText186 with StringTable.GetText187. A
    ''' Nothing str throws at Contains.
    ''' </summary>
    Public Shared Function ParseStringByValues(str As String, values() As KeyValuePairs) As String
        Dim ht As New BaseCollection
        If Not values Is Nothing Then
            For Each v As KeyValuePairs In values
                ht.Add(v.Key, v.Value)
            Next
        End If
        Dim r As Regex = New Regex(StringTable.GetText185())
        ' Matches are searched only when str contains StringTable.GetText016; otherwise only the
        ' final replacement is applied.
        If str.Contains(StringTable.GetText016()) Then
            For Each m As Match In r.Matches(str)
                ' A match is stripped of all leading and trailing braces before the lookup, so a
                ' match such as {{a}} looks up the key a. Replace then changes every occurrence of
                ' that match text.
                If ht.ContainsKey(m.Value.TrimStart("{"c).TrimEnd("}"c)) Then
                    str = str.Replace(m.Value, ht.Item(m.Value.TrimStart("{"c).TrimEnd("}"c)).ToString)
                End If
            Next
        End If
        Return str.Replace(StringTable.GetText186(), StringTable.GetText187())
    End Function

End Class
