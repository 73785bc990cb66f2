Imports OBRIVIA.Utilities
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Web
Imports OBRIVIA.Exceptions
Imports OBRIVIA.Data
Imports OBRIVIA.Environment
Imports OBRIVIA.Objects
Imports OBRIVIA.Utilities.SQL
Imports System.Data.Common
Imports App.Strings

''' <summary>
''' Builds the marker data for a map module by resolving the object to use, running the module's
''' configured SQL and returning one MarkerHelper per result row together with the module's JSON
''' options.
''' </summary>
Public Class Map
    ''' <summary>
    ''' Buttons on the returned MapsHelper is never set here, so callers get it as Nothing; Markers
    ''' and Options are always filled when no exception occurs.
    ''' </summary>
    Public Shared Function GetHTML(ByVal ObjectName As String, ByVal ObjectWhere As String, ByVal ModuleName As String, ByVal PageName As String) As MapsHelper
        Try
            Dim CurrentObjectName As String = ObjectName
            ' When the named object is configured as a collection, its DefaultChild is used
            ' instead, both for the module lookup and for loading the entity, so a collection name
            ' resolves to one concrete child object.
            If Not Util.IsBlank(ObjectName) Then
                If GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).IsCollection Then
                    CurrentObjectName = GlobalVars.ConfToken.ObjectsConfiguration(ObjectName).DefaultChild
                End If
            End If
            ' The module definition is looked up with the resolved child name, not the name the
            ' caller passed.
            Dim ModuleInfo As ModuleDefinition = Utils.GetModuleInfo(CurrentObjectName, ObjectWhere, ModuleName, PageName, Nothing)

            Dim ret As New MapsHelper
            ' An entity is built only when both the object name and its where clause are
            ' non-blank; otherwise LoadMarkers receives Nothing and the SQL and filter are used
            ' exactly as configured.
            If Not Util.IsBlank(CurrentObjectName) AndAlso Not Util.IsBlank(ObjectWhere) Then
                Dim oBase As New EntityObject(CurrentObjectName, ObjectWhere, GlobalVars.ConfToken)
                ret.Markers = LoadMarkers(oBase, ModuleInfo)
            Else
                ret.Markers = LoadMarkers(Nothing, ModuleInfo)
            End If
            ret.Options = ModuleInfo.JsonOptions
            Return ret
        Catch ex As Exception
            LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Runs the module's SQL, adds the module filter as a where condition, and maps the columns of
    ''' each row onto a new MarkerHelper.
    ''' </summary>
    Private Shared Function LoadMarkers(ByVal oBase As EntityObject, ByVal ModuleInfo As ModuleDefinition) As ArrayList
        Dim SQL, WhereClause As String
        SQL = ModuleInfo.SQLSentence
        WhereClause = StringTable.GetText002()

        Dim dtMarkers As DataTable
        Dim arrMarkers As New ArrayList
        Dim dm As DataManager = Nothing
        Try
            ' Blank module SQL yields an empty list without opening a connection; the Finally
            ' block still runs with dm left as Nothing.
            If Util.IsBlank(SQL) Then Return arrMarkers

            If Not oBase Is Nothing Then
                ' With an entity present, the SQL text is passed through its ParseString before
                ' use, so the query can depend on the loaded record.
                SQL = oBase.ParseString(SQL, False)
            End If

            ' A configured ObjectFilter replaces the default where string, and it goes through
            ' ParseString only when an entity exists.
            If Not Util.IsBlank(ModuleInfo.ObjectFilter) Then
                If Not oBase Is Nothing Then
                    WhereClause = oBase.ParseString(ModuleInfo.ObjectFilter, False)
                Else
                    WhereClause = ModuleInfo.ObjectFilter
                End If
            End If
            If Not Util.IsBlank(WhereClause) Then SQL = SQLUtilities.AddWhere(SQL, WhereClause, True)

            ' dm is assigned before the query runs, so the Finally block can close the connection
            ' even when the query throws.
            dm = New DataManager(ModuleInfo.ConnStringID, False, Nothing)
            dtMarkers = dm.DataTable(SQL, Nothing)

            ' Every row produces exactly one marker, even one with no recognised columns; columns
            ' with other names are ignored.
            For Each row As DataRow In dtMarkers.Rows
                Dim drMarker As New MarkerHelper
                For Each col As DataColumn In dtMarkers.Columns
                    Select Case col.ToString
                        Case "lat"
                            ' Values are stored through ToString, so a DBNull column becomes an
                            ' empty string rather than Nothing.
                            drMarker.lat = row(col).ToString
                        Case "lng"
                            drMarker.lng = row(col).ToString
                        Case "address"
                            drMarker.address = row(col).ToString
                        Case "radius"
                            drMarker.radius = row(col).ToString
                        Case "radiuscolor"
                            drMarker.radiuscolor = row(col).ToString
                        Case "content"
                            drMarker.content = row(col).ToString
                        Case "title"
                            drMarker.title = row(col).ToString
                        Case "icon"
                            drMarker.icon = row(col).ToString
                        Case "label"
                            drMarker.label = row(col).ToString
                        Case "zIndex"
                            drMarker.zIndex = row(col).ToString
                    End Select
                Next
                arrMarkers.Add(drMarker)
            Next

            Return arrMarkers
        Catch ex As Exception
            'en el caso de error no se muestra la descripcion del error real
            'por seguridad
            Throw New LocalizedException(ex, "ERROR_RETRIEVING_MARKERS", LocalizedException.SeverityTypes.Error, Nothing)
        Finally
            If Not dm Is Nothing Then dm.Close()
        End Try
    End Function


    ''' <summary>
    ''' One map marker as returned to the client; every value, including coordinates, radius and
    ''' zIndex, is kept as text exactly as read from the row.
    ''' </summary>
    <Serializable()> Public Class MarkerHelper
        Public lat As String
        Public lng As String
        Public address As String
        Public radius As String
        Public radiuscolor As String
        Public title As String
        Public content As String
        Public icon As String
        Public label As String
        Public zIndex As String

        Public Buttons As ModuleToolbar
    End Class
    ''' <summary>
    ''' The result of GetHTML: the list of MarkerHelper objects plus the module's options string.
    ''' </summary>
    <Serializable()> Public Class MapsHelper
        Public Markers As ArrayList
        Public Options As String
        Public Buttons As ModuleToolbar
    End Class

End Class
