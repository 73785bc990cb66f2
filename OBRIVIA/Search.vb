Imports OBRIVIA.Objects
Imports OBRIVIA.Data
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Security
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL

Namespace OBRIVIA.Objects.Settings

    ''' <summary>A filter of a search: a property of an object, how it filters and the filters that depend on it.</summary>
    <Serializable()>
    Public Class SearchProperty
        Public Property ObjectName As String
        Public Property PropertyName As String
        ''' <summary>The property's form settings; List fills them in for the browser.</summary>
        Public Property Config As ObjectProperty
        ''' <summary>The filter type (searchproperties.filtertype): text, list, an interval (interval, dateinterval, dateintervaloptional, numberinterval, textinterval) or equal.</summary>
        Public Property Type As String
        ''' <summary>The filters that change with this one (ObjectDependantFilterProperty, from Sys_FilterDependencies).</summary>
        Public Property DependingFilterProperties As New ArrayList()
    End Class

    ''' <summary>The filters of a search by object.property (without regard to case), in their order.</summary>
    <Serializable()>
    Public Class SearchPropertyCollection
        Inherits NamedCollection(Of SearchProperty)
    End Class

    ''' <summary>A search of an object, as the browser shows it.</summary>
    <Serializable()>
    Public Class SearchSettings
        Public Property SearchId As String
        Public Property ObjectName As String
        Public Property Name As String
        Public Property Description As String
        Public Property Properties As New SearchPropertyCollection()

        ''' <summary>A copy with a collection of its own of the same filters.</summary>
        Friend Function Copy() As SearchSettings
            Dim result = DirectCast(MemberwiseClone(), SearchSettings)
            result.Properties = New SearchPropertyCollection()
            For Each pair In Properties
                result.Properties.Add(pair.Key, pair.Value)
            Next
            Return result
        End Function
    End Class

    ''' <summary>The searches of an object by search id, in their order.</summary>
    <Serializable()>
    Public Class SearchSettingsCollection
        Inherits NamedCollection(Of SearchSettings)

        Private Const FilterDependencies As String =
            "select [ObjectName], [PropertyName], [DependingObjectName] as [DependantObjectName], [DependingPropertyName] as [DependantPropertyName], " &
            "[SQLComboSentence], [SQLComboFilter], [ConnStringId] from [Sys_FilterDependencies] where [SearchId] = @SearchId and [Active] = 1 order by [Ordering]"

        ''' <summary>A copy whose searches may take other filters without changing these.</summary>
        Public Function Clone() As SearchSettingsCollection
            Dim result As New SearchSettingsCollection()
            For Each pair In Me
                result.Add(pair.Key, pair.Value.Copy())
            Next
            Return result
        End Function

        ''' <summary>The searches of an object (table searches) with their filters and dependencies; none when the user may not view it.</summary>
        Friend Shared Function Load(objectName As String, user As UserSecurity) As SearchSettingsCollection
            Dim result As New SearchSettingsCollection()
            If Not user.GetObjectRights(objectName).CanView Then Return result
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim searches = dm.DataTable("select [searchid], [objectname], [name], [description] from [searches] where [objectname] = @ObjectName order by [ordering], [name]",
                                            New BaseCollection From {{"ObjectName", objectName}})
                If searches Is Nothing Then Throw New LocalizedException(dm.LastException, "The searches of " & objectName & " could not be read.")
                For Each row As DataRow In searches.Rows
                    Dim search As New SearchSettings With {.SearchId = row("searchid").ToString(), .ObjectName = row("objectname").ToString(),
                                                           .Name = row("name").ToString(), .Description = row("description").ToString()}
                    Dim args As New BaseCollection From {{"SearchId", search.SearchId}}
                    Dim dependencies = DependencyReader.Read(Of ObjectDependantFilterProperty)(FilterDependencies, args)
                    Dim filters = dm.DataTable("select [objectname], [propertyname], [filtertype] from [searchproperties] where [searchid] = @SearchId order by [ordering], [propertyname]", args)
                    If filters Is Nothing Then Throw New LocalizedException(dm.LastException, "The filters of " & search.Name & " could not be read.")
                    For Each f As DataRow In filters.Rows
                        Dim prop As New SearchProperty With {.ObjectName = f("objectname").ToString(), .PropertyName = f("propertyname").ToString(), .Type = f("filtertype").ToString()}
                        prop.DependingFilterProperties.AddRange(dependencies.Where(
                            Function(d) String.Equals(d.ObjectName, prop.ObjectName, StringComparison.OrdinalIgnoreCase) AndAlso
                                        String.Equals(d.PropertyName, prop.PropertyName, StringComparison.OrdinalIgnoreCase)).ToList())
                        search.Properties.Add(prop.ObjectName & "." & prop.PropertyName, prop)
                    Next
                    result.Add(search.SearchId, search)
                Next
            End Using
            Return result
        End Function
    End Class

    Partial Public Class ObjectSettings
        ''' <summary>The searches configured for this object, with all their filters; none when the user may not view it.</summary>
        Public Function SearchSettings(userSecurity As UserSecurity) As SearchSettingsCollection
            Return SearchSettingsCollection.Load(ObjectName, userSecurity)
        End Function
    End Class

    ''' <summary>Filter values of a search that a user saved (table savedsearches); Values holds the filters in JSON.</summary>
    <Serializable()>
    Public Class UserSavedSearches
        Public Property Id As String
        Public Property SearchId As String
        Public Property Name As String
        Public Property Values As String
        Public Property Generic As Boolean
    End Class

    ''' <summary>Saved searches by id.</summary>
    <Serializable()>
    Public Class UserSavedSearchesCollection
        Inherits NamedCollection(Of UserSavedSearches)
    End Class
End Namespace

Namespace OBRIVIA.Security
    Partial Public Class UserSecurity
        ''' <summary>A filter of a search is for an administrator, or for a profile that may view the filter's
        ''' object (objectrights) and its property (propertyrights).</summary>
        Public Function CanViewFilterProperty(searchId As String, objectName As String, propertyName As String) As Boolean
            If IsAdministrator Then Return True
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim count = dm.GetValue("select count(*) from (" & Filtering.Search.UserFilters & " and sp.[objectname] = @ObjectName and sp.[propertyname] = @PropertyName) f",
                                        New BaseCollection From {{"UserId", UserId}, {"SearchId", searchId}, {"ObjectName", objectName}, {"PropertyName", propertyName}})
                If count Is Nothing Then Throw New LocalizedException(dm.LastException, "The rights on the filter " & propertyName & " could not be read.")
                Return CInt(count) > 0
            End Using
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Objects

    ''' <summary>What the browser sends for a filter of a search: the property (its object may be left out),
    ''' its values (from and to for an interval) and the operator (blank for the filter type's own):
    ''' eq, ne, gt, ge, lt, le, contains, starts, ends, between, in.</summary>
    <Serializable()>
    Public Class filterHelper
        Public Property ObjectName As String
        Public Property PropertyName As String
        Public Property Values As String()
        Public Property [Operator] As String
    End Class
End Namespace

Namespace OBRIVIA.Filtering

    ''' <summary>Builds the where of a search from its configuration and the browser's filter values.</summary>
    Public NotInheritable Class Search

        ''' <summary>The filters of search @SearchId that user @UserId may use, with their object's table and connection.</summary>
        Friend Const UserFilters As String =
            "select sp.[objectname], sp.[propertyname], sp.[filtertype], sp.[sqlwhere], o.[tablename], o.[connstringid] from [searchproperties] sp " &
            "join [objects] o on o.[objectname] = sp.[objectname] join [users] u on u.[userid] = @UserId join [profiles] p on p.[profileid] = u.[profileid] " &
            "where sp.[searchid] = @SearchId and (p.[isadministrator] = 1 or (exists (select 1 from [objectrights] r where r.[profileid] = p.[profileid] " &
            "and r.[objectname] = sp.[objectname] and r.[canview] = 1) and not exists (select 1 from [propertyrights] x where x.[profileid] = p.[profileid] " &
            "and x.[objectname] = sp.[objectname] and x.[propertyname] = sp.[propertyname] and x.[canview] = 0)))"

        ''' <summary>The search's own where ({UserId} filled in) and one condition for each filter given a value, all
        ''' joined with AND; values are SQL literals of the column's type. A filter that is blank, not of this search
        ''' (of objectName or its default child) or not for the user adds nothing.</summary>
        Public Shared Function GetSearchWhere(searchId As String, searchWhere As String, filterValues() As filterHelper, objectName As String, userId As Integer) As String
            Dim parts As New List(Of String)
            If Not Util.IsBlank(searchWhere) Then parts.Add("(" & Util.FormatedReplace(searchWhere, "{UserId}", userId.ToString(), Nothing) & ")")
            If filterValues IsNot Nothing AndAlso filterValues.Any(Function(f) f IsNot Nothing) Then
                Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                    Dim filters = dm.DataTable(UserFilters & " and exists (select 1 from [searches] s left join [objects] c on c.[objectname] = @ObjectName " &
                                               "where s.[searchid] = sp.[searchid] and (s.[objectname] = @ObjectName or s.[objectname] = c.[defaultchild]))",
                                               New BaseCollection From {{"UserId", userId}, {"SearchId", searchId}, {"ObjectName", objectName}})
                    If filters Is Nothing Then Throw New LocalizedException(dm.LastException, "The filters of the search could not be read.")
                    Dim columns As New Dictionary(Of String, DataColumnCollection)(StringComparer.OrdinalIgnoreCase)
                    For Each item In filterValues.Where(Function(f) f IsNot Nothing)
                        Dim row = filters.Rows.Cast(Of DataRow)().FirstOrDefault(
                            Function(r) String.Equals(r("propertyname").ToString(), item.PropertyName, StringComparison.OrdinalIgnoreCase) AndAlso
                                        (Util.IsBlank(item.ObjectName) OrElse String.Equals(r("objectname").ToString(), item.ObjectName, StringComparison.OrdinalIgnoreCase)))
                        If row Is Nothing Then Continue For
                        Dim condition = FilterCondition(item, row("filtertype").ToString(), row("propertyname").ToString(), ColumnType(row, columns))
                        If condition Is Nothing Then Continue For
                        If Not Util.IsBlank(row("sqlwhere")) Then
                            condition = Util.FormatedReplace(Util.FormatedReplace(row("sqlwhere").ToString(), "{filter}", condition, Nothing), "{UserId}", userId.ToString(), Nothing)
                        End If
                        parts.Add("(" & condition & ")")
                    Next
                End Using
            End If
            Return String.Join(" AND ", parts)
        End Function

        ''' <summary>The .NET type of a filter's column, read from its object's table (once per table); String when it has none.</summary>
        Private Shared Function ColumnType(row As DataRow, columns As Dictionary(Of String, DataColumnCollection)) As Type
            Dim table = row("tablename").ToString()
            If Not columns.ContainsKey(table) Then
                Using dm As New DataManager(row("connstringid").ToString())
                    Dim probe = dm.DataTable("select * from [" & table.Replace("]", "]]") & "] where 1 = 0")
                    If probe Is Nothing Then Throw New LocalizedException(dm.LastException, "The table " & table & " could not be read.")
                    columns(table) = probe.Columns
                End Using
            End If
            Dim name = row("propertyname").ToString()
            Return If(columns(table).Contains(name), columns(table)(name).DataType, GetType(String))
        End Function

        ''' <summary>The condition of one filter on its column; Nothing when it has no value.</summary>
        Private Shared Function FilterCondition(filter As filterHelper, filterType As String, propertyName As String, dataType As Type) As String
            Dim values = If(filter.Values, New String() {}).Select(Function(v) If(v, String.Empty).Trim()).ToArray()
            Dim given = values.Where(Function(v) v <> String.Empty).ToArray()
            If given.Length = 0 Then Return Nothing
            Dim column = "[" & propertyName & "]"
            Dim op = If(Util.IsBlank(filter.Operator), DefaultOperator(filterType), filter.Operator.Trim().ToLower())
            Dim literal As Func(Of String, String) = Function(v As String) As String
                              Try
                                  Return CStr(SQLUtilities.ParseSQLValue(v, dataType.FullName, True))
                              Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                                  Throw New LocalizedException(ex, "The value " & v & " does not fit the filter " & propertyName & ".")
                              End Try
                          End Function
            Dim pattern As Func(Of String, String, String, String) = Function(v, before, after) column & " like " &
                              SQLUtilities.FormatField(GetType(String), before & v.Replace("\", "\\").Replace("%", "\%").Replace("_", "\_") & after)
            Dim list As Func(Of String) = Function() String.Join(", ", given.Select(literal))
            Select Case op
                Case "contains" : Return String.Join(" or ", given.Select(Function(v) pattern(v, "%", "%")))
                Case "starts" : Return String.Join(" or ", given.Select(Function(v) pattern(v, "", "%")))
                Case "ends" : Return String.Join(" or ", given.Select(Function(v) pattern(v, "%", "")))
                Case "between"
                    Dim bounds As New List(Of String)
                    If values(0) <> String.Empty Then bounds.Add(column & " >= " & literal(values(0)))
                    If values.Length > 1 AndAlso values(1) <> String.Empty Then bounds.Add(column & " <= " & literal(values(1)))
                    Return String.Join(" and ", bounds)
                Case "eq", "in" : Return If(given.Length = 1, column & " = " & literal(given(0)), column & " in (" & list() & ")")
                Case "ne" : Return If(given.Length = 1, column & " <> " & literal(given(0)), column & " not in (" & list() & ")")
                Case "gt" : Return column & " > " & literal(given(0))
                Case "ge" : Return column & " >= " & literal(given(0))
                Case "lt" : Return column & " < " & literal(given(0))
                Case "le" : Return column & " <= " & literal(given(0))
            End Select
            Throw New LocalizedException("Unknown filter operator " & op & ".")
        End Function

        Private Shared Function DefaultOperator(filterType As String) As String
            Select Case If(filterType, String.Empty).Trim().ToLower()
                Case "text" : Return "contains"
                Case "interval", "dateinterval", "dateintervaloptional", "numberinterval", "textinterval" : Return "between"
                Case "list" : Return "in"
                Case Else : Return "eq"
            End Select
        End Function
    End Class

    ''' <summary>A preset of an object's toolbar, as the browser gets it.</summary>
    <Serializable()>
    Public Class PresetSetting
        Public Property PresetName As String
        Public Property Title As String
        Public Property ObjectName As String
        Public Property IconClass As String
        Public Property IconName As String
        Public Property TitleClass As String
        Public Property Order As Integer
    End Class

    ''' <summary>Names of presets in the database: the object Presets (table presets), the where pieces that
    ''' find one preset by name and object, its columns, and the procedure that lists an object's presets.</summary>
    Public NotInheritable Class PresetToken
        Public Const PresetsCollection As String = "Presets"
        Public Const PresetName As String = "[presetname] = "
        Public Const PresetsOwner As String = " and [objectname] = "
        Public Const PresetsWhere As String = "presetwhere"
        Public Const PresetGetPresets As String = "spGetPresets"
        Public Const ObjectName As String = "ObjectName"
        Public Const Title As String = "title"
        Public Const IconClass As String = "iconclass"
        Public Const IconName As String = "iconname"
        Public Const TitleClass As String = "titleclass"
        Public Const Order As String = "ordering"
    End Class

    ''' <summary>Names of searches in the database: the object Searches (table searches), the where piece that
    ''' finds one by id, and the column of its own where.</summary>
    Public NotInheritable Class SearchToken
        Public Const Searches As String = "Searches"
        Public Const SearchIdFilter As String = "[searchid] = "
        Public Const SearchWhere As String = "searchwhere"
    End Class
End Namespace
