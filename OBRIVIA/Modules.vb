Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Environment

    Partial Public Class EnvironmentSettings
        Public ReadOnly DefaultTemplates As New DefaultTemplates()

        ''' <summary>A module by name, with its toolbars; Nothing when there is none.</summary>
        Public Function GetModule(moduleName As String) As ModuleDefinition
            ' Only the first matching row is used, and the module name is passed as a parameter,
            ' not concatenated into the SQL.
            Using dm = NewDataManager()
                Dim rows = dm.DataTable("select * from [modules] where [modulename] = @ModuleName", New BaseCollection From {{"ModuleName", moduleName}})
                If rows Is Nothing OrElse rows.Rows.Count = 0 Then Return Nothing
                Dim row = rows.Rows(0)
                ' DBNull.ToString() returns an empty string, so text columns that are null come
                ' back as "" rather than Nothing.
                Dim text = Function(name As String) row(name).ToString()
                ' pagesize fills both PageSize and Pager.PageSize. The number and flag columns go
                ' through CInt and CBool, which throw on a null value. A toolbar is loaded only
                ' when its id is not empty, using the configuration connection and no user
                ' security.
                Return New ModuleDefinition With {
                    .ModuleName = text("modulename"), .ObjectName = text("objectname"), .ConnStringID = text("connstringid"), .TypeId = text("typeid"),
                    .SQLSentence = text("sqlsentence"), .ObjectFilter = text("objectfilter"), .TemplateId = text("templateid"), .PageSize = CInt(row("pagesize")),
                    .Title = text("title"), .Descrip = text("descrip"), .HTMLText = text("htmltext"), .Header = text("header"), .Footer = text("footer"),
                    .Empty = text("empty"), .CssText = text("csstext"), .ScriptText = text("scripttext"), .JsonOptions = text("jsonoptions"), .Path = text("path"),
                    .Searcher = CBool(row("searcher")), .ModuleViewers = CBool(row("moduleviewers")),
                    .Pager = New ModulePager With {.Visible = CBool(row("showpager")), .PageSize = CInt(row("pagesize"))},
                    .Toolbar = If(text("toolbarid") = "", Nothing, New ModuleToolbar(text("toolbarid"), ConfConnString, ConfDBType, Nothing)),
                    .GridBar = If(text("gridbarid") = "", Nothing, New ModuleToolbar(text("gridbarid"), ConfConnString, ConfDBType, Nothing))}
            End Using
        End Function
    End Class

    ''' <summary>A module: what it shows (object, query, template, HTML) and its toolbars.</summary>
    <Serializable()>
    Partial Public Class ModuleDefinition
        Public ModuleName As String
        Public ObjectName As String
        Public ConnStringID As String
        ''' <summary>
        ''' TypeId starts as "" so it holds a string even on a definition built without GetModule.
        ''' </summary>
        Public TypeId As String = ""
        Public SQLSentence As String
        Public ObjectFilter As String
        Public TemplateId As String
        Public PageSize As Integer
        Public Title As String
        Public Descrip As String
        Public HTMLText As String
        Public Header As String
        Public Footer As String
        Public Empty As String
        Public CssText As String
        Public ScriptText As String
        Public JsonOptions As String
        Public Path As String
        Public Searcher As Boolean
        Public ModuleViewers As Boolean
        Public Pager As ModulePager
        Public Toolbar As ModuleToolbar
        Public GridBar As ModuleToolbar

        ''' <summary>The filter that the module has on a page (the relation where of the page's module).</summary>
        Public Function GetPageFilter(pageName As String) As String
            ' The relation filter is read from the configuration connection, whichever connection
            ' the module itself uses.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                ' Convert.ToString turns Nothing or DBNull into an empty string, so a page with no
                ' filter for this module yields "".
                Return Convert.ToString(dm.GetValue("select [relationwhere] from [pagemodules] where [pagename] = @PageName and [modulename] = @ModuleName",
                                                    New BaseCollection From {{"PageName", pageName}, {"ModuleName", ModuleName}}))
            End Using
        End Function
    End Class

    ''' <summary>
    ''' GetModule fills PageSize here from the same column as ModuleDefinition.PageSize, so the two
    ''' start equal.
    ''' </summary>
    <Serializable()>
    Public Class ModulePager
        Public Visible As Boolean
        Public PageSize As Integer
    End Class

    <Serializable()>
    Public Class ModuleToolbarEntry
        Public Id As String
        Public Caption As String
        Public Icon As String
        Public Action As String
        Public Values As String

        ''' <summary>
        ''' MemberwiseClone keeps the runtime type, so a copied ToolBarButton is still a
        ''' ToolBarButton. The copy is shallow, and all its fields are strings.
        ''' </summary>
        Friend Function MemberwiseCopy() As Object
            Return MemberwiseClone()
        End Function
    End Class

    ''' <summary>A button of a toolbar; TypeId says what it does (ToolbarToken).</summary>
    <Serializable()>
    Public Class ToolBarButton
        Inherits ModuleToolbarEntry
        Public TypeId As String
    End Class

    ''' <summary>
    ''' These are values a button's TypeId can hold.
    ''' </summary>
    Public NotInheritable Class ToolbarToken
        Public Const Create As String = "create"
        Public Const Edit As String = "edit"
        Public Const Delete As String = "delete"
    End Class

    ''' <summary>The buttons of a toolbar by id, in their order (table moduletoolbars).</summary>
    <Serializable()>
    Public Class ModuleToolbar
        Inherits NamedCollection(Of ToolBarButton)
        Public ReadOnly ToolbarId As String

        Public Sub New(toolbarId As String)
            Me.ToolbarId = toolbarId
        End Sub

        ''' <summary>
        ''' Buttons are read in [ordering] order and added in that sequence, keyed by buttonid. A
        ''' null column becomes "" through ToString.
        ''' </summary>
        Public Sub New(toolbarId As String, connString As String, dbType As eDBType, userSecurity As UserSecurity)
            Me.New(toolbarId)
            Using dm As New DataManager(connString, dbType)
                For Each row As DataRow In dm.DataTable("select * from [moduletoolbars] where [toolbarid] = @ToolbarId order by [ordering]",
                                                        New BaseCollection From {{"ToolbarId", toolbarId}}).Rows
                    Dim button As New ToolBarButton With {
                        .Id = row("buttonid").ToString(), .TypeId = row("typeid").ToString(), .Caption = row("caption").ToString(),
                        .Icon = row("icon").ToString(), .Action = row("action").ToString(), .Values = row("actionvalues").ToString()}
                    Add(button.Id, button)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Removal goes by Id, so whichever entry the collection holds under that id is removed,
        ''' not necessarily this instance.
        ''' </summary>
        Public Overloads Sub Remove(button As ToolBarButton)
            MyBase.Remove(button.Id)
        End Sub

        ''' <summary>A copy of the button with that id, for the caller to fill; Nothing when there is none.</summary>
        Public Function GetButtonEntry(id As String) As ModuleToolbarEntry
            Dim button As ToolBarButton = Nothing
            ' A Nothing id returns Nothing before any lookup. The copy lets the caller change
            ' caption or values without altering the toolbar's own button.
            Return If(id IsNot Nothing AndAlso TryGetValue(id, button), DirectCast(button.MemberwiseCopy(), ModuleToolbarEntry), Nothing)
        End Function
    End Class

    ''' <summary>A toolbar that a template names in its text ({toolbar|id}).</summary>
    <Serializable()>
    Public Class TemplateToolbar
        Public ToolbarId As String
        Public Toolbar As ModuleToolbar
    End Class

    <Serializable()>
    Public Class TemplateToolbarCollection
        Inherits NamedCollection(Of TemplateToolbar)

        ''' <summary>
        ''' Looks up by key, which callers are expected to fill with the toolbar id.
        ''' </summary>
        Public Function Contains(toolbarId As String) As Boolean
            Return ContainsKey(toolbarId)
        End Function
    End Class
End Namespace
