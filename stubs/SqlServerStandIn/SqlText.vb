' Stand-in for SQL Server: splits T-SQL into tokens and statements and writes SQLite's dialect.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Token
    ''' <summary>w word, s string, q bracketed or quoted name, n number, p @parameter, o other.</summary>
    Public Kind As Char
    Public Text As String

    Public Function IsWord(word As String) As Boolean
        Return Kind = "w"c AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Public Module SqlText
    Private ReadOnly SystemTables As String() = {"sysservers", "sysprocesses", "sysdatabases"}
    Private ReadOnly DatePattern As New Regex("^(\d{4})[/-](\d{1,2})[/-](\d{1,2})(?:[ T](\d{1,2}):(\d{2})(?::(\d{2}))?)?$")

    ''' <summary>The statements of a batch, split on ';'.</summary>
    Public Function Statements(sql As String) As List(Of List(Of Token))
        Dim result As New List(Of List(Of Token)) From {New List(Of Token)}
        For Each t In Tokenize(sql)
            ' Statements end only at ';' here. T-SQL also allows consecutive statements without
            ' one, and this code would treat those as a single statement.
            If t.Kind = "o"c AndAlso t.Text = ";" Then
                result.Add(New List(Of Token))
            Else
                result.Last().Add(t)
            End If
        Next
        Return result.Where(Function(s) s.Count > 0).ToList()
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse (AscW(c) > 127 AndAlso Not Char.IsWhiteSpace(c))
    End Function

    ''' <summary>Any white space separates, the full-width space too; N'..' is a string.</summary>
    Private Function Tokenize(sql As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim start = i
            Dim kind = "o"c
            Dim text As String
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
                Continue While
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                i += 1
                c = "'"c
            End If
            If c = "'"c OrElse c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, c)
                Dim sb As New StringBuilder
                i += 1
                While i < sql.Length
                    If sql(i) = close Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                            i += 1
                        Else
                            Exit While
                        End If
                    End If
                    sb.Append(sql(i))
                    i += 1
                End While
                i += 1
                kind = If(c = "'"c, "s"c, "q"c)
                text = sb.ToString()
            ElseIf c = "@"c OrElse IsWordChar(c) Then
                i += 1
                While i < sql.Length AndAlso (IsWordChar(sql(i)) OrElse sql(i) = "."c AndAlso Char.IsDigit(c))
                    i += 1
                End While
                kind = If(c = "@"c, "p"c, If(Char.IsDigit(c), "n"c, "w"c))
                text = sql.Substring(start, i - start).TrimStart("@"c)
            Else
                i += If(i + 1 < sql.Length AndAlso "<=,>=,<>,!=".Contains(sql.Substring(i, 2)), 2, 1)
                text = sql.Substring(start, i - start)
            End If
            tokens.Add(New Token With {.Kind = kind, .Text = text})
        End While
        Return tokens
    End Function

    ''' <summary>'2019/04/01 00:00:00' and '2019-4-1' become '2019-04-01 00:00:00', so that dates compare as text.</summary>
    Public Function NormalizeDate(text As String) As String
        Dim m = DatePattern.Match(text)
        If Not m.Success Then Return text
        Dim part = Function(g As Integer) If(m.Groups(g).Success, CInt(m.Groups(g).Value), 0)
        Return String.Format("{0:0000}-{1:00}-{2:00} {3:00}:{4:00}:{5:00}", part(1), part(2), part(3), part(4), part(5), part(6))
    End Function

    ''' <summary>
    ''' SQLite text of a statement: DELETE gets its FROM, ISNULL becomes IFNULL, and sys.tables,
    ''' sys.master_files and master..sysprocesses (and the like) become temp tables, named in systemUsed.
    ''' </summary>
    Public Function ToSqlite(tokens As List(Of Token), systemUsed As HashSet(Of String)) As String
        Dim sb As New StringBuilder
        Dim i = 0
        While i < tokens.Count
            Dim t = tokens(i)
            Dim systemName As String = Nothing
            If t.IsWord("sys") AndAlso i + 2 < tokens.Count AndAlso tokens(i + 1).Text = "." Then
                systemName = tokens(i + 2).Text : i += 2
            ElseIf t.IsWord("master") AndAlso i + 3 < tokens.Count AndAlso tokens(i + 1).Text = "." AndAlso tokens(i + 2).Text = "." Then
                systemName = tokens(i + 3).Text : i += 3
            ElseIf t.Kind = "w"c AndAlso SystemTables.Contains(t.Text.ToLowerInvariant()) Then
                systemName = t.Text
            End If
            If systemName IsNot Nothing Then
                systemName = systemName.ToLowerInvariant()
                systemUsed.Add(systemName)
                sb.Append(" temp.").Append(systemName)
            ElseIf t.Kind = "s"c Then
                ' Every string literal that matches the date pattern is rewritten, wherever it
                ' appears, which SQL Server never does to string data.
                sb.Append(" '").Append(NormalizeDate(t.Text).Replace("'", "''")).Append("'")
            ElseIf t.Kind = "q"c Then
                sb.Append(" """).Append(t.Text.Replace("""", """""")).Append("""")
            ElseIf t.Kind = "p"c Then
                sb.Append(" @").Append(t.Text)
            ElseIf t.IsWord("ISNULL") Then
                sb.Append(" IFNULL")
            Else
                sb.Append(" ").Append(t.Text)
            End If
            If i = 0 AndAlso t.IsWord("DELETE") AndAlso tokens.Count > 1 AndAlso Not tokens(1).IsWord("FROM") Then sb.Append(" FROM")
            i += 1
        End While
        Return sb.ToString()
    End Function
End Module
