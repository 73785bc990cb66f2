Imports OBRIVIA.Data
Imports OBRIVIA.Objects
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Environment

    ''' <summary>The application's configuration, read from the configuration tables.</summary>
    <Serializable()>
    Partial Public Class EnvironmentSettings
        ''' <summary>
        ''' The connection string and database type given here are passed unchanged to every
        ''' DataManager that NewDataManager creates.
        ''' </summary>
        Public ReadOnly ConfConnString As String
        Public ReadOnly ConfDBType As eDBType
        Public ReadOnly Objects As ObjectsConfiguration

        ''' <summary>
        ''' Both connection fields are assigned before ObjectsConfiguration is built, so they are
        ''' already set when it receives this instance.
        ''' </summary>
        Public Sub New(confConnString As String, confDBType As eDBType)
            Me.ConfConnString = confConnString
            Me.ConfDBType = confDBType
            Objects = New ObjectsConfiguration(Me)
        End Sub

        ''' <summary>
        ''' Returns the same instance as the Objects field, built once in the constructor.
        ''' </summary>
        Public ReadOnly Property ObjectsConfiguration As ObjectsConfiguration
            Get
                Return Objects
            End Get
        End Property

        Public Function NewDataManager() As DataManager
            Return New DataManager(ConfConnString, ConfDBType)
        End Function
    End Class

    <Serializable()>
    Public Class MenuItem
        Public Id As String
        Public ParentId As String
        Public SeId As String
        Public Caption As String
        Public ModuleName As String
        Public Icon As String
        Public Mobile As Boolean
        Public Active As Boolean
        ''' <summary>
        ''' The child items. FromMenuCollection fills them on the copies it makes, so each call
        ''' starts from empty lists.
        ''' </summary>
        Public Items As New MenuCollection()
    End Class

    <Serializable()>
    Public Class MenuCollection
        Inherits List(Of MenuItem)

        ''' <summary>The menu tree of a profile's menu items: those of the security element seId (all when
        ''' empty), only the mobile ones when mobile; the item of actualNode and its parents are active.</summary>
        Public Shared Function FromMenuCollection(source As MenuCollection, mobile As Boolean, seId As String, Optional actualNode As String = Nothing) As MenuCollection
            ' A false mobile flag keeps every item, and an empty seId keeps every security
            ' element. The items are copied without Active, so the source's flags and child lists
            ' are left as they are.
            Dim items = source.Where(Function(m) (Not mobile OrElse m.Mobile) AndAlso (String.IsNullOrEmpty(seId) OrElse m.SeId = seId)).
                Select(Function(m) New MenuItem With {.Id = m.Id, .ParentId = m.ParentId, .SeId = m.SeId, .Caption = m.Caption,
                                                      .ModuleName = m.ModuleName, .Icon = m.Icon, .Mobile = m.Mobile}).ToList()
            ' ToDictionary throws when two kept items share an Id or an Id is Nothing.
            Dim byId = items.ToDictionary(Function(m) m.Id)
            Dim result As New MenuCollection()
            For Each entry In items
                ' An item whose parent is Nothing, or was filtered out, becomes a root. Children
                ' keep the order they have in source.
                If entry.ParentId IsNot Nothing AndAlso byId.ContainsKey(entry.ParentId) Then byId(entry.ParentId).Items.Add(entry) Else result.Add(entry)
            Next
            ' Matches actualNode against ModuleName or Id and takes the first match in source
            ' order. A Nothing or empty actualNode marks nothing active.
            Dim active = items.FirstOrDefault(Function(m) Not String.IsNullOrEmpty(actualNode) AndAlso (m.ModuleName = actualNode OrElse m.Id = actualNode))
            ' Climbs to the root. For example, if C's parent is B and B's parent is A, a match on
            ' C marks C, B and A as active.
            While active IsNot Nothing
                active.Active = True
                active = If(active.ParentId IsNot Nothing AndAlso byId.ContainsKey(active.ParentId), byId(active.ParentId), Nothing)
            End While
            Return result
        End Function
    End Class

    ''' <summary>Writes the errors of the controllers to the log table.</summary>
    Public NotInheritable Class Sentinel
        ''' <summary>
        ''' Several names share one value. ToString on such a value returns one of its names, and
        ''' .NET does not promise which one, so the severity column may hold either alias.
        ''' </summary>
        Public Enum eErrorSeverity
            Information = 0
            Info = 0
            Warning = 1
            [Error] = 2
            eError = 2
            Fatal = 3
            Critical = 3
        End Enum

        ''' <summary>
        ''' Writes through the configuration connection. A Nothing object_id is stored as an empty
        ''' string, and a Nothing Exception gives an empty message. userId goes to the username
        ''' column.
        ''' </summary>
        Public Shared Sub logControllerErrors(Exception As Exception, severityType As eErrorSeverity, environment As String, objectName As String, where As String,
                                              method As String, action As String, userId As String, object_id As Object, description As String)
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                dm.Execute("insert into [errorlog] ([severity], [environment], [objectname], [objectwhere], [method], [action], [username], [objectid], [description], [message]) " &
                           "values (@Severity, @Environment, @ObjectName, @ObjectWhere, @Method, @Action, @UserName, @ObjectId, @Description, @Message)",
                           New BaseCollection From {{"Severity", severityType.ToString()}, {"Environment", environment}, {"ObjectName", objectName},
                                                    {"ObjectWhere", where}, {"Method", method}, {"Action", action}, {"UserName", userId},
                                                    {"ObjectId", If(object_id, String.Empty).ToString()}, {"Description", description},
                                                    {"Message", If(Exception Is Nothing, String.Empty, Exception.Message)}})
            End Using
        End Sub
    End Class
End Namespace

