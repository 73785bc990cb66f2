Imports System.Xml.Linq
Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Security
    Partial Public Class UserSecurity
        ''' <summary>The where that limits a collection's records to those the profile may see
        ''' (objectrights.visiblefilter, with the user's vars); blank for all.</summary>
        Public Function GetCollectionVisibleFilter(objectName As String) As String
            If IsAdministrator Then Return String.Empty
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Return ParseDefaultVars(Convert.ToString(dm.GetValue("select [visiblefilter] from [objectrights] where [profileid] = @ProfileId and [objectname] = @ObjectName",
                                                                     New BaseCollection From {{"ProfileId", Profile.ProfileId}, {"ObjectName", objectName}})))
            End Using
        End Function

        ''' <summary>A property is viewed unless the profile's property rights deny it.</summary>
        Public Function CanViewProperty(objectName As String, propertyName As String) As Boolean
            If IsAdministrator Then Return True
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Return CInt(dm.GetValue("select count(*) from [propertyrights] where [profileid] = @ProfileId and [objectname] = @ObjectName and [propertyname] = @PropertyName and [canview] = 0",
                                        New BaseCollection From {{"ProfileId", Profile.ProfileId}, {"ObjectName", objectName}, {"PropertyName", propertyName}})) = 0
            End Using
        End Function

        ''' <summary>The user's context (id, name, profile) as XML, for processes run on the database.</summary>
        Public Function ContextVarsToXML() As String
            Return New XElement("context", New XElement("var", New XAttribute("name", "UserId"), UserId),
                                New XElement("var", New XAttribute("name", "UserName"), UserName),
                                New XElement("var", New XAttribute("name", "ProfileId"), Profile.ProfileId)).ToString(SaveOptions.DisableFormatting)
        End Function
    End Class
End Namespace

Namespace OBRIVIA.User.Interface.UserNavigateNodes
    Partial Public Class UserInterface
        Public DefaultPageSize As Integer = 20
        Public DefaultDropDownRows As Integer = 50
    End Class
End Namespace

Namespace OBRIVIA.Utilities
    Public NotInheritable Class ColumnUtils
        ''' <summary>The columns of a table by name, each with its label: the property's label of the object
        ''' (when it has one) translated for the user.</summary>
        Public Shared Function TranslateColumnNames(objectName As String, table As DataTable, token As Configuration.Tokens.ConfToken) As BaseCollection
            Dim result As New BaseCollection()
            Dim props = If(Util.IsBlank(objectName) OrElse Not token.ObjectsConfiguration.AllObjects().ContainsKey(objectName), Nothing,
                           token.ObjectsConfiguration(objectName).Properties)
            Dim translator As New Localization.Translator()
            For Each column As DataColumn In table.Columns
                Dim label = If(props IsNot Nothing AndAlso props.Contains(column.ColumnName) AndAlso Not Util.IsBlank(props(column.ColumnName).Label),
                               props(column.ColumnName).Label, column.ColumnName)
                result(column.ColumnName) = translator.Translate(label, Localization.eTranslation_Areas.ObjectField)
            Next
            Return result
        End Function
    End Class
End Namespace
