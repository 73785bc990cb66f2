Imports System.Data.Common
Imports OBRIVIA.Utilities.SQL
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web
Imports OBRIVIA.Environment
Imports OBRIVIA.Security
Imports App.Strings

''' <summary>
''' Thin static facade over the environment's MasterTable class. Each public method builds a fresh
''' MasterTable for the named table with the current user's security from GlobalVars.ConfToken,
''' performs one operation, and routes any exception through
''' LocalizedException.ThrowLocalizedException. No state is kept between calls.
''' </summary>
Public Class MasterTable

	''' <summary>
	''' Returns the settings that a MasterTable built for TableName and the current user's security
	''' reports.
	''' </summary>
	Public Shared Function GetSettings(TableName As String) _
		As OBRIVIA.Environment.MasterTable.MasterTableSettings
		Dim retVal As OBRIVIA.Environment.MasterTable.MasterTableSettings
		Try
			Dim MasterTable As New OBRIVIA.Environment.MasterTable(TableName, GlobalVars.ConfToken.UserSecurity)
			retVal = MasterTable.GetSettings
		Catch ex As Exception
			' Any failure, including one from the MasterTable constructor, goes to
			' ThrowLocalizedException; if that call returns instead of throwing, retVal keeps its
			' default of Nothing.
			LocalizedException.ThrowLocalizedException(ex)
		End Try
		Return retVal
	End Function

	''' <summary>
	''' Returns the MasterTable's rows for TableName, each row as a BaseCollection.
	''' </summary>
	Public Shared Function GetTableData(TableName As String) _
		As List(Of BaseCollection)
		Dim retVal As List(Of BaseCollection)
		Try
			Dim MasterTable As New OBRIVIA.Environment.MasterTable(TableName, GlobalVars.ConfToken.UserSecurity)
			retVal = MasterTable.GetData
		Catch ex As Exception
			LocalizedException.ThrowLocalizedException(ex)
		End Try
		Return retVal
	End Function

	''' <summary>
	''' Inserts one row built from values; the caller receives the collection that
	''' MasterTable.Insert fills.
	''' </summary>
	Public Shared Function Insert(TableName As String, values As OBRIVIA.Utilities.General.KeyValuePairs()) _
		As OBRIVIA.Utilities.General.BaseCollection
		Dim retVal As OBRIVIA.Utilities.General.BaseCollection
		Try
			' Created empty here and populated by MasterTable.Insert through its second argument.
			Dim response As New OBRIVIA.Utilities.General.BaseCollection
			Dim MasterTable As New OBRIVIA.Environment.MasterTable(TableName, GlobalVars.ConfToken.UserSecurity)
			' The pairs are first turned into MasterTableProperties keyed by column name.
			MasterTable.Insert(ConvertPairs2Props(values), response)
			retVal = response
		Catch ex As Exception
			LocalizedException.ThrowLocalizedException(ex)
		End Try
		Return retVal
	End Function


	''' <summary>
	''' keys select the rows to change and values carry the new column values; each array is
	''' converted on its own, so a column name may appear in both.
	''' </summary>
	Public Shared Function Update(TableName As String, keys As OBRIVIA.Utilities.General.KeyValuePairs(),
	                              values As OBRIVIA.Utilities.General.KeyValuePairs()) _
		As OBRIVIA.Utilities.General.BaseCollection
		Dim retVal As OBRIVIA.Utilities.General.BaseCollection
		Try
			Dim response As New OBRIVIA.Utilities.General.BaseCollection
			Dim MasterTable As New OBRIVIA.Environment.MasterTable(TableName, GlobalVars.ConfToken.UserSecurity)
			' As in Insert, the response collection is filled by the MasterTable call rather than
			' returned from it.
			MasterTable.Update(ConvertPairs2Props(keys), ConvertPairs2Props(values), response)
			retVal = response
		Catch ex As Exception
			LocalizedException.ThrowLocalizedException(ex)
		End Try
		Return retVal
	End Function

	''' <summary>
	''' Returns the Boolean result of MasterTable.Delete for the rows matched by keys.
	''' </summary>
	Public Shared Function Delete(TableName As String, keys As OBRIVIA.Utilities.General.KeyValuePairs()) _
		As Boolean
		Dim retVal As Boolean
		Try
			Dim MasterTable As New OBRIVIA.Environment.MasterTable(TableName, GlobalVars.ConfToken.UserSecurity)
			retVal = MasterTable.Delete(ConvertPairs2Props(keys))
		Catch ex As Exception
			LocalizedException.ThrowLocalizedException(ex)
		End Try
		Return retVal
	End Function

	''' <summary>
	''' Turns key/value pairs into MasterTableProperties, one MasterTableProperty per pair, whose
	''' name and value come from Key and Value and which is stored under Key. Pairs are added in
	''' array order, and an empty array gives an empty collection. For example, pairs (Code, "A1")
	''' and (Name, "Alpha") give two properties named Code and Name.
	''' </summary>
	Private Shared Function _
		ConvertPairs2Props(values As OBRIVIA.Utilities.General.KeyValuePairs()) _
		As OBRIVIA.Environment.MasterTable.MasterTableProperties
		Dim props As New OBRIVIA.Environment.MasterTable.MasterTableProperties
		For Each pair As OBRIVIA.Utilities.General.KeyValuePairs In values
			Dim prop As New OBRIVIA.Environment.MasterTable.MasterTableProperty
			prop.name = pair.Key
			prop.value = pair.Value
			props.Add(pair.Key, prop)
		Next
		Return props
	End Function

End Class

Public Class Html
	''' <summary>
	''' Serializable result of GetHTML. The three HTML properties translate markers when assigned,
	''' so their values read back already translated; CssText and ScriptText are stored as given.
	''' </summary>
	<Serializable> Public Class HtmlHelper
		''' <summary>
		''' The backing field is public, so writing it directly skips the translation done in the
		''' setter.
		''' </summary>
		Public _HtmlText As String

		Public Property HtmlText() As String
			Get
				Return _HtmlText
			End Get
			Set(ByVal value As String)
				' A new Translator is created on each assignment, and the result of
				' TranslateMarker replaces the raw value.
				Dim translator As New OBRIVIA.Localization.Translator
				_HtmlText = translator.TranslateMarker(value)
			End Set
		End Property

		Public _HtmlHeader As String
		Public Property HtmlHeader() As String
			Get
				Return _HtmlHeader
			End Get
			Set(ByVal value As String)
				Dim translator As New OBRIVIA.Localization.Translator
				_HtmlHeader = translator.TranslateMarker(value)
			End Set
		End Property

		Public _HtmlFooter As String
		Public Property HtmlFooter() As String
			Get
				Return _HtmlFooter
			End Get
			Set(ByVal value As String)
				Dim translator As New OBRIVIA.Localization.Translator
				_HtmlFooter = translator.TranslateMarker(value)
			End Set
		End Property

		Public CssText As String
		Public ScriptText As String
		Public Buttons As OBRIVIA.Environment.ModuleToolbar
	End Class

	''' <summary>
	''' Resolves the module definition for the object, module and page, then fills an HtmlHelper
	''' with its HTML text, header, footer, CSS, script and toolbar. Placeholders are resolved in up
	''' to two passes: first against the entity record or the user's default variables, then against
	''' the optional Defaults pairs.
	''' </summary>
	Public Shared Function GetHTML(ObjectName As String, ObjectWhere As String, ModuleName As String,
	                               PageName As String, Optional Defaults As KeyValuePairs() = Nothing) _
		As HtmlHelper
		Dim retVal As HtmlHelper
		Try
			' When ObjectName is configured as a collection, its DefaultChild is loaded instead,
			' and that child name is also the one used to look up the module.
			Dim loadObjectName As String = ObjectName
			If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(
				ObjectName).IsCollection Then
				loadObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
			End If
			Dim moduleInfo As ModuleDefinition = Utils.GetModuleInfo(loadObjectName, ObjectWhere, ModuleName, PageName, Nothing)

			Dim response As New HtmlHelper

			' Only when both an object and a where clause are given is the entity record loaded;
			' each template then goes through its ParseString, and the toolbar is built through
			' GetToolBar.
			If Not Util.IsBlank(loadObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
				Dim oEntityObject As New OBRIVIA.Objects.EntityObject(loadObjectName, ObjectWhere,
				                                                      GlobalVars.ConfToken)
				' Because these three assignments go through the property setters, marker
				' translation runs on the already parsed text.
				response.HtmlText = oEntityObject.ParseString(moduleInfo.HTMLText, False)
				response.HtmlHeader = oEntityObject.ParseString(moduleInfo.Header, False)
				response.HtmlFooter = oEntityObject.ParseString(moduleInfo.Footer, False)
				response.CssText = oEntityObject.ParseString(moduleInfo.CssText, False)
				response.ScriptText = oEntityObject.ParseString(moduleInfo.ScriptText, False)
				If Not Util.IsBlank(moduleInfo.Toolbar) Then
					response.Buttons = oEntityObject.GetToolBar(moduleInfo.Toolbar, Nothing)
				End If
			Else
				' Without an entity, each template is copied unchanged and passed to the user's
				' ParseDefaultVars only if it contains the marker from StringTable.GetText016.
				' These Contains calls need the module's text fields to be non-Nothing.
				response.HtmlText = moduleInfo.HTMLText
				If response.HtmlText.Contains(StringTable.GetText016()) Then _
					response.HtmlText = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(response.HtmlText)
				response.HtmlHeader = moduleInfo.Header
				If response.HtmlHeader.Contains(StringTable.GetText016()) Then _
					response.HtmlHeader = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(response.HtmlHeader)
				response.HtmlFooter = moduleInfo.Footer
				If response.HtmlFooter.Contains(StringTable.GetText016()) Then _
					response.HtmlFooter = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(response.HtmlFooter)
				response.CssText = moduleInfo.CssText
				If response.CssText.Contains(StringTable.GetText016()) Then _
					response.CssText = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(response.CssText)
				response.ScriptText = moduleInfo.ScriptText
				If response.ScriptText.Contains(StringTable.GetText016()) Then _
					response.ScriptText = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(response.ScriptText)
				If Not Util.IsBlank(moduleInfo.Toolbar) Then
					' In this branch the toolbar comes straight from moduleInfo.Toolbar, not
					' through GetToolBar.
					response.Buttons = moduleInfo.Toolbar
				End If
			End If

			' The Defaults pass runs after either branch and sees the text left by the earlier
			' parsing. Each part is reparsed only if it still contains the marker.
			If Not Util.IsBlank(Defaults) Then
				If response.HtmlText.Contains(StringTable.GetText016()) Then _
					response.HtmlText = Utils.ParseTextWithDefaults(response.HtmlText,
					                                                Defaults)
				If response.HtmlHeader.Contains(StringTable.GetText016()) Then _
					response.HtmlHeader = Utils.ParseTextWithDefaults(response.HtmlHeader,
					                                                  Defaults)
				If response.HtmlFooter.Contains(StringTable.GetText016()) Then _
					response.HtmlFooter = Utils.ParseTextWithDefaults(response.HtmlFooter,
					                                                  Defaults)
				If response.CssText.Contains(StringTable.GetText016()) Then _
					response.CssText = Utils.ParseTextWithDefaults(response.CssText,
					                                               Defaults)
				If response.ScriptText.Contains(StringTable.GetText016()) Then _
					response.ScriptText = Utils.ParseTextWithDefaults(response.ScriptText,
					                                                  Defaults)
			End If

			retVal = response
		Catch ex As Exception
			' Unlike MasterTable, errors here are raised with Exception severity and a Nothing
			' third argument.
			LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exception, Nothing)
		End Try
		Return retVal
	End Function

End Class

Public Class Network

       ''' <summary>
       ''' Serializable graph result: node rows and edge rows, each row a BaseCollection.
       ''' </summary>
       <Serializable> Public Class NetworkHelper

           Public Nodes As List(Of BaseCollection)

           Public Edges As List(Of BaseCollection)

       End Class

       ''' <summary>
       ''' Works in two modes. Without Details, a stored procedure on the connection named by
       ''' StringTable.GetText022 returns node and edge tables for the object. With Details, a node
       ''' is built for each related object of type ObjectName under the parent entity, and each
       ''' node is joined to ParentId by an edge.
       ''' </summary>
       Public Shared Function GetData(ObjectName As String, ObjectWhere As String, ModuleName As String,
                                  Details As Boolean,
                                  ParentId As Integer,
                                  MaxId As Integer, ParentObjectName As String, ParentObjectWhere As String) _
           As NetworkHelper
           Dim retVal As NetworkHelper
           Try
               Dim response As New NetworkHelper
               Dim ds As New DataSet
               Dim oDataManager As New DataManager(StringTable.GetText022(), False, Nothing)
               If Not Details Then
                   Dim sqlData As New BaseCollection
                   sqlData.Add(StringTable.GetText033(), ObjectName)
                   sqlData.Add(StringTable.GetText365(), ObjectWhere)
                   ' MaxId is passed to the procedure together with the object name and where
                   ' clause.
                   sqlData.Add(StringTable.LookupString692(), MaxId)
                   ' The procedure's result sets are loaded into ds, and the node and edge tables
                   ' are then read from ds by name and converted to lists.
                   oDataManager.ExecuteStoredResult(StringTable.LookupString693(), sqlData, ds, StringTable.LookupString694())
                   oDataManager.Close()
                   response.Nodes = SQLUtilities.DataTableToList(ds.Tables(StringTable.LookupString695()),GlobalVars.ConfToken)
                   response.Edges = SQLUtilities.DataTableToList(ds.Tables(StringTable.LookupString696()),GlobalVars.ConfToken)
               Else
                   Dim nodes As New List(Of BaseCollection)
                   Dim edges As New List(Of BaseCollection)
                   ' New ids start just after MaxId. For example, MaxId 10 with three related
                   ' objects gives node ids 11, 12 and 13, each with an edge from ParentId.
                   Dim idCount As Integer = MaxId + 1
                   ' The parent entity is loaded from ParentObjectName and ParentObjectWhere;
                   ' RelatedObjects(ObjectName) supplies the items that become nodes.
                   Dim relatedObjects As OBRIVIA.Objects.EntityCollection = New OBRIVIA.Objects.EntityObject(ParentObjectName, ParentObjectWhere, GlobalVars.ConfToken).RelatedObjects(ObjectName)
                   For Each oItem As OBRIVIA.Objects.EntityObject In relatedObjects

                       Dim node As New BaseCollection
                       ' A node holds its generated id and the related entity's description, name
                       ' and where clause.
                       node.Add(StringTable.LookupString697(), idCount)
                       node.Add(StringTable.LookupString462(), oItem.Description)
                       node.Add(StringTable.GetText163(), oItem.Name)
                       node.Add(StringTable.LookupString698(), oItem.Where)
                       nodes.Add(node)

                       Dim edge As New BaseCollection
                       ' The edge runs from ParentId to the id just given to the node.
                       edge.Add(StringTable.LookupString699(), ParentId)
                       edge.Add(StringTable.LookupString700(), idCount)
                       edges.Add(edge)

                       ' Incremented only after both node and edge have used idCount, so each pair
                       ' shares one id.
                       idCount += 1
                   Next
                   response.Nodes = nodes
                   response.Edges = edges
               End If
               retVal = response
           Catch ex As Exception
               LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exception, Nothing)
           End Try
           Return retVal
       End Function

   End Class

Public Class Funnel

       ''' <summary>
       ''' Data holds FunnelData items; Options is the module's JSON options string, passed on
       ''' unchanged.
       ''' </summary>
       <Serializable> Public Class FunnelHelper

           Public Data As ArrayList 'Data array

           Public Options As String

       End Class

       ''' <summary>
       ''' One funnel segment, filled from result columns matched by lower-cased name.
       ''' </summary>
       <Serializable> Public Class FunnelData

           Public label As String

           Public value As Decimal

           Public backgroundColor As String

       End Class

       ''' <summary>
       ''' Resolves a collection to its DefaultChild as Html.GetHTML does, loads the module, and
       ''' builds the segment list through GetArray. An entity is passed only when both an object
       ''' and a where clause are given.
       ''' </summary>
       Public Shared Function GetHTML(ObjectName As String, ObjectWhere As String, AdditionalWhere As String, ModuleName As String, PageName As String) _
As FunnelHelper
           Dim retVal As FunnelHelper
           Try
               Dim loadObjectName As String = ObjectName
               If Not Util.IsBlank(ObjectName) AndAlso GlobalVars.ConfToken.ObjectsConfiguration(
                   ObjectName).IsCollection Then
                   loadObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
               End If

               Dim moduleInfo As ModuleDefinition = Utils.GetModuleInfo(loadObjectName, ObjectWhere, ModuleName, PageName, Nothing)

               Dim response As New FunnelHelper


               If Not Util.IsBlank(loadObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
                   Dim oEntityObject As New OBRIVIA.Objects.EntityObject(loadObjectName, ObjectWhere,
                                                                         GlobalVars.ConfToken)
                   response.Data = GetArray(oEntityObject, moduleInfo, AdditionalWhere)
               Else
                   ' With Nothing, GetArray uses the SQL and object filter without entity parsing.
                   response.Data = GetArray(Nothing, moduleInfo, AdditionalWhere)
               End If
               response.Options = moduleInfo.JsonOptions
               retVal = response
           Catch ex As Exception
               LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Exception, Nothing)
           End Try
           Return retVal
       End Function

       ''' <summary>
       ''' Builds the segment list by running the module's SQLSentence after entity parsing and
       ''' filtering. Blank SQL gives an empty list and opens no connection.
       ''' </summary>
       Private Shared Function GetArray(oEntity As OBRIVIA.Objects.EntityObject, oMod As ModuleDefinition, AdditionalWhere As String) As ArrayList

           Dim retVal As ArrayList

           Dim sql As String = oMod.SQLSentence
           ' objFilter starts from StringTable.GetText002 and is replaced only when the module
           ' defines an ObjectFilter.
           Dim objFilter As String = StringTable.GetText002()
           Dim oDataTable As DataTable
           Dim oDataManager As DataManager = Nothing

           Dim response As New ArrayList
           Try
               If Util.IsBlank(sql) Then
                   retVal = response
                   ' Exit Try jumps past the block; Finally still runs, but oDataManager is still
                   ' Nothing there.
                   Exit Try
               End If

               If Not oEntity Is Nothing Then
                   sql = oEntity.ParseString(sql, False)
               End If

               If Not Util.IsBlank(oMod.ObjectFilter) Then
                   If Not oEntity Is Nothing Then
                       objFilter = oEntity.ParseString(oMod.ObjectFilter, False)
                   Else
                       objFilter = oMod.ObjectFilter
                   End If
               End If
               ' The object filter is appended first and AdditionalWhere second, both through
               ' AddWhere with True.
               If Not Util.IsBlank(objFilter) Then _
                   sql = SQLUtilities.AddWhere(sql, objFilter, True)

               If Not Util.IsBlank(AdditionalWhere) Then _
                   sql = SQLUtilities.AddWhere(sql, AdditionalWhere, True)

               ' The module's ConnStringID selects the connection for the query.
               oDataManager = New DataManager(oMod.ConnStringID, False, Nothing)

               oDataTable = oDataManager.DataTable(sql, Nothing)
               ' A query with no rows leaves the list empty.
               If oDataTable.Rows.Count > 0 Then
                   For Each oRow As DataRow In oDataTable.Rows
                       Dim oData As New FunnelData
                       For Each oColumn As DataColumn In oDataTable.Columns
                           ' Column names are lower-cased before matching. Columns that match none
                           ' of the cases are ignored, and a field with no matching column keeps
                           ' its default of Nothing or 0.
                           Select Case oColumn.ToString.ToLower
                               Case StringTable.LookupString462()
                                   oData.label = oRow(oColumn).ToString
                               Case StringTable.GetText058()
                                   ' Decimal.Parse uses the current culture. A non-numeric value,
                                   ' or DBNull (whose ToString is empty), throws FormatException,
                                   ' which the Catch below wraps.
                                   oData.value = Decimal.Parse(oRow(oColumn).ToString)
                               Case StringTable.LookupString701()
                                   oData.backgroundColor = oRow(oColumn).ToString
                           End Select
                       Next
                       response.Add(oData)
                   Next
               End If

               retVal = response
           Catch ex As Exception
               ' Any failure is rethrown as a LocalizedException carrying the original exception
               ' and the StringTable.LookupString702 text.
               Throw New LocalizedException(ex, StringTable.LookupString702(), LocalizedException.SeverityTypes.Exception, Nothing)
           Finally
               ' Closes the connection on success or failure once it has been opened.
               If Not oDataManager Is Nothing Then oDataManager.Close()
           End Try
           Return retVal
       End Function

   End Class
