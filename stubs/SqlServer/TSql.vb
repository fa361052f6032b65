' Part of the SQL Server stand-in: turns the T-SQL that the library sends into PostgreSQL statements.
' Only the constructs that the library and SqlClient's own generated SQL use are handled.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

    Friend Enum StmtKind
        Sql
        Use
        IfExists
        Exec
        SetVar
    End Enum

    Friend Class Stmt
        Public Kind As StmtKind
        Public Text As String
        Public Name As String
        Public Args As New List(Of String)
        Public ThenPart As New List(Of Stmt)
        Public ElsePart As New List(Of Stmt)
    End Class

    Friend Module TSql

        Private ReadOnly TypeWords As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"nvarchar", "varchar"}, {"nchar", "char"}, {"datetime", "timestamp"}, {"smalldatetime", "timestamp"},
            {"bit", "boolean"}, {"money", "numeric(19,4)"}, {"ntext", "text"}, {"tinyint", "smallint"}}

        ''' <summary>Splits a batch into statements and translates each.</summary>
        Public Function Translate(ByVal batch As String) As List(Of Stmt)
            Dim result As New List(Of Stmt)
            For Each part As String In SplitTop(batch)
                Dim s As String = part.Trim()
                If s = "" Then Continue For
                Dim first As String = FirstWord(s).ToUpperInvariant()
                Select Case first
                    Case "SET"
                        ' SET @x = value gives the batch's variable @x a value; session switches (NOCOUNT,
                        ' FMTONLY, NO_BROWSETABLE, ...) change nothing here.
                        Dim m As Match = Regex.Match(s, "^SET\s+@(\w+)\s*=\s*(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                        ' Session switches yield no statement, so SET NOCOUNT ON leaves the row
                        ' counts in the DONE tokens, where SQL Server would stop reporting them.
                        If m.Success Then result.Add(New Stmt With {.Kind = StmtKind.SetVar, .Name = m.Groups(1).Value, .Text = Rewrite(m.Groups(2).Value)})
                    ' DECLARE yields no statement, so a variable exists only once SET gives it a
                    ' value, whereas SQL Server creates it with its declared type and NULL.
                    Case "DECLARE", "GO"
                    Case "USE"
                        result.Add(New Stmt With {.Kind = StmtKind.Use, .Name = Unbracket(s.Substring(3).Trim())})
                    Case "IF"
                        result.Add(ParseIf(s))
                    Case "EXEC", "EXECUTE"
                        result.Add(ParseExec(s.Substring(first.Length).Trim()))
                    Case Else
                        ' Any statement whose first word starts with sp_ is taken as a call,
                        ' wherever it stands in the batch; SQL Server lets EXEC be left out only
                        ' for the first statement of a batch.
                        If first.StartsWith("SP_") Then
                            result.Add(ParseExec(s))
                        ElseIf first = "WITH" Then
                            ' PostgreSQL needs RECURSIVE for a CTE that refers to itself, while
                            ' SQL Server infers it, so every WITH gets it.
                            result.Add(New Stmt With {.Kind = StmtKind.Sql, .Text = "WITH RECURSIVE " & Rewrite(s.Substring(4).Trim())})
                        Else
                            result.Add(New Stmt With {.Kind = StmtKind.Sql, .Text = Rewrite(s)})
                        End If
                End Select
            Next
            Return result
        End Function

        Private Function FirstWord(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "^[A-Za-z_@#][A-Za-z0-9_@#]*")
            Return If(m.Success, m.Value, "")
        End Function

        Private Function Unbracket(ByVal s As String) As String
            Return s.Trim().TrimEnd(";"c).Trim("["c, "]"c, " "c)
        End Function

        ''' <summary>
        ''' Splits on ';' outside quotes, brackets, parentheses and BEGIN/CASE ... END blocks.
        ''' </summary>
        Friend Function SplitTop(ByVal text As String) As List(Of String)
            Dim parts As New List(Of String)
            Dim start As Integer = 0, depth As Integer = 0, block As Integer = 0
            Dim lastWord As String = ""
            Dim i As Integer = 0
            While i < text.Length
                Dim c As Char = text(i)
                If c = "'"c Then
                    i = SkipQuoted(text, i, "'"c)
                    Continue While
                ElseIf c = "["c Then
                    i = SkipQuoted(text, i, "]"c)
                    Continue While
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                ElseIf Char.IsLetter(c) AndAlso (i = 0 OrElse Not IsWordChar(text(i - 1))) Then
                    Dim w As String = WordAt(text, i)
                    Dim u As String = w.ToUpperInvariant()
                    Select Case u
                        Case "BEGIN"
                            If Not Regex.IsMatch(text.Substring(i), "^BEGIN\s+TRAN", RegexOptions.IgnoreCase) Then block += 1
                        Case "CASE"
                            block += 1
                        Case "END"
                            block -= 1
                    End Select
                    ' Without a ';', only these two pairings end a statement; other statements
                    ' written back to back stay in one part, whereas SQL Server parses any such
                    ' run.
                    If depth = 0 AndAlso block <= 0 Then
                        ' T-SQL needs no ';' between statements: a statement after INSERT ... VALUES (...)
                        ' or after DECLARE starts here.
                        If (lastWord = "VALUES" AndAlso (u = "SELECT" OrElse u = "INSERT" OrElse u = "UPDATE" OrElse u = "DELETE")) OrElse
                           (lastWord = "DECLARE" AndAlso u = "SET") Then
                            parts.Add(text.Substring(start, i - start))
                            start = i
                        End If
                        If u = "VALUES" OrElse u = "DECLARE" OrElse u = "SELECT" OrElse u = "INSERT" OrElse u = "SET" Then lastWord = u
                    End If
                    i += w.Length
                    Continue While
                ElseIf c = ";"c AndAlso depth = 0 AndAlso block <= 0 Then
                    parts.Add(text.Substring(start, i - start))
                    start = i + 1
                    lastWord = ""
                End If
                i += 1
            End While
            parts.Add(text.Substring(start))
            Return parts
        End Function

        Private Function IsWordChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c
        End Function

        Private Function WordAt(ByVal s As String, ByVal i As Integer) As String
            Dim j As Integer = i
            While j < s.Length AndAlso IsWordChar(s(j))
                j += 1
            End While
            Return s.Substring(i, j - i)
        End Function

        ''' <summary>Index just past the closing quote that matches the one at i ('' and ]] are escapes).</summary>
        Private Function SkipQuoted(ByVal s As String, ByVal i As Integer, ByVal closer As Char) As Integer
            Dim j As Integer = i + 1
            While j < s.Length
                If s(j) = closer Then
                    If j + 1 < s.Length AndAlso s(j + 1) = closer Then
                        j += 2
                        Continue While
                    End If
                    Return j + 1
                End If
                j += 1
            End While
            Return s.Length
        End Function

        ''' <summary>Index of the ')' that closes the '(' at i.</summary>
        Private Function MatchParen(ByVal s As String, ByVal i As Integer) As Integer
            Dim depth As Integer = 0
            Dim j As Integer = i
            While j < s.Length
                Select Case s(j)
                    Case "'"c
                        j = SkipQuoted(s, j, "'"c)
                        Continue While
                    Case "("c
                        depth += 1
                    Case ")"c
                        depth -= 1
                        If depth = 0 Then Return j
                End Select
                j += 1
            End While
            Return s.Length - 1
        End Function

        ''' <summary>IF [NOT] EXISTS (...) / IF (EXISTS (...)), then BEGIN ... END or one statement, then ELSE.</summary>
        Private Function ParseIf(ByVal s As String) As Stmt
            Dim st As New Stmt With {.Kind = StmtKind.IfExists}
            Dim rest As String = s.Substring(2).TrimStart()
            Dim condEnd As Integer
            If rest.StartsWith("(") Then
                condEnd = MatchParen(rest, 0)
            Else
                condEnd = MatchParen(rest, rest.IndexOf("("c))
            End If
            st.Text = Rewrite(rest.Substring(0, condEnd + 1))
            rest = rest.Substring(condEnd + 1).Trim()
            Dim thenText As String = TakeBranch(rest)
            st.ThenPart = Translate(thenText)
            rest = rest.Trim()
            If Regex.IsMatch(rest, "^ELSE\b", RegexOptions.IgnoreCase) Then
                rest = rest.Substring(4).Trim()
                st.ElsePart = Translate(TakeBranch(rest))
            End If
            Return st
        End Function

        ''' <summary>Takes a BEGIN ... END block (returning its inside) or one statement up to ELSE.</summary>
        Private Function TakeBranch(ByRef rest As String) As String
            Dim block As Integer = 0
            Dim isBlock As Boolean = Regex.IsMatch(rest, "^BEGIN\b", RegexOptions.IgnoreCase)
            Dim i As Integer = 0
            While i < rest.Length
                Dim c As Char = rest(i)
                If c = "'"c Then
                    i = SkipQuoted(rest, i, "'"c)
                    Continue While
                ElseIf c = "["c Then
                    i = SkipQuoted(rest, i, "]"c)
                    Continue While
                ElseIf Char.IsLetter(c) AndAlso (i = 0 OrElse Not IsWordChar(rest(i - 1))) Then
                    Dim w As String = WordAt(rest, i).ToUpperInvariant()
                    If w = "BEGIN" OrElse w = "CASE" Then block += 1
                    If w = "END" Then
                        block -= 1
                        If isBlock AndAlso block = 0 Then
                            Dim inner As String = rest.Substring(5, i - 5)
                            rest = rest.Substring(i + 3)
                            Return inner
                        End If
                    End If
                    If w = "ELSE" AndAlso block = 0 AndAlso Not isBlock Then
                        Dim one As String = rest.Substring(0, i)
                        rest = rest.Substring(i)
                        Return one
                    End If
                    i += w.Length
                    Continue While
                End If
                i += 1
            End While
            Dim all As String = rest
            rest = ""
            Return all
        End Function

        ''' <summary>sp_x a, b, ... : a call of the PostgreSQL function sp_x.</summary>
        Private Function ParseExec(ByVal s As String) As Stmt
            Dim name As String = WordAt(s, 0)
            Dim st As New Stmt With {.Kind = StmtKind.Exec, .Name = name}
            Dim argText As String = s.Substring(name.Length).Trim()
            If argText.StartsWith("(") AndAlso MatchParen(argText, 0) = argText.Length - 1 Then argText = argText.Substring(1, argText.Length - 2)
            If argText <> "" Then
                For Each a As String In SplitArgs(argText)
                    st.Args.Add(Rewrite(a.Trim()))
                Next
            End If
            Return st
        End Function

        ''' <summary>Splits on commas outside quotes and parentheses.</summary>
        Friend Function SplitArgs(ByVal s As String) As List(Of String)
            Dim list As New List(Of String)
            Dim depth As Integer = 0, start As Integer = 0, i As Integer = 0
            While i < s.Length
                Select Case s(i)
                    Case "'"c
                        i = SkipQuoted(s, i, "'"c)
                        Continue While
                    Case "("c
                        depth += 1
                    Case ")"c
                        depth -= 1
                    Case ","c
                        If depth = 0 Then
                            list.Add(s.Substring(start, i - start))
                            start = i + 1
                        End If
                End Select
                i += 1
            End While
            list.Add(s.Substring(start))
            Return list
        End Function

        ''' <summary>Rewrites one statement or expression into PostgreSQL.</summary>
        Friend Function Rewrite(ByVal s As String) As String
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            Dim prev As String = ""
            Dim opens As New Stack(Of Integer)
            While i < s.Length
                Dim c As Char = s(i)
                If c = "("c Then opens.Push(i)
                If c = ")"c AndAlso opens.Count > 0 Then opens.Pop()
                If c = "'"c Then
                    Dim j As Integer = SkipQuoted(s, i, "'"c)
                    sb.Append(s, i, j - i)
                    i = j
                ElseIf (c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c AndAlso (i = 0 OrElse Not IsWordChar(s(i - 1))) Then
                    i += 1
                ElseIf c = "["c Then
                    Dim j As Integer = SkipQuoted(s, i, "]"c)
                    Dim name As String = s.Substring(i + 1, j - i - 2).Replace("]]", "]")
                    If name.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso j < s.Length AndAlso s(j) = "."c Then
                        j += 1
                    Else
                        sb.Append(""""c).Append(name.ToLowerInvariant().Replace("""", """""")).Append(""""c)
                    End If
                    i = j
                ElseIf c = "@"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "@"c Then
                    Dim w As String = WordAt(s, i)
                    sb.Append(If(w.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase), "lastval()", w))
                    i += w.Length
                ElseIf IsWordChar(c) AndAlso (i = 0 OrElse Not IsWordChar(s(i - 1))) Then
                    Dim w As String = WordAt(s, i)
                    Dim u As String = w.ToUpperInvariant()
                    Dim after As String = s.Substring(i + w.Length).TrimStart()
                    ' A dbo. prefix, bare here or bracketed above, is dropped, so names resolve
                    ' through PostgreSQL's search_path rather than through SQL Server's schema.
                    If u = "DBO" AndAlso after.StartsWith(".") Then
                        i = s.IndexOf("."c, i) + 1
                        Continue While
                    ElseIf u = "ISNULL" AndAlso after.StartsWith("(") Then
                        ' A bare number as the fallback goes as an untyped literal, so that it takes the
                        ' type of the first argument as SQL Server converts it.
                        Dim p As Integer = s.IndexOf("("c, i)
                        Dim q As Integer = MatchParen(s, p)
                        Dim args As List(Of String) = SplitArgs(s.Substring(p + 1, q - p - 1))
                        Dim fallback As String = args(1).Trim()
                        If Regex.IsMatch(fallback, "^-?\d+(\.\d+)?$") Then fallback = "'" & fallback & "'" Else fallback = Rewrite(fallback)
                        sb.Append("COALESCE(").Append(Rewrite(args(0).Trim())).Append(", ").Append(fallback).Append(")")
                        i = q + 1
                        Continue While
                    ElseIf u = "SCOPE_IDENTITY" AndAlso after.StartsWith("(") Then
                        ' Only the name is swapped and the empty parentheses follow from the
                        ' source; lastval gives the session's latest sequence value, one drawn by
                        ' a trigger included, whereas SCOPE_IDENTITY is limited to the current
                        ' scope.
                        sb.Append("lastval")
                    ElseIf (u = "DATEADD" OrElse u = "DATEDIFF") AndAlso after.StartsWith("(") Then
                        Dim p As Integer = s.IndexOf("("c, i)
                        Dim comma As Integer = s.IndexOf(","c, p)
                        sb.Append(w.ToLowerInvariant()).Append("('").Append(s.Substring(p + 1, comma - p - 1).Trim()).Append("'")
                        opens.Push(p)
                        i = comma
                        Continue While
                    ElseIf u = "CONVERT" AndAlso after.StartsWith("(") Then
                        Dim p As Integer = s.IndexOf("("c, i)
                        Dim q As Integer = MatchParen(s, p)
                        Dim args As List(Of String) = SplitArgs(s.Substring(p + 1, q - p - 1))
                        ' A third style argument, which SQL Server uses to format dates and
                        ' numbers, is dropped; the target type goes through Rewrite behind a dummy
                        ' AS so that TypeWords maps its name.
                        sb.Append("CAST(").Append(Rewrite(args(1).Trim())).Append(" AS ").Append(Rewrite("AS " & args(0).Trim()).Substring(3)).Append(")")
                        i = q + 1
                        Continue While
                    ElseIf u = "TOP" AndAlso (prev = "SELECT" OrElse prev = "DISTINCT") Then
                        ' TOP n becomes LIMIT n at the end of its own query: the statement, or the
                        ' subquery whose parenthesis is still open here.
                        Dim m As Match = Regex.Match(s.Substring(i), "^TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
                        Dim limit As String = " LIMIT " & m.Groups(1).Value
                        Dim rest As String = s.Substring(i + m.Length)
                        If opens.Count = 0 Then Return Rewrite(sb.ToString() & rest).TrimEnd() & limit
                        Dim close As Integer = MatchParen(s, opens.Peek()) - i - m.Length
                        s = s.Substring(0, i) & rest.Substring(0, close) & limit & rest.Substring(close)
                        Continue While
                    ElseIf (TypeWords.ContainsKey(w) OrElse u = "VARCHAR") AndAlso prev = "AS" Then
                        If Regex.IsMatch(after, "^\(\s*max\s*\)", RegexOptions.IgnoreCase) Then
                            sb.Append("text")
                            i = s.IndexOf(")"c, i) + 1
                            prev = u
                            Continue While
                        End If
                        sb.Append(If(TypeWords.ContainsKey(w), TypeWords(w), w))
                    ElseIf u = "INFORMATION_SCHEMA" AndAlso after.StartsWith(".") Then
                        ' Every INFORMATION_SCHEMA view, COLUMNS as much as TABLES, becomes the
                        ' one relation information_schema_tables, while SQL Server has a separate
                        ' view for each.
                        sb.Append("information_schema_tables")
                        i = s.IndexOf("."c, i) + 1
                        i += WordAt(s, i).Length
                        Continue While
                    Else
                        sb.Append(w)
                    End If
                    prev = u
                    i += w.Length
                Else
                    sb.Append(c)
                    i += 1
                End If
            End While
            Return FixDml(sb.ToString())
        End Function

        ''' <summary>T-SQL forms of DELETE and UPDATE ... FROM that PostgreSQL writes otherwise.</summary>
        Private Function FixDml(ByVal s As String) As String
            Dim m As Match = Regex.Match(s, "^\s*DELETE\s+(?:FROM\s+)?(""?\w+""?)\s+FROM\s+\1\b", RegexOptions.IgnoreCase)
            If m.Success Then Return "DELETE FROM " & m.Groups(1).Value & s.Substring(m.Length)
            m = Regex.Match(s, "^\s*DELETE\s+(?!FROM\b)(""?\w+""?)(\s+WHERE\b|\s*$)", RegexOptions.IgnoreCase)
            If m.Success Then Return "DELETE FROM " & m.Groups(1).Value & s.Substring(m.Groups(1).Index + m.Groups(1).Length)
            m = Regex.Match(s, "^\s*UPDATE\s+(\w+)\s+SET\s+(.*?)\s+FROM\s+\1\s+INNER\s+JOIN\s+(\w+)\s+ON\s+(.*?)\s+WHERE\s+(.*)$",
                            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Dim target As String = m.Groups(1).Value
                Dim setPart As String = Regex.Replace(m.Groups(2).Value, "\b" & target & "\.(\w+)\s*=", "$1=", RegexOptions.IgnoreCase)
                Return "UPDATE " & target & " SET " & setPart & " FROM " & m.Groups(3).Value & " WHERE (" & m.Groups(4).Value & ") AND (" & m.Groups(5).Value & ")"
            End If
            Return s
        End Function

    End Module

End Namespace
