' Part of the SQL Server stand-in (see OleDb.vb): rewrites the T-SQL forms that the sync library
' sends and SQLite lacks. Everything else is handed on as it is.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Friend Module SqlDialect

        Public Function ToSqlite(ByVal sql As String) As String
            sql = Regex.Replace(sql, "SET\s+IDENTITY_INSERT\s+\S+\s+(ON|OFF)", "", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "DATEADD\(\s*D\s*,\s*0\s*,\s*DATEDIFF\(\s*D\s*,\s*0\s*,\s*([^()]+?)\s*\)\s*\)", "datetime(date($1))", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            sql = RewriteConvert(sql)
            sql = RewriteTop(sql)
            sql = JoinStrings(sql).Trim()
            ' A whole statement in parentheses, "(select ...)", runs as the select it holds.
            If sql.StartsWith("(") AndAlso ClosingParen(sql, 1) = sql.Length - 1 Then sql = sql.Substring(1, sql.Length - 2)
            Return sql
        End Function

        ''' <summary>convert(varchar[(n)], x) becomes CAST(x AS TEXT).</summary>
        Private Function RewriteConvert(ByVal sql As String) As String
            Dim pattern As New Regex("\bconvert\s*\(\s*varchar\s*(\(\s*\d+\s*\))?\s*,", RegexOptions.IgnoreCase)
            Dim m As Match = pattern.Match(sql)
            While m.Success
                Dim close As Integer = ClosingParen(sql, m.Index + m.Length)
                Dim expression As String = sql.Substring(m.Index + m.Length, close - m.Index - m.Length).Trim()
                sql = sql.Substring(0, m.Index) & "CAST(" & expression & " AS TEXT)" & sql.Substring(close + 1)
                m = pattern.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>top(n) is dropped and LIMIT n closes the select it stood in.</summary>
        Private Function RewriteTop(ByVal sql As String) As String
            Dim pattern As New Regex("\btop\s*\(\s*(\d+)\s*\)", RegexOptions.IgnoreCase)
            Dim m As Match = pattern.Match(sql)
            While m.Success
                Dim finish As Integer = ClosingParen(sql, m.Index + m.Length)
                Dim rest As String = sql.Substring(m.Index + m.Length, finish - m.Index - m.Length)
                sql = sql.Substring(0, m.Index) & " " & rest & " LIMIT " & m.Groups(1).Value & sql.Substring(finish)
                m = pattern.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>
        ''' The position of the parenthesis that closes the one open at start (or the end of the text),
        ''' skipping quoted text.
        ''' </summary>
        Private Function ClosingParen(ByVal sql As String, ByVal start As Integer) As Integer
            Dim depth As Integer = 0
            Dim quoted As Boolean = False
            For i As Integer = start To sql.Length - 1
                Dim c As Char = sql(i)
                If c = "'"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso c = "("c Then
                    depth += 1
                ElseIf Not quoted AndAlso c = ")"c Then
                    If depth = 0 Then Return i
                    depth -= 1
                End If
            Next
            Return sql.Length
        End Function

        ''' <summary>A + beside a quoted string joins text: it becomes ||.</summary>
        Private Function JoinStrings(ByVal sql As String) As String
            Dim result As New StringBuilder()
            Dim quoted As Boolean = False
            For i As Integer = 0 To sql.Length - 1
                Dim c As Char = sql(i)
                If c = "'"c Then quoted = Not quoted
                If c = "+"c AndAlso Not quoted AndAlso (result.ToString().TrimEnd().EndsWith("'") OrElse sql.Substring(i + 1).TrimStart().StartsWith("'")) Then
                    result.Append("||")
                Else
                    result.Append(c)
                End If
            Next
            Return result.ToString()
        End Function
    End Module
End Namespace
