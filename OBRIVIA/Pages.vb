Imports OBRIVIA.Data
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Environment

    ''' <summary>
    ''' The pages table's pagetype column holds these names as text, because FindPage passes
    ''' pageType.ToString(). A Search page therefore matches the row whose pagetype is "Search", not
    ''' the number 3.
    ''' </summary>
    Public Enum ePageType
        List = 0
        View = 1
        Edit = 2
        Search = 3
    End Enum

    ''' <summary>
    ''' One row of pagemodules. It says where a module sits, either at a layout position in Order or
    ''' on a tab in TabOrder, and how that module is shown.
    ''' </summary>
    <Serializable()>
    Public Class PageModule
        Public Property ModuleName As String
        Public Property LayoutPositionId As String
        Public Property Order As Integer
        Public Property TabName As String
        Public Property TabOrder As Integer
        Public Property WebComponent As String
        Public Property SQLEnabled As String
        Public Property ConnStringID As String
        Public Property ModuleObjectName As String
        Public Property RelationWhere As String
        Public Property ShowWhenNew As Boolean
        Public Property InitHidden As Boolean
        Public Property IconName As String
        Public Property IconClass As String
        Public Property IconImage As String
        Public Property ObjectDefaults As BaseCollection
    End Class

    ''' <summary>The modules of a page (or of a tab) by name, in their order.</summary>
    <Serializable()>
    Public Class PageModules
        Inherits NamedCollection(Of PageModule)

        ''' <summary>
        ''' The where text goes into the query exactly as written, so callers pass a fixed condition
        ''' with @-parameters and put the values in args, as LoadPageTabModules and ReadPage do.
        ''' Each row is keyed by its modulename.
        ''' </summary>
        Friend Shared Function Read(dm As DataManager, where As String, args As BaseCollection) As PageModules
            Dim result As New PageModules()
            ' Rows come sorted by taborder first, then ordering. For example, a row with taborder
            ' 0 and ordering 5 comes before a row with taborder 1 and ordering 2.
            For Each row As DataRow In dm.DataTable("select * from [pagemodules] where " & where & " order by [taborder], [ordering]", args).Rows
                ' The ordering, taborder and showwhennew columns must not be null, because CInt
                ' and CBool of DBNull throw. The text columns read a null as a blank through
                ' ToString.
                result(row("modulename").ToString()) = New PageModule With {
                    .ModuleName = row("modulename").ToString(), .LayoutPositionId = row("layoutpositionid").ToString(),
                    .Order = CInt(row("ordering")), .TabName = row("tabname").ToString(), .TabOrder = CInt(row("taborder")),
                    .WebComponent = row("webcomponent").ToString(), .SQLEnabled = row("sqlenabled").ToString(),
                    .ConnStringID = row("connstringid").ToString(), .ModuleObjectName = row("moduleobjectname").ToString(),
                    .RelationWhere = row("relationwhere").ToString(), .ShowWhenNew = CBool(row("showwhennew")),
                    .IconName = row("iconname").ToString(), .IconClass = row("iconclass").ToString()}
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' One row of pages together with the modules that PageModules.Read finds under its pagename.
    ''' </summary>
    <Serializable()>
    Public Class Page
        Public Property PageName As String
        Public Property PageType As String
        Public Property ObjectName As String
        Public Property Descrip As String
        Public Property PageWindowDescrip As String
        Public Property IconCssClass As String
        Public Property Script As String
        Public Property LayoutName As String
        Public Property Modules As PageModules
    End Class

    Public NotInheritable Class Pages
        ''' <summary>The modules that sit on a tab module.</summary>
        Public Shared Function LoadPageTabModules(connString As String, dbType As eDBType, moduleName As String, userSecurity As UserSecurity) As PageModules
            Using dm As New DataManager(connString, dbType)
                ' The tab module's name is matched against the tabname column, so the modules that
                ' sit on that tab come back in taborder, ordering order. The connection is
                ' disposed only after the collection is built.
                Return PageModules.Read(dm, "[tabname] = @TabName", New BaseCollection From {{"TabName", moduleName}})
            End Using
        End Function
    End Class

    <Serializable()>
    Public Class HelpPage
        Public Property HelpId As String
        Public Property Title As String
        Public Property Content As String
    End Class

    <Serializable()>
    Public Class AppSetting
        Public Property Key As String
        Public Property Value As String
    End Class

    ''' <summary>The application's settings (table appsettings); a setting that is not there reads as blank.</summary>
    Public NotInheritable Class AppSettings
        ''' <summary>
        ''' Each lookup opens its own connection to the configuration database. Checking with
        ''' Contains and then reading with Item therefore runs the query twice.
        ''' </summary>
        Private Shared Function Read(key As String) As Object
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Return dm.GetValue("select [value] from [appsettings] where [settingkey] = @SettingKey", New BaseCollection From {{"SettingKey", key}})
            End Using
        End Function

        ''' <summary>
        ''' Only a result of Nothing counts as absent here. A row whose value is null still counts
        ''' as present, whereas Item gives Nothing as the Value in both cases.
        ''' </summary>
        Public Shared Function Contains(key As String) As Boolean
            Return Read(key) IsNot Nothing
        End Function

        ''' <summary>
        ''' This property never returns Nothing itself: it always returns a new AppSetting with Key
        ''' set. Value is Nothing when there is no row or the value is null, and the value's text
        ''' otherwise.
        ''' </summary>
        Public Shared ReadOnly Property Item(key As String) As AppSetting
            Get
                Dim value = Read(key)
                Return New AppSetting With {.Key = key, .Value = If(value Is Nothing OrElse IsDBNull(value), Nothing, value.ToString())}
            End Get
        End Property
    End Class

    ''' <summary>Scripts that every page of the application carries (table globaldata).</summary>
    Public NotInheritable Class GlobalData
        ''' <summary>
        ''' Each call reads the whole globaldata table again. ToDictionary throws an
        ''' ArgumentException if two rows share the same name.
        ''' </summary>
        Private Shared Function Read() As Dictionary(Of String, String)
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Return dm.DataTable("select [name], [script] from [globaldata] order by [name]").Rows.Cast(Of DataRow)().
                    ToDictionary(Function(r) r("name").ToString(), Function(r) r("script").ToString())
            End Using
        End Function

        ''' <summary>
        ''' Count and Values each query the table separately, so reading one and then the other can
        ''' see different contents if globaldata changes in between.
        ''' </summary>
        Public Shared ReadOnly Property Count As Integer
            Get
                Return Read().Count
            End Get
        End Property

        Public Shared ReadOnly Property Values As IEnumerable(Of String)
            Get
                Return Read().Values
            End Get
        End Property
    End Class

    Partial Public Class EnvironmentSettings
        ''' <summary>
        ''' The page's modules are read through the same dm, so the connection must still be open
        ''' when this runs. GetPage and FindPage both call it inside their Using block.
        ''' </summary>
        Private Function ReadPage(dm As DataManager, row As DataRow) As Page
            Return New Page With {
                .PageName = row("pagename").ToString(), .PageType = row("pagetype").ToString(), .ObjectName = row("objectname").ToString(),
                .Descrip = row("descrip").ToString(), .IconCssClass = row("iconcssclass").ToString(), .Script = row("script").ToString(),
                .LayoutName = row("layoutname").ToString(),
                .Modules = PageModules.Read(dm, "[pagename] = @PageName", New BaseCollection From {{"PageName", row("pagename")}})}
        End Function

        ''' <summary>A page by name with all its modules; an error when there is none.</summary>
        Public Function GetPage(pageName As String) As Page
            ' The connection comes from this environment's NewDataManager. It is disposed only
            ' once the page and all its modules have been read.
            Using dm = NewDataManager()
                Dim rows = dm.DataTable("select * from [pages] where [pagename] = @PageName", New BaseCollection From {{"PageName", pageName}})
                ' A Nothing result and an empty result both raise the same error naming the page.
                ' If several rows share the name, only the first is used.
                If rows Is Nothing OrElse rows.Rows.Count = 0 Then Throw New Exceptions.LocalizedException("Unknown page " & pageName & ".")
                Return ReadPage(dm, rows.Rows(0))
            End Using
        End Function

        ''' <summary>The page of that type for an object, the one for its parent and interface before a general
        ''' one, among those the user may view; Nothing when there is none.</summary>
        Public Function FindPage(pageType As ePageType, objectName As String, parentName As String, interfaceName As String, userSecurity As UserSecurity) As Page
            Using dm = NewDataManager()
                ' A null parent or interface name becomes a blank, so it matches only general
                ' rows. Sorting descending puts the specific rows, whose name is not blank, ahead
                ' of blank ones. For example, with parent Customer, the row (Customer, '') is
                ' tried before ('', '').
                Dim rows = dm.DataTable("select * from [pages] where [pagetype] = @PageType and [objectname] = @ObjectName " &
                                        "and ([parentname] = '' or [parentname] = @ParentName) and ([interfacename] = '' or [interfacename] = @InterfaceName) " &
                                        "order by [parentname] desc, [interfacename] desc",
                                        New BaseCollection From {{"PageType", pageType.ToString()}, {"ObjectName", objectName},
                                                                 {"ParentName", If(parentName, String.Empty)}, {"InterfaceName", If(interfaceName, String.Empty)}})
                ' The first row in that order that the user may view wins, so a page the user may
                ' not see falls back to a more general one. The method returns Nothing when no
                ' rows match or none can be viewed.
                For Each row As DataRow In rows.Rows
                    If userSecurity.CanViewPage(row("pagename").ToString()) Then Return ReadPage(dm, row)
                Next
                Return Nothing
            End Using
        End Function

        ''' <summary>
        ''' Unlike GetPage, an unknown help id gives Nothing rather than an error. HelpId on the
        ''' result is the argument passed in, not the column value.
        ''' </summary>
        Public Function GetHelpPage(helpId As String) As HelpPage
            Using dm = NewDataManager()
                Dim rows = dm.DataTable("select * from [helppages] where [helpid] = @HelpId", New BaseCollection From {{"HelpId", helpId}})
                If rows Is Nothing OrElse rows.Rows.Count = 0 Then Return Nothing
                Return New HelpPage With {.HelpId = helpId, .Title = rows.Rows(0)("title").ToString(), .Content = rows.Rows(0)("content").ToString()}
            End Using
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Localization
    ''' <summary>
    ''' These are the area names that Translate matches against the area column. t_userinterface and
    ''' UI are the same value, 2.
    ''' </summary>
    Public Enum eTranslation_Areas
        Runtime = 0
        Design = 1
        UI = 2
        t_userinterface = 2
        Title = 3
        Presets = 4
        ObjectField = 5
        Reports = 6
        ObjectDefinition = 7
        Modules = 8
        ObjectConfiguration = 9
        CannedResponses = 10
    End Enum

    ''' <summary>Translates texts into the signed-in user's language (table translations); an untranslated text stays.</summary>
    Partial Public Class Translator
        ''' <summary>
        ''' The query joins translations to users on their language column, so the result is the
        ''' text in the language that the user row holds. The area is compared by its enum name.
        ''' </summary>
        Public Function Translate(text As String, area As eTranslation_Areas) As String
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim result = dm.GetValue("select t.[translation] from [translations] t join [users] u on u.[language] = t.[language] " &
                                         "where u.[userid] = @UserId and t.[area] = @Area and t.[textkey] = @TextKey",
                                         New BaseCollection From {{"Area", area.ToString()}, {"TextKey", text}})
                ' When there is no row or the translation is null, the text comes back unchanged,
                ' so the caller always gets something to show.
                Return If(result Is Nothing OrElse IsDBNull(result), text, result.ToString())
            End Using
        End Function

        ''' <summary>Marks a text to be translated when it is shown (a default value, say).</summary>
        Public Const MarkerPrefix As String = "lang:"

        ''' <summary>A marked text translated (in the UI area); any other text as it is.</summary>
        Public Function TranslateMarker(text As String) As String
            ' Nothing and unmarked text pass through untouched. StartsWith is case-sensitive here,
            ' so "lang:Save" is translated while "Lang:Save" is returned as written.
            If text Is Nothing OrElse Not text.StartsWith(MarkerPrefix) Then Return text
            ' The prefix is removed before the lookup, so "lang:Save" looks up "Save" in the UI
            ' area, and an untranslated "Save" is returned without the marker.
            Return Translate(text.Substring(MarkerPrefix.Length), eTranslation_Areas.UI)
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Processing
    Partial Public Class ProcessManager
        ''' <summary>Writes an action done outside the processes to the action log.</summary>
        Public Shared Sub LogExternalAction(token As Configuration.Tokens.ConfToken, startTime As Date, endTime As Date, environment As String, objectName As String, action As String, description As String)
            ' Each call writes exactly one actionlog row through its own connection to the
            ' configuration database. startTime and endTime are stored as the caller passes them.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                dm.Execute("insert into [actionlog] ([userid], [starttime], [endtime], [environment], [objectname], [action], [description]) " &
                           "values (@UserId, @StartTime, @EndTime, @Environment, @ObjectName, @Action, @Description)",
                           New BaseCollection From {{"StartTime", startTime}, {"EndTime", endTime}, {"Environment", environment},
                                                    {"ObjectName", objectName}, {"Action", action}, {"Description", description}})
            End Using
        End Sub
    End Class
End Namespace
