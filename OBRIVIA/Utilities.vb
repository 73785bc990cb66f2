Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports OBRIVIA.Utilities.General

Namespace OBRIVIA.Utilities.Cryptography
    ''' <summary>Encrypts the texts that go to the browser and come back (queries, filters, keys) with AES;
    ''' the key is the application's OBRIVIA.EncryptionKey setting.</summary>
    Public Class Encryption
        Private Const Marker As String = "enc:"
        Private Shared ReadOnly Key As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(
            Data.ApplicationSettings.Value("OBRIVIA.EncryptionKey", "OBRIVIA")))

        Public Function Encrypt(text As String) As String
            If text Is Nothing Then Return Nothing
            Using aes As Aes = Aes.Create()
                aes.Key = Key
                aes.GenerateIV()
                Dim plain = Encoding.UTF8.GetBytes(text)
                Dim cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                Return Marker & Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
            End Using
        End Function

        Public Function IsEncrypted(text As String) As Boolean
            Return text IsNot Nothing AndAlso text.StartsWith(Marker, StringComparison.Ordinal)
        End Function

        ''' <summary>The plain text of an encrypted one; a text that is not encrypted is an error.</summary>
        Public Function DeCrypt(text As String) As String
            If Util.IsBlank(text) Then Return text
            If Not IsEncrypted(text) Then Throw New Exceptions.LocalizedException("The text is not encrypted.")
            Dim data = Convert.FromBase64String(text.Substring(Marker.Length))
            Using aes As Aes = Aes.Create()
                aes.Key = Key
                aes.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Security
    ''' <summary>Runs file work under the application's identity. Windows impersonation does not exist
    ''' under Mono: here both calls do nothing, and the work runs as the process's user.</summary>
    Public Class Impersonate
        Public Sub startImpersonation()
        End Sub

        Public Sub undoImpersonation()
        End Sub
    End Class
End Namespace

Namespace OBRIVIA.Utilities.General
    Partial Public NotInheritable Class Util
        ''' <summary>Replaces every occurrence of find, without regard to case.</summary>
        Public Shared Function ReplaceStr(text As String, find As String, replacement As String) As String
            Return FormatedReplace(text, find, replacement, Nothing)
        End Function

        ''' <summary>The text with each {key} of values filled in (as SQL literals when forSql).</summary>
        Public Shared Function ParseString(text As String, values As BaseCollection, forSql As Boolean) As String
            If text Is Nothing OrElse values Is Nothing Then Return text
            For Each pair In values
                Dim shown = If(forSql, SQL.SQLUtilities.FormatField(If(pair.Value Is Nothing, GetType(String), pair.Value.GetType()), pair.Value), Convert.ToString(pair.Value))
                text = ReplaceStr(text, "{" & pair.Key & "}", shown)
            Next
            Return text
        End Function

        Public Shared Function KeyValuePairsToCollection(pairs As KeyValuePairs()) As BaseCollection
            Dim result As New BaseCollection()
            If pairs IsNot Nothing Then
                For Each pair In pairs
                    result(pair.Key) = pair.Value
                Next
            End If
            Return result
        End Function

        ''' <summary>As KeyValuePairsToCollection; the values of a key given more than once are joined with "|".</summary>
        Public Shared Function KeyValuePairsToUniqueKeyCollection(pairs As KeyValuePairs()) As BaseCollection
            Dim result As New BaseCollection()
            If pairs IsNot Nothing Then
                For Each pair In pairs
                    result(pair.Key) = If(result.ContainsKey(pair.Key), result(pair.Key).ToString() & "|" & Convert.ToString(pair.Value), pair.Value)
                Next
            End If
            Return result
        End Function
    End Class
End Namespace

Namespace OBRIVIA.Utilities.SQL
    Partial Public NotInheritable Class SQLUtilities
        ''' <summary>Where a top-level keyword (outside brackets and quotes) starts in sql, or -1.</summary>
        Private Shared Function TopLevelIndex(sql As String, keyword As String, Optional last As Boolean = True) As Integer
            Dim found = -1, depth = 0, quote As Char = Nothing
            For i = 0 To sql.Length - 1
                Dim c = sql(i)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf c = "("c OrElse c = "["c Then
                    depth += 1
                ElseIf c = ")"c OrElse c = "]"c Then
                    depth -= 1
                ElseIf depth = 0 AndAlso String.Compare(sql, i, keyword, 0, keyword.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
                       (i = 0 OrElse Char.IsWhiteSpace(sql(i - 1))) AndAlso (i + keyword.Length = sql.Length OrElse Char.IsWhiteSpace(sql(i + keyword.Length))) Then
                    found = i
                    If Not last Then Return found
                End If
            Next
            Return found
        End Function

        ''' <summary>The sentence with one more condition in its where (joined with AND, or OR when useAnd is False);
        ''' the condition may come with its WHERE keyword.</summary>
        Public Shared Function AddWhere(sql As String, where As String, useAnd As Boolean) As String
            If Util.IsBlank(where) Then Return sql
            where = Text.RegularExpressions.Regex.Replace(where, "^\s*where\s+", "", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Util.IsBlank(sql) Then Return where
            Dim tail = sql.Length
            For Each clause In {"group by", "having", "order by", "limit"}
                Dim i = TopLevelIndex(sql, clause.Split(" "c)(0))
                If i >= 0 AndAlso (clause.IndexOf(" "c) < 0 OrElse sql.Substring(i).ToLower().Replace(vbCr, " ").Replace(vbLf, " ").StartsWith(clause)) Then tail = Math.Min(tail, i)
            Next
            Dim head = sql.Substring(0, tail).TrimEnd()
            Dim rest = If(tail < sql.Length, " " & sql.Substring(tail), "")
            If TopLevelIndex(head, "where") >= 0 Then Return head & If(useAnd, " AND (", " OR (") & where & ")" & rest
            Return head & " WHERE (" & where & ")" & rest
        End Function

        ''' <summary>The sentence ordered by orderBy instead of any order it had.</summary>
        Public Shared Function addOrderBy(sql As String, orderBy As String) As String
            If Util.IsBlank(orderBy) Then Return sql
            Dim i = TopLevelIndex(sql, "order")
            Return If(i >= 0, sql.Substring(0, i).TrimEnd(), sql) & " ORDER BY " & orderBy
        End Function

        Public Shared Function FormatField(fieldType As Type, value As Object, size As Integer, quoted As Boolean, escaped As Boolean, format As String) As String
            Return FormatField(fieldType, value)
        End Function

        Public Shared Function FormatField(value As Object, size As Integer, quoted As Boolean, escaped As Boolean) As String
            Return FormatField(If(value Is Nothing, GetType(String), value.GetType()), value)
        End Function

        ''' <summary>A value taken as the property's data type (a .NET type name, lower case); as a SQL literal when forSql.</summary>
        Public Shared Function ParseSQLValue(value As Object, dataType As String, forSql As Boolean) As Object
            If Util.IsBlank(value) Then Return If(forSql, "null", DBNull.Value)
            Dim target = Type.GetType(If(dataType, "system.string"), False, True)
            If target Is Nothing Then target = GetType(String)
            Dim typed As Object
            If target Is GetType(Guid) Then
                typed = Guid.Parse(value.ToString())
            ElseIf target Is GetType(TimeSpan) Then
                typed = TimeSpan.Parse(value.ToString(), Globalization.CultureInfo.InvariantCulture)
            ElseIf target Is GetType(Boolean) Then
                Dim text = value.ToString().ToLower()
                typed = text = "1" OrElse text = "true" OrElse text = "on"
            Else
                typed = Convert.ChangeType(value, target, Globalization.CultureInfo.InvariantCulture)
            End If
            Return If(forSql, FormatField(target, typed), typed)
        End Function
    End Class
End Namespace
