Imports OBRIVIA.Configuration.Tokens
Imports OBRIVIA.Data
Imports OBRIVIA.Objects.Settings
Imports OBRIVIA.Utilities.General
Imports OBRIVIA.Utilities.SQL

Namespace OBRIVIA.Objects.Settings

    Public Interface IObjectSettings
        ReadOnly Property ObjectName As String
        ReadOnly Property IsCollection As Boolean
    End Interface

    ''' <summary>An object of the application: its table, key, connection, and for a collection its default child.</summary>
    <Serializable()>
    Partial Public Class ObjectSettings
        Implements IObjectSettings
        Public Property ObjectName As String Implements IObjectSettings.ObjectName
        Public Property IsCollection As Boolean Implements IObjectSettings.IsCollection
        Public Property TableName As String
        Public Property UniqueIdentifier As String
        Public Property ConnStringId As String
        Public Property DefaultChild As String
        Public Property ParentName As String
        Public Property Description As String
        Public Property IconClass As String
        Public Property ImagePath As String
    End Class

    <Serializable()>
    Public Class WalkthroughAction
        Public Action As String
        Public IconClass As String
        Public IconName As String
    End Class

    <Serializable()>
    Public Class UserPreferences
        Public userid As Integer
    End Class
End Namespace

Namespace OBRIVIA.Objects

    <Serializable()>
    Public Class ObjectsConfiguration
        Private ReadOnly _settings As Environment.EnvironmentSettings
        Private _objects As Dictionary(Of String, ObjectSettings)

        Public Sub New(settings As Environment.EnvironmentSettings)
            _settings = settings
        End Sub

        Public Function AllObjects() As Dictionary(Of String, ObjectSettings)
            If _objects Is Nothing Then Reload()
            Return _objects
        End Function

        Default Public ReadOnly Property Item(objectName As String) As ObjectSettings
            Get
                Dim result As ObjectSettings = Nothing
                If objectName Is Nothing OrElse Not AllObjects().TryGetValue(objectName, result) Then
                    Throw New Exceptions.LocalizedException("Unknown object " & objectName & ".")
                End If
                Return result
            End Get
        End Property

        Public ReadOnly Property Objects(objectName As String) As ObjectSettings
            Get
                Return Item(objectName)
            End Get
        End Property

        Public Sub Reload()
            Dim loaded As New Dictionary(Of String, ObjectSettings)(StringComparer.OrdinalIgnoreCase)
            Using dm = _settings.NewDataManager()
                For Each row As DataRow In dm.DataTable("select * from [objects]").Rows
                    loaded(row("objectname").ToString()) = New ObjectSettings With {
                        .ObjectName = row("objectname").ToString(), .TableName = row("tablename").ToString(),
                        .UniqueIdentifier = row("uniqueidentifier").ToString(), .ConnStringId = row("connstringid").ToString(),
                        .IsCollection = CBool(row("iscollection")), .DefaultChild = row("defaultchild").ToString(),
                        .ParentName = row("parentname").ToString(), .Description = row("description").ToString(),
                        .IconClass = row("iconclass").ToString(), .ImagePath = row("imagepath").ToString()}
                Next
            End Using
            _objects = loaded
        End Sub
    End Class

    ''' <summary>A record or a collection of an object, as the pages and modules see it.</summary>
    Public Interface IEntity
        ReadOnly Property IsCollection As Boolean
        ReadOnly Property Configuration As IObjectSettings
        ReadOnly Property Description As String
        ReadOnly Property Datamanager As DataManager
        Function ParseString(text As String, forSql As Boolean) As String
    End Interface

    ''' <summary>Parent defaults that a related object's records take from the current record.</summary>
    Public Class ObjectRelation
        Public RelatedObject As String
        Public ParentDefaults As New BaseCollection()
    End Class

    Partial Public MustInherit Class EntityBase
        Implements IEntity
        Protected ReadOnly Token As ConfToken
        Protected ReadOnly Settings As ObjectSettings
        Private _dm As DataManager

        Protected Sub New(objectName As String, token As ConfToken)
            Me.Token = token
            Settings = token.ObjectsConfiguration.Item(objectName)
        End Sub

        Public MustOverride ReadOnly Property IsCollection As Boolean Implements IEntity.IsCollection

        Public ReadOnly Property Configuration As IObjectSettings Implements IEntity.Configuration
            Get
                Return Settings
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IEntity.Description
            Get
                Return Settings.Description
            End Get
        End Property

        Public ReadOnly Property ParentName As String
            Get
                Return Settings.ParentName
            End Get
        End Property

        Public ReadOnly Property Datamanager As DataManager Implements IEntity.Datamanager
            Get
                If _dm Is Nothing Then _dm = New DataManager(Token.UserSecurity.ConnectionStrings(Settings.ConnStringId))
                Return _dm
            End Get
        End Property

        ''' <summary>The text with the user's {vars} filled in.</summary>
        Public Overridable Function ParseString(text As String, forSql As Boolean) As String Implements IEntity.ParseString
            Return Token.UserSecurity.ParseDefaultVars(text)
        End Function

        Protected ReadOnly Property Rights As Security.ObjectRights
            Get
                Return Token.UserSecurity.GetObjectRights(Settings.ObjectName)
            End Get
        End Property

        Public ReadOnly Property CanView As Boolean
            Get
                Return Rights.CanView
            End Get
        End Property

        Public ReadOnly Property CanViewCollection As Boolean
            Get
                Return Rights.CanViewCollection
            End Get
        End Property

        Public ReadOnly Property CanInsert As Boolean
            Get
                Return Rights.CanInsert
            End Get
        End Property

        Public ReadOnly Property CanUpdate As Boolean
            Get
                Return Rights.CanUpdate
            End Get
        End Property
    End Class

    ''' <summary>One record of an object, read by its where; new when the where is blank or finds none.</summary>
    Partial Public Class EntityObject
        Inherits EntityBase

        Public ReadOnly ObjectWhere As String
        Public ReadOnly Data As DataRow

        Public Sub New(objectName As String, token As ConfToken)
            Me.New(objectName, Nothing, token)
        End Sub

        Public Sub New(objectName As String, objectWhere As String, token As ConfToken)
            MyBase.New(objectName, token)
            Me.ObjectWhere = objectWhere
            If Not Util.IsBlank(objectWhere) Then
                Dim rows = Datamanager.DataTable("select * from [" & Settings.TableName & "] where " & objectWhere)
                If rows Is Nothing Then Throw New Exceptions.LocalizedException(Datamanager.LastException, "The record could not be read.")
                If rows.Rows.Count > 0 Then Data = rows.Rows(0)
            End If
        End Sub

        Public Overrides ReadOnly Property IsCollection As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsNew As Boolean
            Get
                Return Data Is Nothing
            End Get
        End Property

        ''' <summary>The text with the record's {fields} (as SQL literals when forSql) and the user's vars filled in.</summary>
        Public Overrides Function ParseString(text As String, forSql As Boolean) As String
            If Data IsNot Nothing Then
                For Each column As DataColumn In Data.Table.Columns
                    Dim value = Data(column)
                    Dim shown = If(forSql, SQLUtilities.FormatField(column.DataType, value), If(IsDBNull(value), String.Empty, value.ToString()))
                    text = Util.FormatedReplace(text, "{" & column.ColumnName & "}", shown, Nothing)
                Next
            End If
            Return MyBase.ParseString(text, forSql)
        End Function

        ''' <summary>Writes to the view log that the user opened this record.</summary>
        Public Sub LogView()
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                dm.Execute("insert into [viewlog] ([userid], [objectname], [objectwhere]) values (@UserId, @ObjectName, @ObjectWhere)",
                           New BaseCollection From {{"ObjectName", Settings.ObjectName}, {"ObjectWhere", ObjectWhere}})
            End Using
        End Sub

        ''' <summary>The objects related to this one, each with the defaults its records take from this record.</summary>
        Public Function RelatedObjects() As Dictionary(Of String, ObjectRelation)
            Dim result As New Dictionary(Of String, ObjectRelation)(StringComparer.OrdinalIgnoreCase)
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                For Each row As DataRow In dm.DataTable("select [relatedobject], [parentfield], [childfield] from [objectrelations] where [objectname] = @ObjectName",
                                                        New BaseCollection From {{"ObjectName", Settings.ObjectName}}).Rows
                    Dim name = row("relatedobject").ToString()
                    If Not result.ContainsKey(name) Then result(name) = New ObjectRelation With {.RelatedObject = name}
                    If Data IsNot Nothing Then result(name).ParentDefaults(row("childfield").ToString()) = Data(row("parentfield").ToString())
                Next
            End Using
            Return result
        End Function
    End Class

    ''' <summary>The records of a collection object; its records are of its default child.</summary>
    Partial Public Class EntityCollection
        Inherits EntityBase

        Public ReadOnly ObjectWhere As String

        Public Sub New(objectName As String, objectWhere As String, token As ConfToken)
            MyBase.New(objectName, token)
            Me.ObjectWhere = objectWhere
        End Sub

        Public Overrides ReadOnly Property IsCollection As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ChildConfiguration As ObjectSettings
            Get
                Return Token.ObjectsConfiguration.Item(Settings.DefaultChild)
            End Get
        End Property
    End Class
End Namespace
