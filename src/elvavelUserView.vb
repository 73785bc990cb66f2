Imports System.Text
Imports Newtonsoft.Json
Imports App.Strings

''' <summary>
''' Provides methods to manage an View
''' </summary>
Public Class View

  ''' <summary>
  ''' Serializable result of GetViewTemplate, which fills the fields below.
  ''' TemplateToolbarCollection is set only when a template was resolved, and CurrentViewers only
  ''' when the module definition asks for viewers.
  ''' </summary>
  <Serializable>
  Public Class ViewHelper
    Public Template As OBRIVIA.Objects.Settings.Template
    ''' <summary>
    ''' The list starts with the entity's basic templates. GetViewTemplate then adds one extra entry
    ''' whose key is the value it later compares with TemplateId to pick the default template.
    ''' </summary>
    Public TemplateList As New Utilities.General.BaseCollection
    Public Buttons As OBRIVIA.Environment.ModuleToolbar
    Public ObjectName As String
    Public IsNew As Boolean
    ''' <summary>
    ''' Holds the where clause after decryption, not the possibly encrypted value the caller passed
    ''' in.
    ''' </summary>
    Public ObjectWhere As String
    Public Title As String
    Public CurrentViewers As Utilities.General.BaseCollection
    Public Properties As Objects.Settings.ObjectPropertyCollection
    Public TemplateToolbarCollection As OBRIVIA.Environment.TemplateToolbarCollection
  End Class

  ''' <summary>
  ''' Loads an entity and picks its template, toolbars, property list values and viewers. The object
  ''' name is first resolved to a default child when the object is a collection, and the where
  ''' clause is decrypted when it is encrypted. Template choice runs in this order: an explicit
  ''' TemplateId, then the module's TemplateId, then the module's HTML text over the basic template
  ''' type, then the bare basic template type. Any exception is logged with module, page and
  ''' template id, then rethrown as a critical localized exception.
  ''' </summary>
  Shared Function GetViewTemplate(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String, TemplateId As String) As ViewHelper
    ' Starts as a string-table value and is replaced by the entity's connection string id once the
    ' entity is built. The error log therefore reports whichever value was reached before the
    ' failure.
    Dim connstring As String = StringTable.GetText002()
    Try
      Dim loadObjectName As String = ObjectName
      ' A blank ObjectName skips the configuration lookup. A collection object loads its
      ' DefaultChild instead of itself.
      If Not Utilities.General.Util.IsBlank(ObjectName) AndAlso Web.GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then loadObjectName = Web.GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild

      Dim cryp As New Utilities.Cryptography.Encryption
      ' Decryption happens before GetModuleInfo and the entity constructor, so both receive the
      ' plain where clause.
      If Not Utilities.General.Util.IsBlank(ObjectWhere) AndAlso cryp.IsEncrypted(ObjectWhere) Then ObjectWhere = cryp.DeCrypt(ObjectWhere)

      Dim modInfo As Environment.ModuleDefinition = Utils.GetModuleInfo(loadObjectName, ObjectWhere, ModuleName, PageName, Nothing)

      Dim modView As New Objects.EntityObject(loadObjectName, ObjectWhere, Web.GlobalVars.ConfToken)
      connstring = modView.Configuration.ConnStringId

      Dim result As New ViewHelper With {.TemplateList = modView.GetBasicTemplateList(StringTable.GetText368())}
      result.TemplateList.Add(StringTable.LookupString664(), StringTable.LookupString665())

      ' The module's template id fills in only when the caller gave none, so an explicit id always
      ' takes precedence.
      If Utilities.General.Util.IsBlank(TemplateId) AndAlso Not Utilities.General.Util.IsBlank(modInfo.TemplateId) Then TemplateId = modInfo.TemplateId

      If Utilities.General.Util.IsBlank(TemplateId) Then
        ' With no module HTML, the basic template type is used unchanged. Otherwise the module's
        ' body, header, footer, empty text, script and CSS overwrite those of the basic template.
        If Utilities.General.Util.IsBlank(modInfo.HTMLText) Then
          result.Template = modView.GetTemplateType(StringTable.GetText368())
        Else
          Dim tmpTemplate = modView.GetTemplateType(StringTable.GetText368())
          tmpTemplate.Body = modInfo.HTMLText
          tmpTemplate.Header = modInfo.Header
          tmpTemplate.Footer = modInfo.Footer
          tmpTemplate.Empty = modInfo.Empty
          tmpTemplate.ScriptText = modInfo.ScriptText
          tmpTemplate.CSSText = modInfo.CssText

          result.Template = tmpTemplate
        End If
      Else
        ' The id is lowercased before the comparison. A match selects the default template, and
        ' any other id is loaded through GetTemplate.
        If TemplateId.ToLower = StringTable.LookupString664() Then
          result.Template = modView.GetDefaultTemplate(StringTable.GetText368())
        Else
          result.Template = modView.GetTemplate(TemplateId)
        End If
      End If

      ' This is the resolved child name. The load-process lookup below uses it, while the viewer
      ' registration further down uses the caller's original ObjectName.
      result.ObjectName = loadObjectName
      result.Properties = modView.Properties
      result.IsNew = modView.IsNew
      result.ObjectWhere = ObjectWhere
      ' The module's toolbar definition is passed through the entity's GetToolBar when the entity
      ' is not blank; otherwise the raw definition is returned.
      result.Buttons = If(Not Utilities.General.Util.IsBlank(modView), modView.GetToolBar(modInfo.Toolbar, Nothing), modInfo.Toolbar)
      result.Title = modView.Description

      ' Header, body and footer toolbar placeholders are resolved only when a template exists.
      If result.Template IsNot Nothing AndAlso modView IsNot Nothing Then
        result.TemplateToolbarCollection = ParseToolbars(result.Template, modView)
      End If

      Dim formActions As List(Of Processing.ProcessManager.FormAction) = Nothing
      ' Form actions are computed only when the object's configuration names a load process.
      ' Otherwise formActions stays Nothing.
      If Not Utilities.General.Util.IsBlank(Web.GlobalVars.ConfToken.ObjectsConfiguration(result.ObjectName).LoadProcessName) Then

        Dim formValues As New Utilities.General.BaseCollection
        ' Sends the template's current data values as name/value pairs, together with the entity,
        ' to ProcessDependencies.
        For Each propx In result.Template.Data.Values
          formValues.Add(propx.Name, propx.Value)
        Next
        formActions = Edit.ProcessDependencies(Web.GlobalVars.ConfToken.ObjectsConfiguration(result.ObjectName).LoadProcessName, New Processing.ProcessManager.FormSender With {.Entity = modView, .FormValues = formValues})

        For Each x As Processing.ProcessManager.FormAction In formActions
          ' Actions without a property name are ignored. A visibility change is stored inverted,
          ' so newVisibility True sets Hide to False.
          If Not Utilities.General.Util.IsBlank(x.PropertyName) Then
            If x.changeClass Then result.Properties(x.PropertyName).CssClass = x.newClass
            If x.changeVisibility Then result.Properties(x.PropertyName).Hide = Not x.newVisibility
          End If
        Next
      End If

      For Each x As Objects.Settings.ObjectProperty In result.Properties.Values
        ' Find returns the first action for the property. When no load process ran, the ?.
        ' operator yields Nothing for every property.
        Dim formActionProperty = formActions?.Find(Function(a) a.PropertyName = x.Name)
        ' List values are skipped only when the property's action has changeSQL set and newSQL
        ' blank. For example, no action loads the list, changeSQL True with a non-blank newSQL
        ' loads it, and changeSQL True with newSQL empty skips it.
        If formActionProperty Is Nothing OrElse Not formActionProperty.changeSQL OrElse Not Utilities.General.Util.IsBlank(formActionProperty.newSQL) Then x.LoadListValues(Web.GlobalVars.ConfToken)
      Next

      ' Viewers are fetched only when the module definition enables ModuleViewers. The call passes
      ' the current user id and the decrypted where clause.
      If Not Utilities.General.Util.IsBlank(modInfo) AndAlso modInfo.ModuleViewers Then
        Dim modViewers = Page.GetSetModuleViewers(Web.GlobalVars.ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere, False)
        result.CurrentViewers = New Utilities.General.BaseCollection
        result.CurrentViewers = modViewers
      End If

      Return result
    Catch ex As Exception
      ' The last argument formats module name, page name and the final TemplateId into the log
      ' message.
      Environment.Sentinel.logControllerErrors(ex, Environment.Sentinel.eErrorSeverity.Critical, StringTable.LookupString666(), ObjectName, ObjectWhere,
                                               connstring, StringTable.GetText023(), Web.GlobalVars.ConfToken.UserSecurity.UserName, Web.GlobalVars.ConfToken.UserSecurity.UserId,
                                               String.Format(StringTable.LookupString667(), ModuleName, PageName, TemplateId))
      Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
    End Try
  End Function

  ''' <summary>
  ''' Runs one regular expression over the template's body, header and footer, in that order. Each
  ''' match containing the toolbar marker names a toolbar id, and each distinct id is built once
  ''' through the entity. The toolbars are returned keyed by id.
  ''' </summary>
  Public Shared Function ParseToolbars(template As Objects.Settings.Template, modEntity As Objects.EntityObject) As Environment.TemplateToolbarCollection
    Dim re As New RegularExpressions.Regex(StringTable.GetText185())
    Dim toolbarCollection As New Environment.TemplateToolbarCollection
    Dim sectionMatches As New Utilities.General.BaseCollection
    ' Section names serve as keys here. Each value is a MatchCollection read back as Object in the
    ' loop below.
    sectionMatches.Add(StringTable.LookupString638(), re.Matches(template.Body))
    sectionMatches.Add(StringTable.LookupString639(), re.Matches(template.Header))
    sectionMatches.Add(StringTable.LookupString640(), re.Matches(template.Footer))


    For Each matchCollection As KeyValuePair(Of String, Object) In sectionMatches
      For Each regMatch As RegularExpressions.Match In matchCollection.Value
        ' All leading "{" and all trailing "}" are removed, so "{{a|b}}" becomes "a|b".
        Dim match As String = regMatch.Value.TrimStart("{"c).TrimEnd("}"c)
        If match.Contains(StringTable.LookupString643()) Then
          ' The id is the second pipe-separated part, so "a|main|x" gives "main". The match text
          ' must contain at least one pipe, or the index is out of range.
          Dim toolbarId As String = match.Split("|"c)(1)
          ' An id seen earlier, in this section or an earlier one, is skipped. The first
          ' occurrence wins.
          If Not toolbarCollection.Contains(toolbarId) Then
            ' A toolbar is built from the id, the configuration connection string, the database
            ' type and the user security, then passed through the entity's GetToolBar.
            Dim toolbar As Environment.ModuleToolbar = modEntity.GetToolBar(New Environment.ModuleToolbar(toolbarId, Web.GlobalVars.ConfToken.ConfConnString,
                                                Web.GlobalVars.ConfToken.ConfDBType, Web.GlobalVars.ConfToken.UserSecurity), Nothing)
            Dim newToolbar As New Environment.TemplateToolbar
            newToolbar.ToolbarId = toolbarId
            newToolbar.Toolbar = toolbar
            toolbarCollection.Add(toolbarId, newToolbar)
          End If
        End If
      Next
    Next

    Return toolbarCollection
  End Function

End Class

''' <summary>
''' Provides methods to manage SparkLine controls
''' </summary>
Public Class SparkLine
  ''' <summary>
  ''' Holds the values, options and toolbar of a SparkLine
  ''' </summary>
  <Serializable>
  Public Class SparkLineHelper
    ''' <summary>
    ''' Holds values to the SparkLine
    ''' </summary>
    Public Values As ArrayList
    ''' <summary>
    ''' Hold's options for de sparkline
    ''' </summary>
    Public Options As String
    ''' <summary>
    ''' A toolbarbox
    ''' </summary>
    Public Buttons As Environment.ModuleToolbar
  End Class

  ''' <summary>
  ''' Gets a Html and SparkLine values based on de modulename, objectname, objectwhere and pagename
  ''' </summary>
  Public Shared Function GetHTML(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String) As SparkLineHelper
    Try
      Dim loadObjectName As String = ObjectName
      ' This uses the same collection-to-default-child resolution as the other loaders in this
      ' file.
      If Not Utilities.General.Util.IsBlank(ObjectName) AndAlso Web.GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then loadObjectName = Web.GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild

      Dim modinfo As Environment.ModuleDefinition = Utils.GetModuleInfo(loadObjectName, ObjectWhere, ModuleName, PageName, Nothing)

      Dim modView As Objects.EntityObject
      Dim result As New SparkLineHelper

      ' The entity is built only when both the name and the where clause are non-blank. Otherwise
      ' GetData runs the module SQL without placeholder parsing, and the raw module toolbar is
      ' returned.
      If Not Utilities.General.Util.IsBlank(loadObjectName) AndAlso Not Utilities.General.Util.IsBlank(ObjectWhere) Then
        modView = New Objects.EntityObject(loadObjectName, ObjectWhere, Web.GlobalVars.ConfToken)
        result.Values = GetData(modView, modinfo)
        result.Buttons = If(Not Utilities.General.Util.IsBlank(modView), modView.GetToolBar(modinfo.Toolbar, Nothing), modinfo.Toolbar)
      Else
        result.Values = GetData(Nothing, modinfo)
        result.Buttons = modinfo.Toolbar
      End If

      ' The module's JSON options are returned as an unparsed string.
      result.Options = modinfo.JsonOptions
      Return result

    Catch ex As Exception
      Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
    End Try

  End Function

  ''' <summary>
  ''' Runs the module's SQL sentence and returns its rows as strings. The query and the object
  ''' filter are first parsed through the entity when one exists, then the filter is added as a
  ''' where condition. Single-column rows become scalar items, and wider rows become nested
  ''' ArrayLists.
  ''' </summary>
  Private Shared Function GetData(view As Objects.EntityObject, modinfo As Environment.ModuleDefinition) As ArrayList
    ' This check sits outside the Try, so a blank SQL sentence throws this exception directly
    ' rather than through the catch below.
    If Utilities.General.Util.IsBlank(modinfo.SQLSentence) Then Throw New Exceptions.LocalizedException(StringTable.LookupString668(), Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)

    Dim resultList As ArrayList
    Dim query As String = modinfo.SQLSentence
    Dim filter As String = StringTable.GetText002()

    Try
      If view IsNot Nothing Then query = view.ParseString(query, False)
      ' A blank ObjectFilter leaves filter at its initial string-table value. In that case
      ' AddWhere runs only if that value is non-blank.
      If Not Utilities.General.Util.IsBlank(modinfo.ObjectFilter) Then
        If view IsNot Nothing Then
          filter = view.ParseString(modinfo.ObjectFilter, False)
        Else
          filter = modinfo.ObjectFilter
        End If

      End If

      If Not Utilities.General.Util.IsBlank(filter) Then query = Utilities.SQL.SQLUtilities.AddWhere(query, filter, True)

      ' The connection comes from the module definition. It is closed as soon as the table is
      ' read, before the rows are converted.
      Dim dm As New Data.DataManager(modinfo.ConnStringID, False, Nothing)
      Dim dtResult = dm.DataTable(query, Nothing)
      dm.Close()
      Dim result As New ArrayList
      Dim item As New ArrayList
      If dtResult.Rows.Count > 0 Then
        For Each dr As DataRow In dtResult.Rows
          item = New ArrayList
          For Each dc As DataColumn In dtResult.Columns
            ' Invariant culture keeps the decimal separator as a period, so 3.5 becomes "3.5" for
            ' any user culture. A DBNull cell becomes an empty string.
            item.Add(Convert.ToString(dr.Item(dc.ColumnName), Globalization.CultureInfo.InvariantCulture))
          Next
          ' For example, row (Jan, 5) adds the list ["Jan","5"], while a one-column row 5 adds
          ' just "5". No rows give an empty list.
          If item.Count > 1 Then
            result.Add(item)
          Else
            result.Add(item(0))
          End If
        Next
      End If

      resultList = result
    Catch ex As Exception
      Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
    End Try
    Return resultList
  End Function

End Class


Public Class Notify

  ''' <summary>
  ''' Builds a navigation node for the notice using the current user's security. Failures are
  ''' rethrown as critical localized exceptions.
  ''' </summary>
  Shared Function GetNotice(NoticeId As String) As User.Interface.UserNavigateNodes.NavigationNode
    Try

      Dim result As New User.Interface.UserNavigateNodes.NavigationNode
      result.BuildNodeFromNotice(NoticeId, Web.GlobalVars.ConfToken.UserSecurity)
      Return result
    Catch ex As Exception
      Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
    End Try

  End Function

  ''' <summary>
  ''' A Nothing NoticeId is sent as DBNull. The current user id is always sent. A false result from
  ''' the stored procedure rethrows the DataManager's last exception, which the catch wraps as a
  ''' localized exception. Finally closes the connection on every path.
  ''' </summary>
  Shared Function SetNoticeIsRead(NoticeId As String) As Boolean
    Dim dm As New Data.DataManager(StringTable.GetText022(), False, Nothing)
    Dim args As New Utilities.General.BaseCollection
    Try
      If NoticeId Is Nothing Then
        args.Add("NotificationId", DBNull.Value)
      Else
        args.Add("NotificationId", NoticeId)
      End If
      args.Add("UserId", Web.GlobalVars.ConfToken.UserSecurity.UserId)

      If dm.ExecuteStored("sp_Notification_SetRead", args) Then
        Return True
      Else
        Throw dm.LastException
      End If

    Catch ex As Exception
      Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
    Finally
      dm.Close()
    End Try

  End Function

  ''' <summary>
  ''' Returns the first cell of the first row, converted implicitly to Integer. An empty result
  ''' makes Rows(0) throw, which is rethrown as a localized exception. The table is disposed and the
  ''' connection closed in every case.
  ''' </summary>
  Shared Function GetBadgeValue() As Integer
    Dim dm As New Data.DataManager(StringTable.GetText022(), False, Nothing)
    Dim resultTable As New DataTable

    Try
      Dim args As New Utilities.General.BaseCollection
      args.Add("UserId", Web.GlobalVars.ConfToken.UserSecurity.UserId)
      args.Add("ReferenceId", Web.GlobalVars.ConfToken.UserSecurity.Reference)
      dm.ExecuteStoredResult("sp_Notification_GetBadgeValue", args, resultTable)

      Return resultTable.Rows(0)(0)
    Catch ex As Exception
      Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
    Finally
      resultTable.Dispose()
      dm.Close()
    End Try
  End Function

End Class

''' <summary>
''' Provides metod's to manage EntityRelations
''' </summary>
Public Class ObjectsRelations


  ''' <summary>
  '''  Get HTML content by module Name, PageName and ObjectName.
  ''' </summary>
  ''' <param name="ObjectName">ObjectName is necesary to build the object.</param>
  ''' <param name="ObjectWhere">Where Object's Parameters.</param>
  ''' <param name="ModuleName">ModuleName is necesary to build the correct object</param>
  ''' <param name="PageName">PageName is necesary to build the correct object</param>
  ''' <param name="Mode">"Create","Edit" or "View" mode to execute</param>
  ''' <returns>A structure with the results for the call and an Html properties</returns>
  ''' <remarks>Return a properties hypertext class</remarks>
  Shared Function GetHTML(ObjectName As String, ObjectWhere As String, ModuleName As String, PageName As String, Mode As String) As Html.HtmlHelper
    ' Builds an HTML menu for an entity. Mode "view" lists visible related collections, "create"
    ' lists entity processes and "edit" lists reports. Each item is one copy of an item template
    ' with its @@ placeholders replaced. The result is the header, the items and the footer joined
    ' by a separator.
    Try
      Dim loadObjectName As String = ObjectName
      Dim translator As New Localization.Translator

      If Not Utilities.General.Util.IsBlank(ObjectName) AndAlso Web.GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then loadObjectName = Web.GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild

      Dim modinfo As Environment.ModuleDefinition = Utils.GetModuleInfo(loadObjectName, ObjectWhere, ModuleName, PageName, Nothing)

      Dim modView As Objects.EntityObject
      Dim sHtml As String = StringTable.GetText002()
      Dim strHtml As New System.Text.StringBuilder
      Dim sFooter As String = StringTable.GetText002()
      Dim sCss As String = StringTable.GetText002()
      Dim sText As String = StringTable.GetText002()

      ' The default header inserts the module's icon class and the title, translated in the UI
      ' area. It is used without ParseString.
      Dim defHeader As String = "<table style='width: 100%'>" &
              "    <tbody>" &
              "    <tr>" &
              "        <td style = 'width: 100px;height: 20px;' >" &
              "        <div style='float: left; width: 48px;'><i class='" & modinfo.IconClass & "'></i></div><div style='overflow: hidden'>" & translator.Translate(modinfo.Title.ToString, Localization.eTranslation_Areas.UI) & "</div>" &
              "        </td >" &
              "    </tr>" &
              "    </tbody>" &
              "</table>"

      Dim defViewText As String = StringTable.LookupString676()
      Dim defEditText As String = StringTable.LookupString677()
      Dim defReportText As String = StringTable.LookupString678()
      Dim defFooter As String = StringTable.LookupString679()

      Dim result As New Html.HtmlHelper

      ' Without both a name and a where clause, no entity is built. HtmlText is then made from the
      ' initial empty-part values and no toolbar or script is set.
      If Not Utilities.General.Util.IsBlank(loadObjectName) AndAlso Not Utilities.General.Util.IsBlank(ObjectWhere) Then
        modView = New Objects.EntityObject(loadObjectName, ObjectWhere, Web.GlobalVars.ConfToken)

        ' When the module has no HTML text, the default item template is chosen by mode: "create"
        ' takes the edit text, "edit" takes the report text, and anything else takes the view
        ' text. Otherwise the module's text is used, and its header and footer are parsed through
        ' the entity.
        If Utilities.General.Util.IsBlank(modinfo.HTMLText) Then
          If Mode.ToLower = "create" Then
            sText = defEditText
          ElseIf Mode.ToLower = "edit" Then
            sText = defReportText
          Else
            sText = defViewText
          End If
          sHtml = defHeader
          sFooter = defFooter
        Else
          sText = modinfo.HTMLText
          sHtml = modView.ParseString(modinfo.Header, False)
          sFooter = modView.ParseString(modinfo.Footer, False)
        End If
        ' CSS is parsed through the entity in both branches.
        sCss = modView.ParseString(modinfo.CssText, False)

        Dim relationCol As Objects.EntityCollection

        ' A mode other than these three appends no items.
        Select Case Mode.ToLower
          Case "view"
            For Each relationCol In modView.RelatedMenuVisibleObjects.Values
              ' Menu text is translated in the Modules area. The where clause is the collection's
              ' encrypted where with "###" replaced, and the parent defaults are JSON with
              ' "#replace#" replaced.
              strHtml.Append(sText.Replace("@@xMenuText", translator.Translate(relationCol.Description, Localization.eTranslation_Areas.Modules)).Replace("@@vwObjectName", relationCol.Name) _
                                       .Replace("@@xIconClass", relationCol.Configuration.IconClass).Replace(StringTable.LookupString685(), relationCol.Name) _
                                       .Replace("@@vwObjectWhere", relationCol.GetWhere(Utilities.SQL.eWhereType.Encrypted).Replace("###", StringTable.LookupString687())) _
                                       .Replace("@@xParentDefaults", relationCol.ParentDefaults.ToJSon.Replace("#replace#", StringTable.LookupString687())))
            Next
          Case "create"
            Dim rel_proc As Objects.Settings.ObjectProcess
            For Each rel_proc In modView.ProcessCollection(Nothing).Values
              ' Process menu text is inserted untranslated. The where clause is the caller's
              ' ObjectWhere, not a related collection's.
              strHtml.Append(sText.Replace("@@xMenuText", rel_proc.MenuText).Replace("@@xProcessName", rel_proc.ProcessName) _
                            .Replace("@@xIconClass", rel_proc.IconClass).Replace("@@vwObjectName", loadObjectName) _
                            .Replace("@@vwObjectWhere", ObjectWhere.Replace(StringTable.GetText234(), StringTable.GetText234()).Replace("###", StringTable.LookupString687())).Replace("@@xTargetId", rel_proc.TargetId) _
                            .Replace("@@xParentDefaults", rel_proc.Defaults.Replace("###", StringTable.LookupString687())))
            Next
          Case "edit"
            Dim rel_rep As Objects.Settings.ObjectReport
            For Each rel_rep In modView.Reports(Nothing).Values
              ' Report descriptions are translated in the Reports area. The target id comes from
              ' the report's ParamsTargetId.
              strHtml.Append(sText.Replace("@@xMenuText", translator.Translate(rel_rep.ReportDescrip, Localization.eTranslation_Areas.Reports)).Replace("@@xReportName", rel_rep.ReportName) _
                            .Replace("@@xIconClass", rel_rep.IconClass).Replace("@@vwObjectName", loadObjectName) _
                            .Replace("@@vwObjectWhere", ObjectWhere.Replace(StringTable.GetText234(), StringTable.GetText234()).Replace("###", StringTable.LookupString687())).Replace("@@xTargetId", rel_rep.ParamsTargetId))
            Next
        End Select

        ' A toolbar is returned only when the module defines one, and it is passed through the
        ' entity.
        If Not Utilities.General.Util.IsBlank(modinfo.Toolbar) Then result.Buttons = modView.GetToolBar(modinfo.Toolbar, Nothing)
        result.ScriptText = modinfo.ScriptText
      End If

      ' The separator string appears twice: between header and items, and between items and
      ' footer.
      result.HtmlText = sHtml & StringTable.GetText093() & strHtml.ToString & StringTable.GetText093() & sFooter
      result.CssText = sCss
      Return result
    Catch ex As Exception
      Exceptions.LocalizedException.ThrowLocalizedException(ex, Exceptions.LocalizedException.SeverityTypes.Critical, Nothing)
    End Try

  End Function


End Class

''' <summary>
''' Declares no members.
''' </summary>
Public Class Gipe

End Class
