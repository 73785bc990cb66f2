Imports System.IO
Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Web
Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports App.Strings
''' <summary>
'''    This module contains methods to generate pages that represent an OrgChart
''' </summary>
Public Class OrgChart

    <Serializable()> _
    Public Class OrgChartHelper

        ''' <summary>
        '''  Configuration options for OrgChart plugin
        ''' </summary>
        Public Options As String

        ''' <summary>
        '''  Buttons to be shown at page top
        ''' </summary>
        Public Buttons As ModuleToolbar

        ''' <summary>
        '''  Contains properties to be processed by HTMLTemplate object
        ''' </summary>
        Public Template As Objects.Settings.Template
    End Class


    ''' <summary>
    '''  Renders an orgchart based on the information in the database and retrieve it as an OrgChartHelper instance which contains the html and buttons
    ''' </summary>
    ''' <param name="ObjectName">Object name</param>
    ''' <param name="ObjectWhere">Where clause</param>
    ''' <param name="ModuleName">Module name </param>
    ''' <param name="PageName">Module page to generate. If empty, default page will be used</param>
    Public Shared Function GetNodes(ByVal ObjectName As String, ByVal ObjectWhere As String, _
                                   ByVal ModuleName As String, ByVal PageName As String) As OrgChartHelper
        ' Every step, including the validation throws below, sits inside this Try, so any failure
        ' is passed to LocalizedException.ThrowLocalizedException with Error severity instead of
        ' leaving the function raw.
        Try
            Dim tmpObjectName As String = ObjectName
            ' When the named object is configured as a collection, the module and data are
            ' resolved against its DefaultChild instead. A blank name skips the configuration
            ' lookup, so ObjectsConfiguration is only indexed with a non-blank name.
            If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                tmpObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
            End If
            ' The resolved name is used here, so for a collection the child's module definition is
            ' loaded. PageName is passed through unchanged and may be blank.
            Dim modInfo As ModuleDefinition = Utils.GetModuleInfo(tmpObjectName, ObjectWhere, ModuleName, PageName, Nothing)
            Dim ObjectData As EntityObject
            Dim result As New OrgChartHelper

            'Prepare information for HTMLTemplate
            result.Options = modInfo.JsonOptions

            ' The module toolbar is returned as it is, whereas Rss and SQLFeed pass it through the
            ' entity's GetToolBar when an object is present.
            result.Buttons = modInfo.Toolbar
            ' Both checks run before any template or database work, so a module missing its SQL or
            ' its connection ID fails early with a localized message. GetBaseData repeats the SQL
            ' check for its own sake.
            If Util.IsBlank(modInfo.SQLSentence) Then
                Throw New LocalizedException(StringTable.LookupString644(), LocalizedException.SeverityTypes.Error, Nothing)
            End If
            If Util.IsBlank(modInfo.ConnStringID) Then
                Throw New LocalizedException(StringTable.LookupString596(), LocalizedException.SeverityTypes.Error, Nothing)
            End If

            ' Creates object template to render the orgchart
            Dim templDef As New Objects.Settings.Template
            ' The template takes its body, header, footer, empty text, script and CSS straight
            ' from the module definition. Only TemplateType is fixed, from a StringTable entry.
            templDef.Body = modInfo.HTMLText
            templDef.TemplateType = StringTable.LookupString645()
            templDef.Header = modInfo.Header
            templDef.Footer = modInfo.Footer
            templDef.Empty = modInfo.Empty
            templDef.ScriptText = modInfo.ScriptText
            templDef.CSSText = modInfo.CssText
            ' An EntityObject is built only when both the resolved name and the where clause are
            ' non-blank. GetBaseData then uses it to substitute the object's values into the SQL
            ' and the filter. Otherwise Nothing is passed, and the SQL and filter are used
            ' literally.
            If Not Util.IsBlank(tmpObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
                ObjectData = New EntityObject(tmpObjectName, ObjectWhere, GlobalVars.ConfToken)
                ' The query rows are turned into a list by DataTableToList so the template can
                ' iterate them.
                templDef.TableData = SQLUtilities.DataTableToList(GetBaseData(ObjectData, modInfo), GlobalVars.ConfToken)
            Else
                templDef.TableData = SQLUtilities.DataTableToList(GetBaseData(Nothing, modInfo), GlobalVars.ConfToken)
            End If

            result.Template = templDef
            Return result
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function


    ''' <summary>
    '''   Retrieves the data needed to build the OrgChart
    ''' </summary>
    ''' <param name="obj">Object instance</param>
    ''' <param name="modDef">Info of the module containing the orgchart</param>
    ''' <returns>Data resulting from the module SQL sentence</returns>
    Private Shared Function GetBaseData(ByVal obj As EntityObject, _
                                        ByVal modDef As ModuleDefinition) As DataTable

        'Getting directives
        If Util.IsBlank(modDef.SQLSentence) Then
            ' A blank SQL sentence is rejected before any connection is opened.
            Throw New LocalizedException(StringTable.LookupString646(), LocalizedException.SeverityTypes.Error, Nothing)
        End If
        Dim sql As String = modDef.SQLSentence
        ' objFilter starts from a fixed StringTable value and is replaced only when the module
        ' defines ObjectFilter. The IsBlank test further down decides whether anything is appended
        ' to the SQL.
        Dim objFilter As String = StringTable.GetText002()
        Dim retDt As DataTable
        ' dm is declared outside the Try and starts as Nothing, so the Finally block can tell
        ' whether a connection was ever created before closing it.
        Dim dm As DataManager = Nothing
        Try
            'Replacing objects parameters
            If Not obj Is Nothing Then
                ' Object parameters in the SQL text are replaced with this entity's values. This
                ' happens before the filter is appended, which is why the filter gets its own
                ' parse below.
                sql = obj.ParseString(sql, False)
            End If

            'Getting dynamic filter
            If Not Util.IsBlank(modDef.ObjectFilter) Then
                If Not obj Is Nothing Then
                    ' The filter is parsed with the same entity. Without an entity it is used
                    ' literally, so any placeholders in it stay as written.
                    objFilter = obj.ParseString(modDef.ObjectFilter, False)
                Else
                    objFilter = modDef.ObjectFilter
                End If
            End If

            'Adding dynamic filter
            If Not Util.IsBlank(objFilter) Then
                ' AddWhere merges the filter into the statement's where clause, with the True flag
                ' passed unchanged.
                sql = SQLUtilities.AddWhere(sql, objFilter, True)
            End If

            ' The connection uses the module's ConnStringID, which GetNodes has already checked is
            ' non-blank.
            dm = New DataManager(modDef.ConnStringID, False, Nothing)
            retDt = dm.DataTable(sql, Nothing)
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)

        Finally
            ' The connection is closed whether the query succeeded or threw.
            If Not dm Is Nothing Then
                dm.Close()
            End If
        End Try
        Return retDt
    End Function


End Class
''' <summary>
'''    This module contains methods to generate pages that represent an rss feed
''' </summary>
Public Class Rss
    ''' <summary>
    ''' RssHelper carries the transformed feed markup and the toolbar back to the caller. It is
    ''' marked Serializable so it can be serialized like the other helper classes.
    ''' </summary>
    <Serializable()> _
    Public Class RssHelper

        ''' <summary>
        '''   Final html to be shown
        ''' </summary>
        Public Html As String

        ''' <summary>
        '''  Buttons to be shown at page top
        ''' </summary>
        Public Buttons As ModuleToolbar
    End Class
    ''' <summary>
    '''  Retrieves the feed configured in the module and returns its HTML transformation
    ''' </summary>
    ''' <param name="ObjectName">Object name</param>
    ''' <param name="ObjectWhere">Where clause</param>
    ''' <param name="ModuleName">Module name </param>
    ''' <param name="PageName">Module page to generate. If empty, default page will be used</param>
    Public Shared Function GetHTML(ByVal ObjectName As String, _
                                        ByVal ObjectWhere As String, _
                                        ByVal ModuleName As String, _
                                        ByVal PageName As String) As RssHelper

        ' Name resolution matches OrgChart.GetNodes: a collection object is replaced by its
        ' DefaultChild before the module is looked up.
        Try
            Dim tmpObjectName As String = ObjectName
            If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                tmpObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
            End If
            Dim modInfo As ModuleDefinition = Utils.GetModuleInfo(tmpObjectName, ObjectWhere, ModuleName, PageName, Nothing)

            Dim ObjectData As EntityObject
            Dim result As New RssHelper

            ' With both a name and a where clause, one entity serves two purposes. It parses the
            ' module parameters inside GetTransformedFeed, and it builds the toolbar from the
            ' module toolbar through GetToolBar. Without it, the module toolbar is returned
            ' unchanged.
            If Not Util.IsBlank(tmpObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
                ObjectData = New EntityObject(tmpObjectName, ObjectWhere, GlobalVars.ConfToken)
                result.Html = GetTransformedFeed(ObjectData, modInfo)
                result.Buttons = ObjectData.GetToolBar(modInfo.Toolbar, Nothing)
            Else
                result.Html = GetTransformedFeed(Nothing, modInfo)
                result.Buttons = modInfo.Toolbar
            End If

            Return result
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    '''   Retrieves XML content from an URL and  transform it using an XSL.
    ''' </summary>
    ''' <param name="obj">Object instance</param>
    ''' <param name="modDef">Info of the module containing the feed which html will be generated</param>
    ''' <returns>Final HTML content</returns>
    Private Shared Function GetTransformedFeed(ByVal obj As EntityObject, _
                                             ByVal modDef As ModuleDefinition) As String

        'Getting directives
        If Util.IsBlank(modDef.Path) Then
            ' Path holds the feed URL. A blank one fails before any network access.
            Throw New LocalizedException(StringTable.LookupString647(), LocalizedException.SeverityTypes.Error, Nothing)
        End If

        Dim urlFeed As String = modDef.Path
        Try
            ' xslUrl keeps its StringTable default unless TransformFilePath is set. The IsBlank
            ' test at the end then decides whether the raw XML is returned instead of transformed
            ' output.
            Dim xslUrl As String = StringTable.GetText002()
            Dim xslHelper As New Utils.XSLHelper
            If Not Util.IsBlank(modDef.TransformFilePath) Then
                xslUrl = modDef.TransformFilePath
            End If

            Dim appPath As String = GlobalVars.ConfToken.AppFullPath

            'set the xsl params
            Dim args As New System.Xml.Xsl.XsltArgumentList
            ' The application path is passed to the stylesheet as a parameter. Both its name and
            ' its namespace URI come from StringTable entries.
            args.AddParam(StringTable.LookupString648(), StringTable.GetText002(), appPath)

            ' The XSLHelper instance is registered as an extension object, so the stylesheet can
            ' call its methods under the namespace given by this StringTable entry.
            args.AddExtensionObject(StringTable.LookupString649(), xslHelper)
            args.AddParam(StringTable.GetText364(), StringTable.GetText002(), modDef.ModuleName)
            ' Params holds space-separated name=value tokens. For example, "a=1 b=2" adds
            ' parameter a with value "1" and parameter b with value "2". A token without "=" is
            ' skipped. In "x=1=2" only "1" is kept as the value. Each value has the text of
            ' GetText246 replaced by GetText002 and is then trimmed.
            If Not Util.IsBlank(modDef.Params) Then
                Dim modParams As String = modDef.Params
                If Not IsNothing(obj) Then
                    ' Parsing happens before the split on spaces, so an entity value that contains
                    ' a space turns into separate tokens.
                    modParams = obj.ParseString(modParams, False)
                End If
                Dim parArray As String() = modParams.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 0 To parArray.Count - 1
                    Dim parVal As String = parArray(i)
                    Dim pairArray As String() = parVal.Split("="c)
                    If pairArray.Length < 2 Then Continue For
                    ' XsltArgumentList.AddParam throws when a parameter with the same name and
                    ' namespace already exists. A duplicate name in Params, or one that matches
                    ' the two parameters added above, therefore fails the whole call through the
                    ' Catch.
                    args.AddParam(pairArray(0).Trim, StringTable.GetText002(), pairArray(1).Replace(StringTable.GetText246(), StringTable.GetText002()).Trim)
                Next
            End If
            ' The feed is fetched from the URL and serialized back to a string through OuterXml.
            Dim xmlString As String = Util.GetXMLFromUrl(urlFeed).OuterXml
            If Util.IsBlank(xslUrl) Then
                Return xmlString
            Else
                ' The stylesheet path is mapped to a physical path through MapPath before the
                ' transform runs with the parameters collected above.
                Return Util.GetHtmlFromXML(GlobalVars.ConfToken.MapPath(xslUrl), args, xmlString)
            End If

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)

        End Try

    End Function


End Class
''' <summary>
'''   This module contains methods to generate pages that represent a SQLFeed
''' </summary>
Public Class SQLFeed
    ''' <summary>
    ''' SQLFeedHelper has the same shape as RssHelper: the final markup plus the toolbar.
    ''' </summary>
    <Serializable()> _
    Public Class SQLFeedHelper
        ''' <summary>
        '''   Final html to be shown
        ''' </summary>
        Public Html As String

        ''' <summary>
        '''  Buttons to be shown at page top 
        ''' </summary>
        Public Buttons As ModuleToolbar
    End Class
    ''' <summary>
    '''  Renders a DataTable resulting from the the execution of an SQLSentence and retrieve the HTML transformation as string
    ''' </summary>
    ''' <param name="ObjectName">Object name</param>
    ''' <param name="ObjectWhere">Where clause</param>
    ''' <param name="ModuleName">Module name </param>
    ''' <param name="PageName">Module page to generate. If empty, default page will be used</param>
    Public Shared Function GetHTML(ByVal ObjectName As String, _
                                        ByVal ObjectWhere As String, _
                                        ByVal ModuleName As String, _
                                        ByVal PageName As String) As SQLFeedHelper

        ' Resolution of the object name, the entity and the toolbar follows the same steps as
        ' Rss.GetHTML.
        Try
            Dim tmpObjectName As String = ObjectName
            If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                tmpObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
            End If
            Dim modInfo As ModuleDefinition = Utils.GetModuleInfo(tmpObjectName, ObjectWhere, ModuleName, PageName, Nothing)

            Dim ObjectData As EntityObject
            Dim result As New SQLFeedHelper

            If Not Util.IsBlank(tmpObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
                ObjectData = New EntityObject(tmpObjectName, ObjectWhere, GlobalVars.ConfToken)
                result.Html = GetTransformedData(ObjectData, modInfo)
                result.Buttons = ObjectData.GetToolBar(modInfo.Toolbar, Nothing)
            Else
                result.Html = GetTransformedData(Nothing, modInfo)
                result.Buttons = modInfo.Toolbar
            End If

            Return result
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    '''   Retrieves data generated by and SQL sentence an transform it using an XSL.
    ''' </summary>
    ''' <param name="obj">Object instance</param>
    ''' <param name="modDef">Info of the module containing the SQLFeed which html will be generated</param>
    ''' <returns>Final HTML content</returns>
    Private Shared Function GetTransformedData(ByVal obj As EntityObject, _
                                             ByVal modDef As ModuleDefinition) As String

        'Getting directives
        If Util.IsBlank(modDef.SQLSentence) Then
            ' A blank SQL sentence is rejected before parsing or connecting.
            Throw New LocalizedException(StringTable.LookupString650(), LocalizedException.SeverityTypes.Error, Nothing)
        End If
        Dim sql As String = modDef.SQLSentence
        Dim objFilter As String = StringTable.GetText002()
        Dim xslUrl As String = StringTable.GetText002()

        Try
            'Replacing objects parameters
            If Not obj Is Nothing Then
                ' The entity's values are substituted into the SQL before the filter is appended,
                ' exactly as in OrgChart.GetBaseData.
                sql = obj.ParseString(sql, False)
            End If

            'Getting dynamic filter
            If Not Util.IsBlank(modDef.ObjectFilter) Then
                If Not obj Is Nothing Then
                    objFilter = obj.ParseString(modDef.ObjectFilter, False)
                Else
                    objFilter = modDef.ObjectFilter
                End If
            End If

            'Adding dynamic filter
            If Not Util.IsBlank(objFilter) Then
                ' The filter is merged into the where clause only when it is non-blank after
                ' parsing.
                sql = SQLUtilities.AddWhere(sql, objFilter, True)
            End If

            If Not Util.IsBlank(modDef.TransformFilePath) Then
                xslUrl = modDef.TransformFilePath
            End If

            'set the xsl params
            Dim args As New System.Xml.Xsl.XsltArgumentList

            Dim appPath As String = GlobalVars.ConfToken.AppFullPath
            args.AddParam(StringTable.LookupString648(), StringTable.GetText002(), appPath)

            Dim xslHelper As New Utils.XSLHelper
            ' The extension object's namespace key comes from a different StringTable entry than
            ' the one Rss uses. The other parameters use the same keys as Rss.
            args.AddExtensionObject(StringTable.LookupString651(), xslHelper)
            args.AddParam(StringTable.GetText364(), StringTable.GetText002(), modDef.ModuleName)
            If Not Util.IsBlank(modDef.Params) Then
                Dim modParams As String = modDef.Params
                If Not IsNothing(obj) Then
                    modParams = obj.ParseString(modParams, False)
                End If
                ' Params uses the same space-separated name=value format as in Rss. For example,
                ' "top=5 mode=list" becomes two stylesheet parameters, and a token without "=" is
                ' skipped.
                Dim parArray As String() = modParams.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                For i As Integer = 0 To parArray.Count - 1
                    Dim parVal As String = parArray(i)
                    Dim pairArray As String() = parVal.Split("="c)
                    If pairArray.Length < 2 Then Continue For
                    args.AddParam(pairArray(0).Trim, StringTable.GetText002(), pairArray(1).Replace(StringTable.GetText246(), StringTable.GetText002()).Trim)
                Next
            End If

            ' The connection is opened only after the SQL and the stylesheet arguments are ready,
            ' and it is closed as soon as the DataSet is filled.
            Dim dm As New DataManager(modDef.ConnStringID, False, Nothing)
            Dim sqlData As DataSet = dm.DataSet(sql)
            dm.Close()
            ' DataSet.GetXml serializes every table of the result to XML. This string is either
            ' returned directly or fed to the stylesheet.
            Dim xmlString As String = sqlData.GetXml()
            If Util.IsBlank(xslUrl) Then
                Return xmlString
            Else
                Return Util.GetHtmlFromXML(GlobalVars.ConfToken.MapPath(xslUrl), args, xmlString)
            End If

        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)

        End Try

    End Function


End Class
''' <summary>
'''   Generates the tests and runs them
''' </summary>
Public Class Test

    ''' <summary>
    ''' Tests caches TestElement entries keyed by TestId. LoadTestCollection loads them once from
    ''' the configuration database, and they stay for the process lifetime unless a load fails and
    ''' clears them.
    ''' </summary>
    Private Shared ReadOnly Tests As New BaseCollection
    ''' <summary>
    ''' Locker serializes entire ExecuteTest runs, so only one test executes at a time across
    ''' threads. GetTests does not take this lock.
    ''' </summary>
    Private Shared Locker As Object = New Object

#Region "Subclasses"
    ''' <summary>
    ''' TestResult serves two roles. As a GetTests listing entry it has Result and LastError unset.
    ''' As an ExecuteTest outcome it has TestTile unset.
    ''' </summary>
    Public Class TestResult
        Public Result As Boolean
        Public TestClass As String
        Public TestName As String
        Public LastError As String
        Public TestTile As String
        Public TestId As String
    End Class
    ''' <summary>
    ''' Each TestElement mirrors one row of the test configuration: a test assembly path, its title
    ''' and the category value to exclude.
    ''' </summary>
    Public Class TestElement
        Public TestId As String
        Public Title As String
        Public Path As String
        Public ExcludeCategories As String
    End Class

#End Region

    ''' <summary>
    ''' Execute the test designed by the name
    ''' </summary>
    Public Shared Function ExecuteTest(ByVal TestName As String, ClassName As String, TestId As String) As TestResult
        ' The lock is held across setup, the test itself and teardown, so these steps from two
        ' callers never interleave.
        SyncLock (Locker)
            Try
                ' The cache is loaded first, because TestId must match an entry read from the
                ' configuration.
                LoadTestCollection()
                Dim assemblyPath As String = DirectCast(Tests.Item(TestId), TestElement).Path
                Dim result As New TestResult
                result.TestName = TestName
                result.TestClass = ClassName
                result.TestId = TestId
                ' The assembly is loaded from the mapped path, and ClassName must be a full type
                ' name such as GetTests reports through t.FullName. Assembly.GetType returns
                ' Nothing for an unknown name, and CreateInstance then throws into the outer
                ' Catch.
                Dim t As Type = Reflection.Assembly.LoadFrom(GlobalVars.ConfToken.MapPath(assemblyPath)).GetType(ClassName)
                Dim obj As Object = System.Activator.CreateInstance(t)
                ' Before anything else, a method named by a StringTable entry is called late-bound
                ' on the new instance with the configuration token and True.
                CallByName(obj, StringTable.LookupString652(), CallType.Method, GlobalVars.ConfToken, True)

                Dim methodInfo As Reflection.MethodInfo
                ' Setup: every public static method that carries an attribute whose lowercased
                ' type name equals LookupString653 is invoked with a one-element Nothing argument
                ' array. Exit For makes each method run once even when several matching attributes
                ' are present. Because only the attribute name is lowercased, the StringTable
                ' value must be lowercase to match.
                For Each methodInfo In t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                    For Each attr As Reflection.CustomAttributeData In methodInfo.CustomAttributes
                        If attr.AttributeType.Name.ToLower.Equals(StringTable.LookupString653()) Then
                            methodInfo.Invoke(Nothing, New Object(0) {})
                            Exit For
                        End If
                    Next
                Next
                Dim currentTest As Reflection.MethodInfo
                ' GetMethod returns Nothing for an unknown name and throws for an overloaded one.
                ' Either case fails outside the inner Try, so it reaches the outer Catch rather
                ' than being recorded as a failed result.
                currentTest = t.GetMethod(TestName)
                ' Only an exception raised by the test call itself is turned into Result False
                ' with its message in LastError. The run then carries on to teardown.
                Try
                    CallByName(obj, currentTest.Name, CallType.Method)
                    result.Result = True
                Catch ex As Exception
                    result.Result = False
                    result.LastError = ex.Message
                End Try
                ' Teardown repeats the setup scan with LookupString654 but invokes with no
                ' arguments, so these methods are expected to take no parameters. It runs after
                ' both passing and failing tests, but not when setup threw.
                For Each methodInfo In t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                    For Each attr As Reflection.CustomAttributeData In methodInfo.CustomAttributes
                        If attr.AttributeType.Name.ToLower.Equals(StringTable.LookupString654()) Then
                            methodInfo.Invoke(Nothing, Nothing)
                            Exit For
                        End If
                    Next
                Next
                Return result
            Catch ex As Exception
                LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
            End Try
        End SyncLock
    End Function
    ''' <summary>
    ''' Get all the tests
    ''' </summary>
    Public Shared Function GetTests() As List(Of TestResult)
        ' Tests are listed without running them. Each configured assembly is loaded and the
        ' methods of all its types are scanned.
        Try
            Dim result As New List(Of TestResult)

            LoadTestCollection()

            For Each element As Object In Tests.Values
                Dim currentElement As TestElement = DirectCast(element, TestElement)
                Dim assembly As Reflection.Assembly = Reflection.Assembly.LoadFrom(GlobalVars.ConfToken.MapPath(currentElement.Path))
                ' GetTypes throws if any type in the assembly cannot be loaded. That fails the
                ' whole listing through the Catch below, not just that assembly.
                Dim types As Type() = assembly.GetTypes()
                For Each t As Type In types
                    For Each attr As Reflection.CustomAttributeData In t.CustomAttributes
                        If attr.AttributeType.Name = StringTable.LookupString655() Then
                            Exit For
                        End If
                    Next
                    ' GetMethods without flags returns public instance and static methods,
                    ' including inherited ones.
                    Dim methods As Reflection.MethodInfo() = t.GetMethods()
                    For Each methodInfo As Reflection.MethodInfo In methods
                        ' A method counts as a test when it carries an attribute whose type name
                        ' equals LookupString656 exactly. This comparison is case-sensitive,
                        ' unlike the one in ExecuteTest.
                        Dim isTestMethod As Boolean = False
                        For Each attr As Reflection.CustomAttributeData In methodInfo.CustomAttributes
                            If attr.AttributeType.Name = StringTable.LookupString656() Then
                                isTestMethod = True
                                Exit For
                            End If
                        Next
                        ' A test is excluded when an attribute named by LookupString657 has a
                        ' first constructor argument whose text equals ExcludeCategories exactly.
                        ' For example, with ExcludeCategories "Slow", an argument of "Slow"
                        ' excludes the test, while "slow" or "Slow,Db" do not.
                        For Each attr As Reflection.CustomAttributeData In methodInfo.CustomAttributes
                            If attr.AttributeType.Name = StringTable.LookupString657() Then
                                If attr.ConstructorArguments(0).Value.ToString = currentElement.ExcludeCategories Then
                                    isTestMethod = False
                                    Exit For
                                End If
                            End If
                        Next
                        ' Each entry records the TestClass, TestName and TestId that ExecuteTest
                        ' needs later to find and run the same method.
                        If isTestMethod Then
                            Dim res As New TestResult
                            res.TestClass = t.FullName
                            res.TestName = methodInfo.Name
                            res.TestTile = currentElement.Title
                            res.TestId = currentElement.TestId
                            result.Add(res)
                        End If
                    Next
                Next
            Next
            Return result
        Catch ex As Exception
            ' Any failure is wrapped in a new LocalizedException with its own message, keeping the
            ' original exception as the inner cause.
            Throw New LocalizedException(ex, StringTable.LookupString658(), LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Load the test configuration
    ''' </summary>
    Private Shared Sub LoadTestCollection()
        ' The lock here is on Tests itself, not on Locker, so GetTests and ExecuteTest can both
        ' call this method safely. Because Count is checked inside the lock, only the first caller
        ' loads.
        SyncLock Tests
        If Tests.Count = 0 Then
            ' The configuration database connection is used here, not a module connection string.
            Dim dm As New DataManager(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType)
            Try
                Dim dt As New DataTable
                ' The stored procedure is called with an empty parameter collection and fills dt.
                ' Rows are read only when the call reports success. Otherwise the cache stays
                ' empty and loading is retried on the next call.
                If dm.ExecuteStoredResult(StringTable.LookupString659(), New BaseCollection, dt) Then
                    If dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            Dim currentTest As New TestElement
                            ' Column names come from StringTable entries. ToString turns a DBNull
                            ' value into an empty string.
                            currentTest.Title = dr(StringTable.LookupString460()).ToString
                            currentTest.Path = dr(StringTable.LookupString660()).ToString
                            currentTest.ExcludeCategories = dr(StringTable.LookupString661()).ToString
                            currentTest.TestId = dr(StringTable.LookupString662()).ToString
                            Tests.Add(currentTest.TestId, currentTest)
                        Next
                    End If
                End If
            Catch ex As Exception
                ' The cache is cleared on failure so a partial load is not kept, and the next call
                ' retries from scratch.
                Tests.Clear()
                Throw New LocalizedException(ex, StringTable.LookupString663(), LocalizedException.SeverityTypes.Error, Nothing)
            Finally
                ' The configuration connection is closed whether or not the load succeeded.
                If Not dm Is Nothing Then
                    dm.Close()
                End If
            End Try
        End If
        End SyncLock
    End Sub

End Class
