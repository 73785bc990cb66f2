Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Localization
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Web

''' <summary>
''' Builds the data for a kanban board from a module definition. GetKanban loads a whole board, and
''' GetKanbanColumn reloads the cards of a single column. Both resolve the module, its kanban
''' settings and the board entity in the same steps, and both get their settings from
''' LoadKanbanSetting, which also pulls the sort rows through LoadKanbanSettingOrders. All
''' configuration, security and connection data is read from ConfToken.
''' </summary>
Public Class Kanban
    ''' <summary>
    ''' Result object that both public functions return. GetKanban fills most fields, while
    ''' GetKanbanColumn fills only KanbanSettings and Cards. It is marked Serializable, but
    ''' KanbanSettingsHelper and the other member types carry no such mark here.
    ''' </summary>
    <Serializable()> Public Class KanbanHelper
        ''' <summary>
        ''' GetKanban sets this to Nothing when the card object is not related to the board entity,
        ''' and it still returns the columns it already loaded, so callers can test this field to
        ''' spot that configuration case.
        ''' </summary>
        Public KanbanSettings As KanbanSettingsHelper
        Public Columns As List(Of BaseCollection)
        Public Cards As List(Of BaseCollection)
        Public Defaults As BaseCollection
        Public Title As String
        Public Descrip As String
        ''' <summary>
        ''' Key field values of the board entity joined by commas, in KeyFields order. For example,
        ''' key values 12 and 3 give "12,3". The same text selects the saved card order row.
        ''' </summary>
        Public BoardId As String
        ''' <summary>
        ''' VL_CARDS text of the UX_KANBANSETTINGSORDERS row for this settings name and board id; it
        ''' stays Nothing when no such row exists.
        ''' </summary>
        Public BoardOrder As String
        Public Buttons As ModuleToolbar
        ''' <summary>
        ''' Name of the card collection that the board's search and filter data refer to.
        ''' </summary>
        Public FilterObjectName As String
        ''' <summary>
        ''' Where clause built from the collection's own Where, the saved search and
        ''' AdditionalWhere. It is stored for the caller and not used to load the cards.
        ''' </summary>
        Public FilterObjectWhere As String
        Public SearchSettings As Objects.Settings.SearchSettingsCollection
        Public SavedSearches As Objects.Settings.UserSavedSearchesCollection
        Public CurrentViewers As BaseCollection
    End Class

    ''' <summary>
    ''' One row of the GETKANBANSETTING result. The board title, board description and card content
    ''' templates are passed through marker translation, EndBoxText through plain translation, and
    ''' all other fields are copied as text.
    ''' </summary>
    Public Class KanbanSettingsHelper
        Public KanbanSettingsName As String
        Public BoardTitleTemplate As String
        Public BoardDescripTemplate As String
        Public BoardObjectName As String
        Public ColumnViewName As String
        Public ColumnDescripField As String
        Public ColumnIdField As String
        Public ColumnCssClassField As String
        Public ColumnIconIdField As String
        Public CardObjectName As String
        Public CardViewName As String
        Public CardIdField As String
        Public CardColumnIdField As String
        Public CardDescripField As String
        Public CardContentTemplate As String
        Public onChangeColumnProcess As String
        Public onCardClick As String
        Public EndBoxLastState As String
        Public EndBoxProcess As String
        Public EndBoxText As String
        Public EndBoxIconName As String
        Public EndBoxCssClass As String
        ''' <summary>
        ''' Sort rows kept in the order the stored procedure returns them; both public functions
        ''' join them into the card order clause in that list order.
        ''' </summary>
        Public SettingOrders As List(Of KanbanSettingOrdersHelper)
    End Class

    ''' <summary>
    ''' One sort entry of a kanban setting, as read by LoadKanbanSettingOrders.
    ''' </summary>
    Public Class KanbanSettingOrdersHelper
        Public OrderField As String
        ''' <summary>
        ''' Public backing field of Order, so it holds the same value. Neither public function reads
        ''' it, because the clause order comes from list position only.
        ''' </summary>
        Public _Order As Integer
        ''' <summary>
        ''' Concatenated right after the closing quote of the field name, with nothing in between.
        ''' </summary>
        Public OrderType As String

        Public Property Order As Integer
            Get
                Return _Order
            End Get
            Set(value As Integer)
                _Order = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Loads a full board in these steps: module and settings, then the board entity, then the
    ''' event entity and its columns, then the related card collection with its search, extra filter
    ''' and sort, and finally the toolbar, title, description and viewers. Any exception raised here
    ''' is handed to LocalizedException.ThrowLocalizedException with High severity.
    ''' </summary>
    Public Shared Function GetKanban(ObjectName As String, ObjectWhere As String, ModuleName As String, AdditionalWhere As String, searchId As Object, filterValues() As filterHelper) As KanbanHelper
        Try
            Dim boardConfiguration As New KanbanHelper

            ' The module must define a kanban settings name; without one, nothing else can be
            ' resolved, so the function stops here.
            Dim module_ As ModuleDefinition = ConfToken.EnvironmentSettings.GetModule(ModuleName)

            If General.Util.IsBlank(module_.KanbanSettingsName) Then Throw New LocalizedException("Cannot get kanban configuration.", LocalizedException.SeverityTypes.High, Nothing)

            ' Settings are loaded first because every later step reads names from them, such as
            ' ColumnViewName, CardObjectName, CardViewName and the templates.
            boardConfiguration.KanbanSettings = LoadKanbanSetting(module_.KanbanSettingsName)

            '=====================================================================================================================
            'Trying to get board value 
            '=====================================================================================================================
            Dim boardObjectName As String = ObjectName
            ' A collection object is swapped for its DefaultChild, so the board always parses
            ' against a single entity. A blank ObjectName leaves boardObjectName blank, which
            ' leads to the user-variable branch further down.
            If Not General.Util.IsBlank(ObjectName) Then
                If ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then boardObjectName = ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
            End If
            ' A Nothing where becomes an empty string, so it can stand in for the module filter
            ' and be passed to EntityObject.
            If ObjectWhere Is Nothing Then ObjectWhere = String.Empty

            '=====================================================================================================================
            'Loading board element
            '=====================================================================================================================
            Dim eventObjectName As String = module_.ObjectName
            Dim eventObjectFilter As String = module_.ObjectFilter

            ' The module must name both the event object and its filter; the placeholder and parse
            ' steps below only rewrite them.
            If General.Util.IsBlank(eventObjectName) OrElse General.Util.IsBlank(eventObjectFilter) Then Throw New LocalizedException("Cannot get kanban configuration.", LocalizedException.SeverityTypes.High, Nothing)
            ' The placeholder tests compare against the lowercased text, so the module can ask for
            ' the caller's board object or where in any letter case.
            If eventObjectName.ToLower = Constants.BaseObjectPlaceHolder Then eventObjectName = boardObjectName
            If eventObjectFilter.ToLower = Constants.BaseWherePlaceHolder Then eventObjectFilter = ObjectWhere
            ' Parse markers are filled from the board entity, loaded with the caller's where. When
            ' there is no board object, only the user's default variables are substituted.
            If eventObjectName.Contains(Constants.ParseStartPattern) OrElse eventObjectFilter.Contains(Constants.ParseStartPattern) Then
                If Not General.Util.IsBlank(boardObjectName) Then
                    Dim baseObject As New EntityObject(boardObjectName, ObjectWhere, ConfToken)

                    If eventObjectName.Contains(Constants.ParseStartPattern) Then eventObjectName = baseObject.ParseString(eventObjectName, False)
                    If eventObjectFilter.Contains(Constants.ParseStartPattern) Then eventObjectFilter = baseObject.ParseString(eventObjectFilter, False)
                Else
                    If eventObjectName.Contains(Constants.ParseStartPattern) Then eventObjectName = ConfToken.UserSecurity.ParseDefaultVars(eventObjectName)
                    If eventObjectFilter.Contains(Constants.ParseStartPattern) Then eventObjectFilter = ConfToken.UserSecurity.ParseDefaultVars(eventObjectFilter)
                End If
            End If

            ' The event entity is the board itself. The column view is read from it right after,
            ' and its related objects and key fields supply the cards and the board id.
            Dim eventObject As New EntityObject(eventObjectName, eventObjectFilter, ConfToken)

            '=====================================================================================================================
            'Loading columns
            '=====================================================================================================================
            boardConfiguration.Columns = SQLUtilities.DataTableToList(eventObject.GetDataView(boardConfiguration.KanbanSettings.ColumnViewName, 0, 5000, String.Empty, String.Empty, String.Empty, Nothing), ConfToken)

            '=====================================================================================================================
            'Loading cards
            '=====================================================================================================================
            Dim cardObjectName As String = ConfToken.ObjectsConfiguration(boardConfiguration.KanbanSettings.CardObjectName).ParentName

            ' The card collection is looked up under the ParentName of the configured card object.
            ' If it is missing, the function returns early: Columns is already filled, and
            ' KanbanSettings is cleared so the caller can tell.
            If Not eventObject.RelatedObjects.ContainsKey(cardObjectName) Then
                'Bad configuration, the card don't have a column
                boardConfiguration.KanbanSettings = Nothing
                Return boardConfiguration
            End If

            Dim cardObjectCollection As EntityCollection = eventObject.RelatedObjects(cardObjectName)

            ' Joins the key values with a comma only once some text has been built, so no leading
            ' comma appears. For example, keys 12 and 3 give "12,3".
            Dim keyStr As New Text.StringBuilder
            For Each key As String In eventObject.Configuration.KeyFields
                If Not Util.IsBlank(keyStr.ToString()) Then keyStr.Append(",")
                keyStr.Append(eventObject.Item(key).ToString)
            Next
            boardConfiguration.BoardId = keyStr.ToString

            ' Finds the saved card order for this settings name and board id. Single quotes are
            ' doubled so both values fit inside SQL string literals, for example O'Hara becomes
            ' O''Hara.
            Dim eventStateObject As New EntityObject("UX_KANBANSETTINGSORDERS", "DF_KANBANSETTINGS='" & Replace(boardConfiguration.KanbanSettings.KanbanSettingsName, "'", "''") & "' AND DF_ITEMID='" & Replace(boardConfiguration.BoardId, "'", "''") & "'", eventObject.ConfToken)
            ' IsNew means no row matched, and BoardOrder then stays Nothing.
            If Not eventStateObject.IsNew Then boardConfiguration.BoardOrder = eventStateObject.Item("VL_CARDS").ToString

            ' cardFilter is what GetDataView receives, while cardWhere starts from the
            ' collection's own Where and is only stored in FilterObjectWhere.
            Dim cardFilter As String = String.Empty
            Dim cardOrder As String = String.Empty
            Dim cardWhere As String = cardObjectCollection.Where

            ' A saved search applies only when both searchId and filterValues are given. Its
            ' UX_SEARCH row is read by Guid_ID, and its CM_TLE value is passed to GetSearchWhere.
            If Not Util.IsBlank(searchId) AndAlso Not filterValues Is Nothing Then
                Dim searchObject As New EntityObject("UX_SEARCH", "Guid_ID=" & SQLUtilities.FormatField(GetType(String), searchId, 0, True, True, String.Empty), ConfToken)
                cardFilter = Filtering.Search.GetSearchWhere(CStr(searchId), searchObject.Item("CM_TLE").ToString(), filterValues, cardObjectCollection.Name, ConfToken.UserSecurity.UserId)
                ' The search clause becomes cardFilter alone, but it is ANDed onto cardWhere. For
                ' example, Where "A=1" and search "B=2" give cardWhere "(A=1) AND (B=2)" and
                ' cardFilter "B=2".
                If Not Util.IsBlank(cardFilter) Then
                    If Util.IsBlank(cardWhere) Then
                        cardWhere = cardFilter
                    Else
                        cardWhere = "(" & cardWhere & ") AND (" & cardFilter & ")"
                    End If
                End If
            End If
            ' AdditionalWhere is added to both clauses. Continuing the example with "C=3",
            ' cardWhere becomes "(A=1) AND (B=2) AND (C=3)" and cardFilter becomes "B=2 AND
            ' (C=3)".
            If Not Util.IsBlank(AdditionalWhere) Then
                If Util.IsBlank(cardWhere) Then
                    cardWhere = AdditionalWhere
                Else
                    cardWhere &= " AND (" & AdditionalWhere & ")"
                End If

                If Util.IsBlank(cardFilter) Then
                    cardFilter = AdditionalWhere
                Else
                    cardFilter &= " AND (" & AdditionalWhere & ")"
                End If
            End If

            '=====================================================================================================================
            'Setting Cards orders
            '=====================================================================================================================
            If Not Util.IsBlank(boardConfiguration.KanbanSettings.SettingOrders) Then
                ' Builds the order clause as each quoted OrderField followed by its OrderType,
                ' with Constants.FieldsSeparator between entries but not after the entry that is
                ' the list's Last. For example, Due with " ASC" and Prio with " DESC" give "Due"
                ' ASC, the separator, then "Prio" DESC.
                For Each order As KanbanSettingOrdersHelper In boardConfiguration.KanbanSettings.SettingOrders
                    If order Is boardConfiguration.KanbanSettings.SettingOrders.Last Then
                        cardOrder &= """" & order.OrderField & """" & order.OrderType
                    Else
                        cardOrder &= """" & order.OrderField & """" & order.OrderType & Constants.FieldsSeparator
                    End If
                Next
            End If

            ' Toolbar buttons are built from the card collection only when the module defines a
            ' toolbar.
            If Not module_.Toolbar Is Nothing AndAlso Not cardObjectCollection Is Nothing Then
                boardConfiguration.Buttons = cardObjectCollection.GetToolBar(module_.Toolbar, Nothing)
            End If
            boardConfiguration.FilterObjectName = cardObjectCollection.Name
            boardConfiguration.FilterObjectWhere = cardWhere
            ' Filter settings load only for a named collection; otherwise an empty collection is
            ' returned, so the field is never Nothing.
            boardConfiguration.SearchSettings = If(Not Util.IsBlank(cardObjectCollection.Name), List.LoadFilters(cardObjectCollection.Name), New Objects.Settings.SearchSettingsCollection)
            boardConfiguration.SavedSearches = List.LoadUserSavedSearches(cardObjectCollection.Name)
            ' Cards are loaded from CardViewName with the search or extra filter and the
            ' configured sort; the stored cardWhere is not used here.
            boardConfiguration.Cards = SQLUtilities.DataTableToList(cardObjectCollection.GetDataView(boardConfiguration.KanbanSettings.CardViewName, 0, 5000, cardFilter, cardOrder), ConfToken)

            '=====================================================================================================================
            'Setting Cards data
            '=====================================================================================================================
            boardConfiguration.Defaults = cardObjectCollection.ParentDefaults
            ' Title and description are filled by parsing the translated templates against the
            ' event entity, so they can show values of the board record.
            boardConfiguration.Title = eventObject.ParseString(boardConfiguration.KanbanSettings.BoardTitleTemplate, False)
            boardConfiguration.Descrip = eventObject.ParseString(boardConfiguration.KanbanSettings.BoardDescripTemplate, False)

            ' Viewers are fetched only when the module has ModuleViewers set. The call receives
            ' the original ObjectName and the normalized ObjectWhere, not the resolved event
            ' object.
            If Not Util.IsBlank(module_) AndAlso module_.ModuleViewers Then
                Dim viewersValue As BaseCollection = Page.GetSetModuleViewers(ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere, False)
                boardConfiguration.CurrentViewers = New BaseCollection
                boardConfiguration.CurrentViewers = viewersValue
            End If

            Return boardConfiguration
        Catch ex As Exception
            ' Any failure above, including the configuration exceptions thrown here, is passed on
            ' through ThrowLocalizedException with High severity.
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.High, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the cards of one column through the same module, settings and event entity steps as
    ''' GetKanban. It skips columns, board id, toolbar, search data, titles and viewers, and it
    ''' throws instead of returning early when the card collection is missing.
    ''' </summary>
    Public Shared Function GetKanbanColumn(ObjectName As String, ObjectWhere As String, ModuleName As String, AdditionalWhere As String, ColumnId As String, ByVal searchId As Object, filterValues() As filterHelper) As KanbanHelper
        Try
            Dim boardConfiguration As New KanbanHelper

            ' Same module lookup as GetKanban; a module with no kanban settings name stops the
            ' call.
            Dim module_ As ModuleDefinition = ConfToken.EnvironmentSettings.GetModule(ModuleName)

            If General.Util.IsBlank(module_.KanbanSettingsName) Then Throw New LocalizedException("Cannot get kanban configuration.", LocalizedException.SeverityTypes.High, Nothing)

            boardConfiguration.KanbanSettings = LoadKanbanSetting(module_.KanbanSettingsName)

            '=====================================================================================================================
            'Tryng to get board value 
            '=====================================================================================================================
            Dim boardObjectName As String = ObjectName
            ' Collection objects are swapped for their DefaultChild here too, so parsing runs
            ' against a single entity.
            If Not General.Util.IsBlank(ObjectName) Then
                If ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then boardObjectName = ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
            End If
            If ObjectWhere Is Nothing Then ObjectWhere = String.Empty

            '=====================================================================================================================
            'Loading board element
            '=====================================================================================================================
            Dim eventObjectName As String = module_.ObjectName
            Dim eventObjectFilter As String = module_.ObjectFilter

            ' Both module ObjectName and ObjectFilter are required before placeholders and markers
            ' are resolved.
            If General.Util.IsBlank(eventObjectName) OrElse General.Util.IsBlank(eventObjectFilter) Then Throw New LocalizedException("Cannot get kanban configuration.", LocalizedException.SeverityTypes.High, Nothing)
            If eventObjectName.ToLower = Constants.BaseObjectPlaceHolder Then eventObjectName = boardObjectName
            If eventObjectFilter.ToLower = Constants.BaseWherePlaceHolder Then eventObjectFilter = ObjectWhere
            ' Markers are resolved from the board entity when there is one, or else from the
            ' user's default variables, as in GetKanban.
            If eventObjectName.Contains(Constants.ParseStartPattern) OrElse eventObjectFilter.Contains(Constants.ParseStartPattern) Then
                If Not General.Util.IsBlank(boardObjectName) Then
                    Dim baseObject As New EntityObject(boardObjectName, ObjectWhere, ConfToken)

                    If eventObjectName.Contains(Constants.ParseStartPattern) Then eventObjectName = baseObject.ParseString(eventObjectName, False)
                    If eventObjectFilter.Contains(Constants.ParseStartPattern) Then eventObjectFilter = baseObject.ParseString(eventObjectFilter, False)
                Else
                    If eventObjectName.Contains(Constants.ParseStartPattern) Then eventObjectName = ConfToken.UserSecurity.ParseDefaultVars(eventObjectName)
                    If eventObjectFilter.Contains(Constants.ParseStartPattern) Then eventObjectFilter = ConfToken.UserSecurity.ParseDefaultVars(eventObjectFilter)
                End If
            End If

            ' The card collection is taken from this entity's related objects.
            Dim eventObject As New EntityObject(eventObjectName, eventObjectFilter, ConfToken)

            '=====================================================================================================================
            'Loading cards
            '=====================================================================================================================
            Dim cardObjectName As String = ConfToken.ObjectsConfiguration(boardConfiguration.KanbanSettings.CardObjectName).ParentName

            ' Unlike GetKanban, a missing card relation is an error here, since there are no
            ' columns to return.
            If Not eventObject.RelatedObjects.ContainsKey(cardObjectName) Then
                Throw New LocalizedException("Data not found. View: " & boardConfiguration.KanbanSettings.ColumnViewName & ", Entity:" & eventObject.Name, LocalizedException.SeverityTypes.High, Nothing)
            End If

            Dim cardObjectCollection As EntityCollection = eventObject.RelatedObjects(cardObjectName)
            ' The card object's settings supply the table name that qualifies the column filter
            ' field.
            Dim cardObjectSettings As Settings.ObjectSettings = ConfToken.ObjectsConfiguration(boardConfiguration.KanbanSettings.CardObjectName)

            ' Limits cards to one column, with quotes in ColumnId doubled. For example, table T,
            ' field STATUS and id O'Neil give T.STATUS='O''Neil'.
            Dim cardFilter As String = cardObjectSettings.TableName & "." & boardConfiguration.KanbanSettings.CardColumnIdField & "='" & Replace(ColumnId, "'", "''") & "'"
            Dim cardOrder As String = String.Empty

            ' The saved search clause is appended in parentheses after the column filter, using
            ' the same UX_SEARCH lookup as GetKanban.
            If Not Util.IsBlank(searchId) AndAlso Not filterValues Is Nothing Then
                Dim searchObject As New EntityObject("UX_SEARCH", "Guid_ID=" & SQLUtilities.FormatField(GetType(String), searchId, 0, True, True, String.Empty), ConfToken)
                If Util.IsBlank(cardFilter) Then
                    cardFilter = Filtering.Search.GetSearchWhere(CStr(searchId), searchObject.Item("CM_TLE").ToString(), filterValues, cardObjectCollection.Name, ConfToken.UserSecurity.UserId)
                Else
                    Dim searchWhere As String = Filtering.Search.GetSearchWhere(CStr(searchId), searchObject.Item("CM_TLE").ToString(), filterValues, cardObjectCollection.Name, ConfToken.UserSecurity.UserId)
                    If Not Util.IsBlank(searchWhere) Then cardFilter &= " AND (" & searchWhere & ")"
                End If
            End If
            ' AdditionalWhere is appended to the column filter the same way.
            If Not Util.IsBlank(AdditionalWhere) Then
                If Util.IsBlank(cardFilter) Then
                    cardFilter = AdditionalWhere
                Else
                    cardFilter &= " AND (" & AdditionalWhere & ")"
                End If
            End If

            '=====================================================================================================================
            'Setting Cards orders
            '=====================================================================================================================
            If Not Util.IsBlank(boardConfiguration.KanbanSettings.SettingOrders) Then
                ' Same order clause as GetKanban, so one column's reload sorts its cards the same
                ' way the full board does.
                For Each order As KanbanSettingOrdersHelper In boardConfiguration.KanbanSettings.SettingOrders
                    If order Is boardConfiguration.KanbanSettings.SettingOrders.Last Then
                        cardOrder &= """" & order.OrderField & """" & order.OrderType
                    Else
                        cardOrder &= """" & order.OrderField & """" & order.OrderType & Constants.FieldsSeparator
                    End If
                Next
            End If

            ' Uses the same card view as the full board, so the returned rows share GetKanban's
            ' card layout.
            boardConfiguration.Cards = SQLUtilities.DataTableToList(cardObjectCollection.GetDataView(boardConfiguration.KanbanSettings.CardViewName, 0, 5000, cardFilter, cardOrder), ConfToken)

            Return boardConfiguration
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.High, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Runs GETKANBANSETTING on the SysDB connection with the settings name and maps the first
    ''' result row onto a KanbanSettingsHelper. Any further rows are ignored. With no row, Rows(0)
    ''' throws, and that reaches the caller's Catch.
    ''' </summary>
    Private Shared Function LoadKanbanSetting(KanbanSettingsName As String) As KanbanSettingsHelper
        ' One translator serves all the translated fields of this row.
        Dim trans As New Translator

        Dim kanbanSetting As New KanbanSettingsHelper
        Dim dt_kanbanSetting As New DataTable
        Dim dmSett As DataManager = New DataManager(ConfToken.UserSecurity.ConnectionStrings(Constants.SysDB))
        Dim oParamSETT As New BaseCollection
        oParamSETT.Add("KanbanSettingsName", KanbanSettingsName)

        dmSett.ExecuteStoredResult(Constants.GETKANBANSETTING, oParamSETT, dt_kanbanSetting)
        kanbanSetting.KanbanSettingsName = dt_kanbanSetting.Rows(0)("KanbanSettingsName").ToString
        ' Templates go through TranslateMarker, so they are already localized before callers parse
        ' them.
        kanbanSetting.BoardTitleTemplate = trans.TranslateMarker(dt_kanbanSetting.Rows(0)("BoardTitleTemplate").ToString)
        kanbanSetting.BoardDescripTemplate = trans.TranslateMarker(dt_kanbanSetting.Rows(0)("BoardDescripTemplate").ToString)
        kanbanSetting.BoardObjectName = dt_kanbanSetting.Rows(0)("BoardObjectName").ToString
        kanbanSetting.ColumnViewName = dt_kanbanSetting.Rows(0)("ColumnViewName").ToString
        kanbanSetting.ColumnDescripField = dt_kanbanSetting.Rows(0)("ColumnDescripField").ToString
        kanbanSetting.ColumnIdField = dt_kanbanSetting.Rows(0)("ColumnIdField").ToString
        kanbanSetting.ColumnCssClassField = dt_kanbanSetting.Rows(0)("ColumnCssClassField").ToString
        kanbanSetting.ColumnIconIdField = dt_kanbanSetting.Rows(0)("ColumnIconIdField").ToString
        kanbanSetting.CardObjectName = dt_kanbanSetting.Rows(0)("CardObjectName").ToString
        kanbanSetting.CardViewName = dt_kanbanSetting.Rows(0)("CardViewName").ToString
        kanbanSetting.CardIdField = dt_kanbanSetting.Rows(0)("CardIdField").ToString
        kanbanSetting.CardColumnIdField = dt_kanbanSetting.Rows(0)("CardColumnIdField").ToString
        kanbanSetting.CardDescripField = dt_kanbanSetting.Rows(0)("CardDescripField").ToString
        kanbanSetting.CardContentTemplate = trans.TranslateMarker(dt_kanbanSetting.Rows(0)("CardContentTemplate").ToString)
        kanbanSetting.onChangeColumnProcess = dt_kanbanSetting.Rows(0)("onChangeColumnProcess").ToString
        kanbanSetting.onCardClick = dt_kanbanSetting.Rows(0)("onCardClick").ToString
        kanbanSetting.EndBoxLastState = dt_kanbanSetting.Rows(0)("EndBoxLastState").ToString
        kanbanSetting.EndBoxProcess = dt_kanbanSetting.Rows(0)("EndBoxProcess").ToString
        ' EndBoxText uses Translate, not TranslateMarker like the templates.
        kanbanSetting.EndBoxText = trans.Translate(dt_kanbanSetting.Rows(0)("EndBoxText").ToString)
        kanbanSetting.EndBoxIconName = dt_kanbanSetting.Rows(0)("EndBoxIconName").ToString
        kanbanSetting.EndBoxCssClass = dt_kanbanSetting.Rows(0)("EndBoxCssClass").ToString

        ' Sort rows come from a separate stored procedure keyed by the same settings name.
        kanbanSetting.SettingOrders = LoadKanbanSettingOrders(KanbanSettingsName)

        Return kanbanSetting
    End Function

    ''' <summary>
    ''' Runs GETKANBANSETTINGSORDER on the SysDB connection and turns each result row into a
    ''' KanbanSettingOrdersHelper, in result order. No rows give an empty list.
    ''' </summary>
    Private Shared Function LoadKanbanSettingOrders(KanbanSettingsName As String) As List(Of KanbanSettingOrdersHelper)
        Dim dt_kanbanSettingOrders As New DataTable
        Dim orders As New List(Of KanbanSettingOrdersHelper)
        Dim dmSett As DataManager = New DataManager(ConfToken.UserSecurity.ConnectionStrings(Constants.SysDB))
        Dim oParamSETT As New BaseCollection
        oParamSETT.Add("KanbanSettingsName", KanbanSettingsName)

        dmSett.ExecuteStoredResult(Constants.GETKANBANSETTINGSORDER, oParamSETT, dt_kanbanSettingOrders)

        For Each row As DataRow In dt_kanbanSettingOrders.Rows()
            ' Order receives the text of the Order column and relies on Visual Basic's implicit
            ' String-to-Integer conversion, which throws on text that is not numeric.
            orders.Add(New KanbanSettingOrdersHelper With {
                       .OrderField = row("OrderField").ToString,
                       .OrderType = row("OrderType").ToString,
                       .Order = row("Order").ToString
                       })
        Next

        Return orders
    End Function
End Class
