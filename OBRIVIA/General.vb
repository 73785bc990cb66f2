Imports System.Security.Cryptography
Imports System.Text
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Utilities.General

    ''' <summary>Items by name; names compare without regard to case.</summary>
    <Serializable()>
    Public Class NamedCollection(Of T)
        Inherits Dictionary(Of String, T)

        ''' <summary>
        ''' Keys ignore case, so "Name" and "NAME" are the same entry. Add throws for the second
        ''' one, while the indexer overwrites it.
        ''' </summary>
        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' Deserialization constructor. The base Dictionary rebuilds the entries and the comparer
        ''' from info.
        ''' </summary>
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    ''' <summary>Named values handed between the platform and the browser (keys compare without case).</summary>
    <Serializable()>
    Public Class BaseCollection
        Inherits NamedCollection(Of Object)
    End Class

    ''' <summary>
    ''' One key with its value, in public fields that can be changed after construction.
    ''' </summary>
    <Serializable()>
    Public Class KeyValuePairs
        Public Key As String
        Public Value As Object

        Public Sub New(key As String, value As Object)
            Me.Key = key
            Me.Value = value
        End Sub
    End Class

    ''' <summary>The fields of a text cut at a separator: as String() all of them, as String the first.</summary>
    Public Class CutParts
        ''' <summary>
        ''' Holds the array that Split produced. It always has at least one element, even for empty
        ''' text.
        ''' </summary>
        Public ReadOnly Parts As String()

        Public Sub New(parts As String())
            Me.Parts = parts
        End Sub

        Public Shared Widening Operator CType(cut As CutParts) As String()
            Return cut.Parts
        End Operator

        ''' <summary>
        ''' Returns the first field. Parts always has one, so jfcut(Nothing, "|") converts to "".
        ''' </summary>
        Public Shared Widening Operator CType(cut As CutParts) As String
            Return cut.Parts(0)
        End Operator
    End Class

    Partial Public NotInheritable Class Util

        ''' <summary>
        ''' Keeps empty fields (StringSplitOptions.None). For example, jfcut("a|b||c", "|") gives
        ''' {"a", "b", "", "c"}, and as a String gives "a". Nothing text is split as "".
        ''' </summary>
        Public Shared Function jfcut(text As String, separator As String) As CutParts
            Return New CutParts(If(text, String.Empty).Split(New String() {separator}, StringSplitOptions.None))
        End Function

        ''' <summary>
        ''' True for Nothing, DBNull, or text that is only whitespace. Zero is not blank, because it
        ''' prints as "0".
        ''' </summary>
        Public Shared Function IsBlank(value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value) OrElse value.ToString().Trim() = String.Empty
        End Function

        ''' <summary>Replaces every occurrence of find in text, without regard to case.</summary>
        Public Shared Function FormatedReplace(text As String, find As String, replacement As String, format As Object) As String
            ' An empty text or find returns text unchanged, so Nothing stays Nothing.
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(find) Then Return text
            ' Start 1 and count -1 replace every match. CompareMethod.Text ignores case, so
            ' ("Hello HELLO", "hello", "x") gives "x x".
            Return Strings.Replace(text, find, replacement, 1, -1, CompareMethod.Text)
        End Function

        Public Shared Function Hash(text As String) As String
            ' Hashes the UTF-8 bytes with SHA-256 and returns 64 lowercase hex characters. Nothing
            ' is hashed as an empty string.
            Using sha As SHA256 = SHA256.Create()
                Dim bytes As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(If(text, String.Empty)))
                Return String.Concat(bytes.Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class

    ''' <summary>An enum member by its name.</summary>
    Public NotInheritable Class StringEnum
        Public Shared Function Parse(enumType As Type, value As String, ignoreCase As Boolean) As Object
            ' Enum.Parse throws ArgumentException for a name that is not in the enum, and it also
            ' accepts numeric text.
            Return [Enum].Parse(enumType, value, ignoreCase)
        End Function
    End Class

    ''' <summary>Texts and SQL pieces that the platform shares.</summary>
    Partial Public NotInheritable Class ConstantData
        Public Const Empty As String = ""
        Public Const RequestOpenModule As String = "OpenModule"
        ' @UserId is the signed-in user's id, set by DataManager on every connection.
        Public Const SQLDeleteFromFavorites As String = "delete from [favorites] where [userid] = @UserId"
        ''' <summary>
        ''' The opening parenthesis is left open for the module name value, which SQLClose then
        ''' ends.
        ''' </summary>
        Public Const SQLInsertFavorite As String = "insert into [favorites] ([userid], [modulename]) values (@UserId, "
        Public Const SQLClose As String = ")"
        Public Const Gen_String_GetList As String = "GetList"
        ''' <summary>
        ''' Joins two conditions so that each keeps its own precedence: "({0}) AND ({1})".
        ''' </summary>
        Public Const Brackets As String = "({0}) AND ({1})"
        Public Const Brackets2 As String = "("
        Public Const BracketEnd As String = ")"
        Public Const Comma As String = ", "
        Public Const ord_asc As String = " ASC"
        Public Const ord_desc As String = " DESC"
        ''' <summary>
        ''' Uses placeholder {2}, so String.Format needs at least three arguments with this text.
        ''' </summary>
        Public Const Eq As String = " = {2}"
        Public Const AndSQL As String = " AND "
        Public Const ReferencedObjectName As String = "ReferencedObjectName"
        Public Const KeySelectSentence As String = "KeySelectSentence"
        Public Const ObjectToken As String = "ObjectToken"
        Public Const UniqueKeyValue As String = "UniqueKeyValue"
        ' A {variable} of a template's text; a {toolbar|id} variable places a toolbar.
        Public Const RegExp_VariablesCollection As String = "\{[^{}]+\}"
        Public Const Toolbar As String = "toolbar|"
        Public Const Body As String = "Body"
        Public Const Header As String = "Header"
        Public Const Footer As String = "Footer"
        Public Const GroupHeader As String = "GroupHeader_"
        Public Const GroupFooter As String = "GroupFooter_"
    End Class
End Namespace

Namespace OBRIVIA.Utilities.SQL
    Partial Public NotInheritable Class SQLUtilities
        ''' <summary>A value as a SQL literal of the given type.</summary>
        Public Shared Function FormatField(fieldType As Type, value As Object) As String
            ' Nothing or DBNull becomes an unquoted null, whatever the type.
            If value Is Nothing OrElse IsDBNull(value) Then Return "null"
            If fieldType Is GetType(String) OrElse fieldType Is GetType(Char) Then
                ' Backslashes are doubled, then quotes are doubled. For example, O'Brien\x becomes
                ' 'O''Brien\\x'.
                Return "'" & value.ToString().Replace("\", "\\").Replace("'", "''") & "'"
            End If
            ' Dates use a fixed year-first pattern, and fractions of a second are dropped.
            If fieldType Is GetType(Date) Then Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss") & "'"
            ' Booleans become 1 or 0, not True or False.
            If fieldType Is GetType(Boolean) Then Return If(CBool(value), "1", "0")
            ' Other values use the invariant culture, so 1.5 gives "1.5" and never "1,5".
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A table with a column for each public property of the items and a row for each item.</summary>
        Public Shared Function ArrayToDatatable(items As IEnumerable) As DataTable
            Dim table As New DataTable()
            For Each item In items
                Dim props = item.GetType().GetProperties()
                ' Columns come from the first item's properties, all typed Object. An empty
                ' sequence gives a table with no columns.
                If table.Columns.Count = 0 Then
                    For Each p In props
                        table.Columns.Add(p.Name, GetType(Object))
                    Next
                End If
                ' Values are placed by position in the order GetProperties returned them. A
                ' Nothing property value is stored as DBNull.
                table.Rows.Add(props.Select(Function(p) If(p.GetValue(item), DBNull.Value)).ToArray())
            Next
            Return table
        End Function

        ''' <summary>The rows of a table as collections of their values by column name.</summary>
        Public Shared Function DataTableToList(table As DataTable, Optional token As Object = Nothing) As List(Of BaseCollection)
            Dim result As New List(Of BaseCollection)
            For Each row As DataRow In table.Rows
                Dim item As New BaseCollection()
                For Each column As DataColumn In table.Columns
                    ' DBNull becomes Nothing, and the keys then ignore case like any
                    ' BaseCollection.
                    item(column.ColumnName) = If(IsDBNull(row(column)), Nothing, row(column))
                Next
                result.Add(item)
            Next
            Return result
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Exceptions
    ''' <summary>An error whose message is meant for the user, with a severity and a title.</summary>
    Public Class LocalizedException
        Inherits Exception

        ''' <summary>
        ''' Several names share a value. These numbers differ from Sentinel.eErrorSeverity, where
        ''' Critical is 3 and here High is 3, so map between the two by name.
        ''' </summary>
        Public Enum SeverityTypes
            Information = 0
            Info = 0
            Warning = 1
            Exclamation = 1
            [Error] = 2
            eError = 2
            ERR = 2
            Errors = 2
            Exception = 2
            High = 3
            Critical = 4
        End Enum

        ''' <summary>
        ''' Error is the severity used unless a constructor or initializer sets another one.
        ''' </summary>
        Public Property Severity As SeverityTypes = SeverityTypes.Error
        Public Property Title As String

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(inner As Exception, message As String)
            ' A Nothing or empty message falls back to the inner exception's message.
            MyBase.New(If(String.IsNullOrEmpty(message), inner.Message, message), inner)
        End Sub

        Public Sub New(message As String, severity As SeverityTypes, Optional title As String = Nothing)
            MyBase.New(message)
            Me.Severity = severity
            Me.Title = title
        End Sub

        ''' <summary>A message with {0}-style arguments.</summary>
        Public Sub New(message As String, args As String())
            ' A Nothing message formats as "". A {n} placeholder past the end of args throws
            ' FormatException.
            MyBase.New(String.Format(If(message, ""), args))
        End Sub

        Public Sub New(inner As Exception, severity As SeverityTypes)
            MyBase.New(inner.Message, inner)
            Me.Severity = severity
        End Sub

        Public Sub New(inner As Exception, message As String, severity As SeverityTypes, Optional title As String = Nothing)
            ' Chains to the (inner, message) constructor, so it falls back to inner's message the
            ' same way.
            Me.New(inner, message)
            Me.Severity = severity
            Me.Title = title
        End Sub

        Public Sub New(inner As Exception, message As String, title As String)
            Me.New(inner, message)
            Me.Title = title
        End Sub

        Public Sub New(inner As Exception, message As String, args As String())
            ' It formats first, then falls back. A Nothing message formats to "", so the inner
            ' message is used.
            Me.New(inner, String.Format(If(message, ""), args))
        End Sub

        ''' <summary>Throws ex again as a LocalizedException of that severity, with its message.</summary>
        Public Shared Sub ThrowLocalizedException(ex As Exception, Optional severity As SeverityTypes = SeverityTypes.Error, Optional title As String = Nothing)
            Dim localized = TryCast(ex, LocalizedException)
            ' Wraps ex as the inner exception. Severity comes from the argument, never from ex.
            ' The title falls back to ex's own title when ex is a LocalizedException and no title
            ' is given.
            Throw New LocalizedException(ex, ex.Message) With {.Severity = severity, .Title = If(title, If(localized Is Nothing, Nothing, localized.Title))}
        End Sub
    End Class
End Namespace
