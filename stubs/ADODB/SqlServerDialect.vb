' Stand-in for Microsoft ADO (the ADODB COM library) over PostgreSQL/Npgsql: the rewriter from
' the SQL Server forms the program sends to PostgreSQL. What a function, operator or view can do
' (GETDATE, ISNULL, FORMAT, '+' on text, @@IDENTITY, DBCC USEROPTIONS, master..sysprocesses)
' is in sqlserver_compat.sql; this file only changes syntax and names:
'   WITH (NOLOCK)               removed
'   dbo. / DBO. , a..b          removed / a.b            [name]   -> name or "name"
'   @@VERSION / @@IDENTITY      version() / sqlserver_identity()
'   FORMAT(                     sqlserver_format(
'   CONVERT(type, x[, style])   CAST(x AS type), DATETIME -> timestamp
'   ORDER BY a, b DESC          a NULLS FIRST, b DESC NULLS LAST (SQL Server sorts NULL lowest);
'                               refused, as SQL Server does, when UNION, EXCEPT or INTERSECT follows
'   SELECT TOP n ...            SELECT ... LIMIT n, in parentheses when it is a UNION branch
'   DBCC USEROPTIONS            SELECT * FROM sqlserver_useroptions
'   DELETE t WHERE              DELETE FROM t WHERE
'   IF [NOT] EXISTS (q) BEGIN s END    DO block
'   [EXEC] proc a, b            CALL proc(a, b), or SELECT * FROM proc(a, b) for a function
'   ?                           @adodb_p1, @adodb_p2 ... (Command with positional parameters)
' String literals are set aside first, so nothing inside quotes is touched. Date literals need
' no change: each connection runs with DateStyle 'ISO, DMY'.

Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace ADODB

    Public Module SqlServerDialect

        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ''' <summary>
        ''' Rewrites SQL Server text to PostgreSQL. procKind tells "p" (procedure) or "f"
        ''' (function) for a name called with EXEC; without it, calls become CALL.
        ''' </summary>
        Public Function Rewrite(sql As String, Optional procKind As Func(Of String, String) = Nothing, Optional positional As Boolean = False) As String
            Dim literals As New List(Of String)
            Dim s = Regex.Replace(sql, "'(?:[^']|'')*'", Function(m)
                                                              literals.Add(m.Value)
                                                              Return ChrW(1) & (literals.Count - 1) & ChrW(2)
                                                          End Function)
            s = Regex.Replace(s, "\bWITH\s*\(\s*NOLOCK\s*\)", "", Opt)
            s = Regex.Replace(s, "(\w)\.\.(\w)", "$1.$2")
            s = Regex.Replace(s, "\bdbo\.", "", Opt)
            s = Regex.Replace(s, "\[([^\]]+)\]", Function(m) If(Regex.IsMatch(m.Groups(1).Value, "^\w+$"), m.Groups(1).Value, """" & m.Groups(1).Value & """"))
            s = Regex.Replace(s, "@@VERSION\b", "version()", Opt)
            s = Regex.Replace(s, "@@IDENTITY\b", "sqlserver_identity()", Opt)
            s = Regex.Replace(s, "\bFORMAT\s*\(", "sqlserver_format(", Opt)
            If positional Then
                Dim n = 0
                s = Regex.Replace(s, "\?", Function(m)
                                               n += 1
                                               Return "@adodb_p" & n
                                           End Function)
            End If
            s = RewriteConvert(s)
            s = RewriteOrderBy(s)
            s = RewriteTop(s)
            s = String.Join("; ", SplitTopLevel(s, ";"c).Where(Function(t) t.Trim() <> "").Select(Function(t) RewriteStatement(t.Trim(), procKind)))
            Return Regex.Replace(s, "\x01(\d+)\x02", Function(m) literals(CInt(m.Groups(1).Value)))
        End Function

        ' ---- one statement of a batch

        Private ReadOnly SqlVerbs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "INSERT", "UPDATE", "DELETE", "WITH", "CREATE", "ALTER", "DROP", "TRUNCATE", "BEGIN",
            "COMMIT", "ROLLBACK", "SET", "DO", "CALL", "DECLARE", "GRANT", "REVOKE", "VACUUM", "ANALYZE",
            "EXPLAIN", "SHOW", "VALUES", "TABLE", "LOCK", "IF", "DBCC", "START", "SAVEPOINT", "RELEASE",
            "PERFORM", "COPY", "RESET", "DISCARD", "MERGE", "COMMENT", "REFRESH", "REINDEX"}

        Private Function RewriteStatement(st As String, procKind As Func(Of String, String)) As String
            If Regex.IsMatch(st, "^DBCC\s+USEROPTIONS$", Opt) Then Return "SELECT * FROM sqlserver_useroptions"

            If Regex.IsMatch(st, "^DELETE\s+(?!FROM\b)", Opt) Then Return Regex.Replace(st, "^DELETE\s+", "DELETE FROM ", Opt)

            Dim m = Regex.Match(st, "^IF\s+(NOT\s+)?EXISTS\s*\(", Opt)
            If m.Success Then
                Dim close = MatchParen(st, m.Index + m.Length - 1)
                Dim b = Regex.Match(st.Substring(close + 1), "^\s*BEGIN\b(.*)\bEND\s*$", Opt)
                If b.Success Then
                    Dim body = SplitTopLevel(b.Groups(1).Value, ";"c).Where(Function(t) t.Trim() <> "").
                        Select(Function(t) Regex.Replace(RewriteStatement(t.Trim(), procKind), "^SELECT\b", "PERFORM", Opt))
                    Return "DO $adodb$ BEGIN IF " & st.Substring(2, close - 1).Trim() & " THEN " &
                        String.Join("; ", body) & "; END IF; END $adodb$"
                End If
            End If

            m = Regex.Match(st, "^(EXEC(?:UTE)?\s+)?([A-Za-z_][\w.]*)(?:\s+(.*))?$", Opt)
            If m.Success AndAlso (m.Groups(1).Success OrElse Not SqlVerbs.Contains(m.Groups(2).Value)) Then
                Dim name = m.Groups(2).Value
                Dim args = "(" & m.Groups(3).Value.Trim() & ")"
                Return If(procKind IsNot Nothing AndAlso procKind(name) = "f", "SELECT * FROM " & name & args, "CALL " & name & args)
            End If
            Return st
        End Function

        ' ---- CONVERT, ORDER BY, TOP

        Private Function RewriteConvert(s As String) As String
            Do
                Dim m = Regex.Match(s, "\bCONVERT\s*\(", Opt)
                If Not m.Success Then Return s
                Dim open = m.Index + m.Length - 1
                Dim close = MatchParen(s, open)
                Dim args = SplitTopLevel(s.Substring(open + 1, close - open - 1), ","c)
                Dim type = args(0).Trim()
                If Regex.IsMatch(type, "^(small)?datetime2?$", Opt) Then type = "timestamp"
                s = s.Substring(0, m.Index) & "CAST(" & args(1).Trim() & " AS " & type & ")" & s.Substring(close + 1)
            Loop
        End Function

        Private Function RewriteOrderBy(s As String) As String
            Dim found = Regex.Matches(s, "\bORDER\s+BY\s+", Opt).Cast(Of Match)().Reverse()
            For Each m In found
                Dim start = m.Index + m.Length
                Dim e = ClauseEnd(s, start, "UNION|EXCEPT|INTERSECT|LIMIT|OFFSET|FOR|FETCH")
                ' As SQL Server, an ORDER BY that a set operator follows at the same level is refused.
                Dim setOp = Regex.Match(s.Substring(e), "^(UNION|EXCEPT|INTERSECT)\b", Opt)
                If setOp.Success Then Throw New InvalidOperationException("Incorrect syntax near the keyword '" & setOp.Value.ToUpper() & "'.")
                Dim items = SplitTopLevel(s.Substring(start, e - start), ","c).Select(
                    Function(it)
                        it = it.Trim()
                        If Regex.IsMatch(it, "\bNULLS\s+(FIRST|LAST)$", Opt) Then Return it
                        Return it & If(Regex.IsMatch(it, "\bDESC$", Opt), " NULLS LAST", " NULLS FIRST")
                    End Function)
                s = s.Substring(0, start) & String.Join(", ", items) & " " & s.Substring(e)
            Next
            Return s
        End Function

        Private Function RewriteTop(s As String) As String
            Dim rx As New Regex("\bSELECT(\s+DISTINCT)?\s+TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*", Opt)
            Do
                Dim m = rx.Match(s)
                If Not m.Success Then Return s
                Dim start = m.Index + m.Length
                Dim e = ClauseEnd(s, start, "UNION|EXCEPT|INTERSECT")
                Dim sel = "SELECT" & m.Groups(1).Value & " " & s.Substring(start, e - start).TrimEnd() &
                          " LIMIT " & m.Groups(2).Value & m.Groups(3).Value
                Dim branch = (e < s.Length AndAlso Char.IsLetter(s(e))) OrElse
                             Regex.IsMatch(s.Substring(0, m.Index), "\b(UNION(\s+ALL)?|EXCEPT|INTERSECT)\s*$", Opt)
                If branch Then sel = "(" & sel & ")"
                s = s.Substring(0, m.Index) & sel & " " & s.Substring(e)
            Loop
        End Function

        ' ---- scanning helpers (literals are already set aside, so only parentheses matter)

        ''' <summary>Where a clause starting at start ends: a ")" closing an outer level, ";", the end, or one of the words at the same level.</summary>
        Private Function ClauseEnd(s As String, start As Integer, words As String) As Integer
            Dim stopWord As New Regex("\G(?:" & words & ")\b", Opt)
            Dim depth = 0
            For i = start To s.Length - 1
                Select Case s(i)
                    Case "("c : depth += 1
                    Case ")"c
                        If depth = 0 Then Return i
                        depth -= 1
                    Case ";"c
                        If depth = 0 Then Return i
                    Case Else
                        If depth = 0 AndAlso Char.IsLetter(s(i)) AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) OrElse s(i - 1) = "_"c)) AndAlso stopWord.IsMatch(s, i) Then Return i
                End Select
            Next
            Return s.Length
        End Function

        Private Function MatchParen(s As String, open As Integer) As Integer
            Dim depth = 0
            For i = open To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If depth = 0 Then Return i
            Next
            Throw New ArgumentException("Unbalanced parentheses in SQL: " & s)
        End Function

        Private Function SplitTopLevel(s As String, sep As Char) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth = 0, last = 0
            For i = 0 To s.Length - 1
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If s(i) = sep AndAlso depth = 0 Then
                    parts.Add(s.Substring(last, i - last))
                    last = i + 1
                End If
            Next
            parts.Add(s.Substring(last))
            Return parts
        End Function

    End Module

End Namespace
