Imports OBRIVIA.Data
Imports OBRIVIA.Utilities.Cryptography
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Objects.Settings

    ''' <summary>Control types; an ObjectProperty keeps its ControlType as the number of one of these.</summary>
    Public Enum eControlType
        ''' <summary>
        ''' ControlType stores these values as numbers in text: "3" for DropDown and "7" for
        ''' MultiDropDown. Changing a number therefore changes the meaning of saved settings and of
        ''' the test in LoadListValues.
        ''' </summary>
        Text = 0
        TextArea = 1
        Number = 2
        DropDown = 3
        listCheck = 4
        [Date] = 5
        CheckBox = 6
        MultiDropDown = 7
        MasterDetail = 8
        File = 9
        Image = 10
    End Enum

    ''' <summary>A property of an object: a column of its table and, when configured, its form and list settings.</summary>
    <Serializable()>
    Public Class ObjectProperty
        ''' <summary>
        ''' Key in ObjectPropertyCollection; Add files the property under this name.
        ''' </summary>
        Public Property Name As String
        ''' <summary>
        ''' FromConfiguration sets this to the key value; the custom-property constructor leaves it
        ''' unset.
        ''' </summary>
        Public Property ObjectName As String
        Public Property Label As String
        ''' <summary>
        ''' Defaults to Text, held as "0". Configure keeps the current value when the row gives no
        ''' ControlType.
        ''' </summary>
        Public Property ControlType As String = CStr(CInt(eControlType.Text))
        Public Property WebComponent As String
        ''' <summary>
        ''' Full .NET type name, "System.String" unless a row gives a DataType.
        ''' </summary>
        Public Property DataType As String = GetType(String).FullName
        Public Property DefaultValue As String
        ''' <summary>
        ''' Plain list query as configured; the SQLSentence property exposes it in encrypted form.
        ''' </summary>
        Public Property _SQlSentence As String
        ''' <summary>
        ''' When set, this query takes precedence over _SQlSentence, both in LoadListValues and in
        ''' what SQLSentence encrypts.
        ''' </summary>
        Public Property _SQLEditSentence As String
        Public Property SQLValueField As String
        Public Property ConnStringId As String
        Public Property SecurityObject As String
        Public Property PositionX As Integer
        Public Property PositionY As Integer
        ''' <summary>
        ''' Width and Height default to 1, the same default that Configure applies to a row without
        ''' them.
        ''' </summary>
        Public Property Width As Integer = 1
        Public Property Height As Integer = 1
        Public Property Locked As Boolean
        Public Property IsRequired As Boolean
        Public Property IsRequiredMessage As String
        Public Property PlaceHolder As String
        Public Property Hide As Boolean
        Public Property CssClass As String
        Public Property DropDownRows As Integer
        Public Property DropDownValues As List(Of BaseCollection)
        Public Property RootPath As String
        Public Property RootPathType As String
        Public Property ExtensionId As String
        Public Property HasDefinition As Boolean
        Public Property DetachedFromDB As Boolean
        Public Property CascadeDependencies As Boolean
        Public Property OnChangeProcessName As String
        Public Property ClientReadOnly As Boolean
        Public Property CanEdit As Boolean = True
        Public Property CanView As Boolean = True
        Public Property Separator As String = "|"
        ''' <summary>
        ''' Any name listed here makes CauseRefresh True. CloneFrom copies this list, and
        ''' SetNewValues keeps the property's own list.
        ''' </summary>
        Public Property DependingProperties As New ArrayList()
        ''' <summary>
        ''' Validation query in plain text; only the SQLValidator getter encrypts it.
        ''' </summary>
        Private _validator As String

        Public Sub New()
        End Sub

        ''' <summary>A custom property: the definition kept under that name in Sys_CustomProperties.</summary>
        Public Sub New(customPropertyName As String)
            ' Loads the Sys_CustomProperties row with this Name on the configuration connection
            ' and applies it with Configure; a missing row throws. Name is assigned afterwards, so
            ' the property carries the name that was asked for.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim rows = dm.DataTable("select * from [Sys_CustomProperties] where [Name] = @Name", New BaseCollection From {{"Name", customPropertyName}})
                If rows Is Nothing OrElse rows.Rows.Count = 0 Then Throw New Exceptions.LocalizedException("Unknown custom property " & customPropertyName & ".")
                Configure(rows.Rows(0))
                Name = customPropertyName
            End Using
        End Sub

        ''' <summary>The list query, encrypted for the browser, which sends it back; a plain or encrypted query may be set.</summary>
        Public Property SQLSentence As String
            Get
                ' A blank _SQlSentence is returned as it is, whatever _SQLEditSentence holds.
                ' Otherwise the edit sentence is encrypted if present, else the plain one. For
                ' example, with only _SQlSentence set to a query, the getter returns that query
                ' encrypted.
                Return If(Util.IsBlank(_SQlSentence), _SQlSentence, New Encryption().Encrypt(If(Util.IsBlank(_SQLEditSentence), _SQlSentence, _SQLEditSentence)))
            End Get
            Set(value As String)
                Dim enc As New Encryption()
                ' Accepts both forms. Text that Encryption recognises as encrypted, such as what
                ' the getter handed out, is decrypted, so the field holds plain SQL.
                _SQlSentence = If(enc.IsEncrypted(value), enc.DeCrypt(value), value)
                ' Clearing the edit sentence makes the newly set query the one used by the getter
                ' and by LoadListValues.
                _SQLEditSentence = Nothing
            End Set
        End Property

        ''' <summary>The validation query, encrypted as the browser gets it.</summary>
        Public Property SQLValidator As String
            Get
                ' Follows the same blank rule as SQLSentence: blank is returned as it is, and
                ' anything else is encrypted. The setter stores the value as given.
                Return If(Util.IsBlank(_validator), _validator, New Encryption().Encrypt(_validator))
            End Get
            Set(value As String)
                _validator = value
            End Set
        End Property

        Public ReadOnly Property CauseRefresh As Boolean
            Get
                ' True as soon as any depending property is listed.
                Return DependingProperties.Count > 0
            End Get
        End Property

        Private Shared Function Column(row As DataRow, name As String) As Object
            ' Lets one Configure serve several tables: a column the table lacks and a DBNull value
            ' both read as Nothing.
            If Not row.Table.Columns.Contains(name) OrElse IsDBNull(row(name)) Then Return Nothing
            Return row(name)
        End Function

        ''' <summary>Takes the settings of a configuration row (Sys_ObjectsPropertyConfig or alike).</summary>
        Friend Sub Configure(row As DataRow)
            ' Marks that the settings came from a configuration row, as opposed to a property
            ' built with the empty constructor.
            HasDefinition = True
            ' Label, ControlType and DataType keep their current values when the row gives none.
            ' Every other setting is overwritten with Nothing or its default, even if it was set
            ' before.
            Label = If(CStr(Column(row, "Label")), Label)
            ControlType = If(CStr(Column(row, "ControlType")), ControlType)
            WebComponent = CStr(Column(row, "WebComponent"))
            If Column(row, "DataType") IsNot Nothing Then DataType = CStr(Column(row, "DataType"))
            DefaultValue = CStr(Column(row, "DefaultValue"))
            _SQlSentence = CStr(Column(row, "SQLSentence"))
            _SQLEditSentence = CStr(Column(row, "SQLEditSentence"))
            SQLValueField = CStr(Column(row, "SQLValueField"))
            _validator = CStr(Column(row, "SQLValidator"))
            ConnStringId = CStr(Column(row, "ConnStringId"))
            SecurityObject = CStr(Column(row, "SecurityObject"))
            ' Missing numbers and flags take defaults: 0 for the positions and DropDownRows, 1 for
            ' Width and Height, and False for the flags.
            PositionX = CInt(If(Column(row, "PositionX"), 0))
            PositionY = CInt(If(Column(row, "PositionY"), 0))
            Width = CInt(If(Column(row, "Width"), 1))
            Height = CInt(If(Column(row, "Height"), 1))
            Locked = CBool(If(Column(row, "Locked"), False))
            ' The row's Required and RequiredMessage columns feed IsRequired and
            ' IsRequiredMessage.
            IsRequired = CBool(If(Column(row, "Required"), False))
            IsRequiredMessage = CStr(Column(row, "RequiredMessage"))
            PlaceHolder = CStr(Column(row, "PlaceHolder"))
            Hide = CBool(If(Column(row, "Hide"), False))
            CssClass = CStr(Column(row, "CssClass"))
            DropDownRows = CInt(If(Column(row, "DropDownRows"), 0))
            RootPath = CStr(Column(row, "RootPath"))
            RootPathType = CStr(Column(row, "RootPathType"))
            ExtensionId = CStr(Column(row, "ExtensionId"))
            CascadeDependencies = CBool(If(Column(row, "CascadeDependencies"), False))
            OnChangeProcessName = CStr(Column(row, "OnChangeProcessName"))
            ClientReadOnly = CBool(If(Column(row, "ClientReadOnly"), False))
        End Sub

        ''' <summary>Copies every setting of another property.</summary>
        Public Sub CloneFrom(source As ObjectProperty)
            ' Uses reflection to copy every writable public property. SQLSentence and SQLValidator
            ' are skipped because their getters return encrypted text. The plain _SQlSentence and
            ' _SQLEditSentence are public properties and copy directly, while the private
            ' _validator is copied on the next line.
            For Each p In GetType(ObjectProperty).GetProperties().Where(Function(x) x.CanWrite AndAlso x.Name <> "SQLSentence" AndAlso x.Name <> "SQLValidator")
                p.SetValue(Me, p.GetValue(source))
            Next
            _validator = source._validator
            ' Reflection has assigned the source's own list; a new ArrayList gives this property
            ' its own copy.
            DependingProperties = New ArrayList(source.DependingProperties)
        End Sub

        ''' <summary>Takes a custom property's form settings, keeping this property's name and place.</summary>
        Public Sub SetNewValues(source As ObjectProperty)
            ' Snapshot of the identity and layout values, restored after CloneFrom so that only
            ' form settings come from source. For example, a property at PositionX 2 and PositionY
            ' 4 stays there.
            Dim keep = New With {Name, ObjectName, PositionX, PositionY, Width, Height, DependingProperties}
            CloneFrom(source)
            Name = keep.Name : ObjectName = keep.ObjectName : PositionX = keep.PositionX : PositionY = keep.PositionY
            ' DependingProperties goes back to this property's original list, not the copy that
            ' CloneFrom made.
            Width = keep.Width : Height = keep.Height : DependingProperties = keep.DependingProperties
        End Sub

        ''' <summary>Fills DropDownValues from the list query of a drop-down (the first column the value, the second the text).</summary>
        Public Sub LoadListValues(token As Configuration.Tokens.ConfToken)
            ' Uses the same precedence as SQLSentence: the edit sentence first, else the plain
            ' one.
            Dim sql = If(Util.IsBlank(_SQLEditSentence), _SQlSentence, _SQLEditSentence)
            ' Returns and leaves DropDownValues as it is when there is no query, or when the
            ' control type is not DropDown "3", listCheck "4" or MultiDropDown "7".
            If Util.IsBlank(sql) OrElse Not (ControlType = CStr(CInt(eControlType.DropDown)) OrElse ControlType = CStr(CInt(eControlType.listCheck)) OrElse
                                             ControlType = CStr(CInt(eControlType.MultiDropDown))) Then Return
            ' Runs on the connection named by ConnStringId in the user's ConnectionStrings, after
            ' ParseDefaultVars has filled the user's values into the query.
            Using dm As New DataManager(token.UserSecurity.ConnectionStrings(ConnStringId))
                Dim rows = dm.DataTable(token.UserSecurity.ParseDefaultVars(sql))
                ' A Nothing table means the read failed; it throws with dm.LastException and the
                ' property's name.
                If rows Is Nothing Then Throw New Exceptions.LocalizedException(dm.LastException, "The values of " & Name & " could not be read.")
                DropDownValues = Utilities.SQL.SQLUtilities.DataTableToList(rows)
            End Using
        End Sub
    End Class

    ''' <summary>Properties by name (without regard to case), in their order.</summary>
    <Serializable()>
    Public Class ObjectPropertyCollection
        Inherits NamedCollection(Of ObjectProperty)

        ''' <summary>
        ''' A Nothing name answers False instead of reaching ContainsKey.
        ''' </summary>
        Public Function Contains(name As String) As Boolean
            Return name IsNot Nothing AndAlso ContainsKey(name)
        End Function

        ''' <summary>
        ''' Goes through the indexer setter, so a second property with the same name replaces the
        ''' first.
        ''' </summary>
        Public Overloads Sub Add(prop As ObjectProperty)
            Me(prop.Name) = prop
        End Sub

        Default Public Overloads Property Item(name As String) As ObjectProperty
            Get
                Dim result As ObjectProperty = Nothing
                ' An unknown or Nothing name throws a LocalizedException that names it, so call
                ' Contains first when the name may be absent.
                If name Is Nothing OrElse Not TryGetValue(name, result) Then Throw New Exceptions.LocalizedException("Unknown property " & name & ".")
                Return result
            End Get
            Set(value As ObjectProperty)
                MyBase.Item(name) = value
            End Set
        End Property

        ''' <summary>The properties of a configuration (Sys_ObjectsPropertyConfig and alike) keyed by keyColumn = keyValue.</summary>
        Friend Shared Function FromConfiguration(Of T As {ObjectProperty, New})(target As ObjectPropertyCollection, table As String, keyColumn As String, keyValue As String) As ObjectPropertyCollection
            ' Table and column names are put into the SQL text; only the key value is a parameter.
            ' Rows come in PositionY, PositionX, PropertyName order and are added to target in
            ' that order.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim rows = dm.DataTable("select * from [" & table & "] where [" & keyColumn & "] = @Key order by [PositionY], [PositionX], [PropertyName]",
                                        New BaseCollection From {{"Key", keyValue}})
                ' A Nothing table throws; an empty table leaves target as it was.
                If rows Is Nothing Then Throw New Exceptions.LocalizedException(dm.LastException, "The properties of " & keyValue & " could not be read.")
                For Each row As DataRow In rows.Rows
                    ' The label starts as the property name, which Configure keeps if the row has
                    ' no Label; ObjectName is the key value.
                    Dim prop As New T With {.Name = row("PropertyName").ToString(), .ObjectName = keyValue, .Label = row("PropertyName").ToString()}
                    prop.Configure(row)
                    target.Add(prop)
                Next
            End Using
            ' Answers the same collection that was passed in, now holding the added properties;
            ' earlier entries with other names stay.
            Return target
        End Function
    End Class

    ''' <summary>A column of a table, as the platform creates it.</summary>
    Public Class FieldSettings
        ''' <summary>
        ''' Every field is fixed by the constructor and cannot change afterwards.
        ''' </summary>
        Public ReadOnly Name As String
        Public ReadOnly IsKey As Boolean
        Public ReadOnly IsIdentity As Boolean
        Public ReadOnly AllowNull As Boolean
        Public ReadOnly FieldType As Type
        Public ReadOnly IsReadOnly As Boolean
        Public ReadOnly TableName As String
        Public ReadOnly Size As Integer
        Public ReadOnly IsUnicode As Boolean
        Public ReadOnly DbType As DbType
        Public ReadOnly Precision As Integer
        Public ReadOnly Scale As Integer

        Public Sub New(dm As DataManager, name As String, isKey As Boolean, isIdentity As Boolean, allowNull As Boolean, fieldType As Type, isReadOnly As Boolean,
                       tableName As String, size As Integer, isUnicode As Boolean, dbType As DbType, precision As Integer, scale As Integer)
            Me.Name = name : Me.IsKey = isKey : Me.IsIdentity = isIdentity : Me.AllowNull = allowNull : Me.FieldType = fieldType
            Me.IsReadOnly = isReadOnly : Me.TableName = tableName : Me.Size = size : Me.IsUnicode = isUnicode : Me.DbType = dbType
            Me.Precision = precision : Me.Scale = scale
        End Sub

        ''' <summary>The column's SQL type.</summary>
        Public ReadOnly Property SqlType As String
            Get
                ' String and AnsiString with a negative Size become LONGTEXT, else VARCHAR of
                ' Size; Size 50 gives VARCHAR(50). Decimal with Precision 18 and Scale 2 gives
                ' DECIMAL(18,2).
                Select Case DbType
                    Case DbType.String, DbType.AnsiString
                        Return If(Size < 0, "LONGTEXT", "VARCHAR(" & Size & ")")
                    Case DbType.Int32
                        Return "INT"
                    Case DbType.Decimal
                        Return "DECIMAL(" & Precision & "," & Scale & ")"
                    Case DbType.Boolean
                        Return "BIT"
                    Case DbType.Date
                        Return "DATE"
                    ' Every DbType not listed above, DateTime among them, maps to DATETIME.
                    Case Else
                        Return "DATETIME"
                End Select
            End Get
        End Property
    End Class

    Public Enum DependencyType
        Value = 0
        SQLValue = 1
        SQlCombo = 2
        Enabled = 3
        Visible = 4
        Required = 5
        CssClass = 6
        CustomProperty = 7
    End Enum

    ''' <summary>How a property changes when another one does (Sys_PropertyDependencies).</summary>
    <Serializable()>
    Public Class ObjectDependantProperty
        ''' <summary>
        ''' Plain settable properties with a parameterless constructor, so DependencyReader.Read can
        ''' fill them from columns of the same names.
        ''' </summary>
        Public Property ObjectName As String
        Public Property PropertyName As String
        Public Property DependantPropertyName As String
        Public Property SQLValue As String
        Public Property SQLComboSentence As String
        Public Property SQLComboFilter As String
        Public Property SQLEnabled As String
        Public Property EnabledValues As String
        Public Property DisabledValues As String
        Public Property SQLVisible As String
        Public Property VisibleValues As String
        Public Property HiddenValues As String
        Public Property SQLClass As String
        Public Property SQLRequired As String
        Public Property RequiredValues As String
        Public Property NotRequiredValues As String
        Public Property PropertyValue As String
        Public Property CusPropName As String
        Public Property SQLCustomProperty As String
        Public Property ConnStringId As String
    End Class

    ''' <summary>How a search filter changes when another filter does (Sys_FilterDependencies).</summary>
    <Serializable()>
    Public Class ObjectDependantFilterProperty
        Public Property ObjectName As String
        Public Property PropertyName As String
        Public Property DependantObjectName As String
        Public Property DependantPropertyName As String
        Public Property SQLComboSentence As String
        Public Property SQLComboFilter As String
        Public Property ConnStringId As String
    End Class

    Friend Module DependencyReader
        ''' <summary>The rows of a dependency table as objects of T, by matching column and property names.</summary>
        Friend Function Read(Of T As New)(sql As String, args As BaseCollection) As List(Of T)
            Dim result As New List(Of T)
            ' Reads on the configuration connection; a Nothing table throws with dm.LastException.
            Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                Dim rows = dm.DataTable(sql, args)
                If rows Is Nothing Then Throw New Exceptions.LocalizedException(dm.LastException, "The dependencies could not be read.")
                For Each row As DataRow In rows.Rows
                    Dim item As New T()
                    For Each column As DataColumn In rows.Columns
                        ' Matches each column to a property name without regard to case, so a
                        ' column sqlvalue fills SQLValue; a column with no such property is
                        ' ignored.
                        Dim p = GetType(T).GetProperty(column.ColumnName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                        ' DBNull leaves the property at its default. Other values go through
                        ' Convert.ChangeType, so an integer 5 put into a String property becomes
                        ' "5", and a value that cannot convert throws.
                        If p IsNot Nothing AndAlso Not IsDBNull(row(column)) Then p.SetValue(item, Convert.ChangeType(row(column), p.PropertyType))
                    Next
                    result.Add(item)
                Next
            End Using
            Return result
        End Function
    End Module

    Public Enum TemplateType
        ''' <summary>
        ''' FromRow and DefaultTemplates parse the stored templatetype by name, ignoring case, or by
        ''' number, so "grid" and "0" both give Grid.
        ''' </summary>
        Grid = 0
        Detail = 1
        Search = 2
        Custom = 3
        Generic = 4
        Collection = 5
    End Enum

    <Serializable()>
    Public Class TemplateGroup
        Public Property GroupBy As String
        Public Property Header As String
        Public Property Footer As String
        Public Property Asc As Boolean = True
    End Class

    ''' <summary>A value of a record as a form shows it.</summary>
    <Serializable()>
    Public Class BasicProperty
        Public Property Name As String
        Public Property Value As Object
        Public Property Text As Object
    End Class

    <Serializable()>
    Public Class PropertyOrder
        Public Property PropertyName As String
        Public Property Asc As Boolean = True
    End Class

    ''' <summary>A template: how a list or a form is drawn, with the data it draws.</summary>
    <Serializable()>
    Public Class Template
        Public Property Id As String
        Public Property ObjectName As String
        Public Property TemplateType As TemplateType
        Public Property Description As String
        ''' <summary>
        ''' Header, Body and Footer start as empty strings, while Empty, ScriptText and CSSText
        ''' start as Nothing.
        ''' </summary>
        Public Property Header As String = ""
        Public Property Body As String = ""
        Public Property Footer As String = ""
        Public Property Empty As String
        Public Property ScriptText As String
        Public Property CSSText As String
        Public Property PageSize As Integer
        Public Property Page As Integer
        Public Property RecordCount As Integer
        Public Property IsDefaultGrid As Boolean
        Public Property RemoveKeys As Boolean
        Public Property ViewId As String
        Public Property TableColumns As BaseCollection
        ''' <summary>
        ''' TableData and GroupList start as empty collections; TableColumns starts as Nothing.
        ''' </summary>
        Public Property TableData As New List(Of BaseCollection)
        Public Property TableSQL As String
        Public Property GroupList As New Dictionary(Of String, TemplateGroup)
        ''' <summary>
        ''' Keys ignore case, so "Name" and "NAME" find the same value.
        ''' </summary>
        Public Property Data As New Dictionary(Of String, BasicProperty)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Builds a template from one row. Text columns holding DBNull become empty strings through
        ''' ToString, but pagesize must hold a number for CInt. Page, RecordCount, TableData and the
        ''' other data members keep their defaults.
        ''' </summary>
        Friend Shared Function FromRow(row As DataRow) As Template
            Return New Template With {
                .Id = row("templateid").ToString(), .ObjectName = row("objectname").ToString(),
                .TemplateType = CType([Enum].Parse(GetType(TemplateType), row("templatetype").ToString(), True), TemplateType),
                .Description = row("description").ToString(), .Header = row("header").ToString(), .Body = row("body").ToString(),
                .Footer = row("footer").ToString(), .Empty = row("empty").ToString(), .ScriptText = row("scripttext").ToString(),
                .CSSText = row("csstext").ToString(), .PageSize = CInt(row("pagesize")), .ViewId = row("viewid").ToString()}
        End Function
    End Class

    ''' <summary>The application's default template of a kind.</summary>
    <Serializable()>
    Public Class DefaultTemplate
        Public Property Name As String
        Public Property TemplateType As TemplateType
        Public Property Description As String
        Public Property Header As String
        Public Property Body As String
        Public Property Footer As String
    End Class

    ''' <summary>The default templates (table defaulttemplates), by name or by template type.</summary>
    <Serializable()>
    Public Class DefaultTemplates
        Default Public ReadOnly Property Item(name As String) As DefaultTemplate
            Get
                ' Queries again on every access, with no cache; a name without a row throws a
                ' LocalizedException.
                Using dm As New DataManager(ConnectionStringCollection.ConfigurationId)
                    Dim rows = dm.DataTable("select * from [defaulttemplates] where [name] = @Name", New BaseCollection From {{"Name", name}})
                    If rows Is Nothing OrElse rows.Rows.Count = 0 Then Throw New Exceptions.LocalizedException("Unknown default template " & name & ".")
                    Dim row = rows.Rows(0)
                    ' Name is set to the name asked for, not read back from the row.
                    Return New DefaultTemplate With {
                        .Name = name, .TemplateType = CType([Enum].Parse(GetType(TemplateType), row("templatetype").ToString(), True), TemplateType),
                        .Description = row("description").ToString(), .Header = row("header").ToString(), .Body = row("body").ToString(), .Footer = row("footer").ToString()}
                End Using
            End Get
        End Property

        Default Public ReadOnly Property Item(type As TemplateType) As DefaultTemplate
            Get
                ' Looks up by the enum's name, so TemplateType.Grid reads the row named "Grid".
                Return Item(type.ToString())
            End Get
        End Property
    End Class

    ''' <summary>A token naming one record of an object: the object and the where that finds it, signed.</summary>
    Public NotInheritable Class ObjectToken
        ''' <summary>
        ''' Joins the object and the where with a colon before encrypting; object Customers with
        ''' where [id] = 5 encrypts the text Customers:[id] = 5.
        ''' </summary>
        Public Shared Function Generate(objectName As String, where As String) As String
            Return New Encryption().Encrypt(objectName & ":" & where)
        End Function
    End Class
End Namespace
