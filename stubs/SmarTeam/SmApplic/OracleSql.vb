' Part of the SmarTeam stand-in, which stands for SmarTeam on Oracle: the Oracle forms of the code's SQL that
' PostgreSQL lacks, rewritten into PostgreSQL's as a statement is handed to the database. In a query whose FROM
' lists tables with commas, a table named in "(+)" conditions becomes a LEFT JOIN on them and "rownum <= n" a
' LIMIT; "START WITH ... CONNECT BY PRIOR" becomes WITH RECURSIVE, LEVEL the depth, stopping where a row would
' repeat (as NOCYCLE does); a derived table without an alias gets one. Other statements pass unchanged.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Friend Module OracleSql
        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private Const Tail As String = "\b(group\s+by|order\s+by|having|union)\b|$"

        Friend Function ToPostgres(ByVal sql As String) As String
            Do
                Dim flat = Masked(sql), before = sql
                Dim m = Regex.Match(flat, "\bconnect\s+by\b", Opts)
                If m.Success Then
                    sql = ConnectBy(sql, flat, m.Index)
                Else
                    m = Regex.Match(flat, "\(\s*\+\s*\)|\brownum\b", Opts)
                    If m.Success Then
                        sql = Joins(sql, flat, m.Index)
                    Else
                        For Each d As Match In Regex.Matches(flat, "\bfrom\s*\(", Opts)
                            Dim close = Scope(flat, d.Index + d.Length).Item2
                            If close < flat.Length AndAlso Regex.IsMatch(flat.Substring(close + 1), "^\s*($|\)|(where|group|order|union|having)\b)", Opts) Then Return ToPostgres(sql.Insert(close + 1, " derived" & close))
                        Next
                    End If
                End If
                If sql = before Then Return sql
            Loop
        End Function

        ''' <summary>The statement with the text of its string literals blanked, so that only its own words and parentheses are seen.</summary>
        Private Function Masked(ByVal sql As String) As String
            Return Regex.Replace(sql, "'[^']*'", Function(m) "'" & New String("_"c, m.Length - 2) & "'")
        End Function

        ''' <summary>Start and end of the (sub)query around pos: inside its parentheses, or the whole statement.</summary>
        Private Function Scope(ByVal flat As String, ByVal pos As Integer) As Tuple(Of Integer, Integer)
            Dim first = 0, last = flat.Length, depth = 0
            For i = pos - 1 To 0 Step -1
                depth += If(flat(i) = ")"c, 1, If(flat(i) = "("c, -1, 0))
                If depth < 0 Then first = i + 1 : Exit For
            Next
            depth = 0
            For i = pos To flat.Length - 1
                depth += If(flat(i) = "("c, 1, If(flat(i) = ")"c, -1, 0))
                If depth < 0 Then last = i : Exit For
            Next
            Return Tuple.Create(first, last)
        End Function

        ''' <summary>The scope's text with what lies inside its own parentheses blanked: its keywords, commas and ANDs alone.</summary>
        Private Function Outline(ByVal flat As String, ByVal s As Tuple(Of Integer, Integer)) As String
            Dim b As New StringBuilder, depth = 0
            For i = s.Item1 To s.Item2 - 1
                If flat(i) = ")"c Then depth -= 1
                b.Append(If(depth > 0, " "c, flat(i)))
                If flat(i) = "("c Then depth += 1
            Next
            Return b.ToString()
        End Function

        ''' <summary>The statement's text from a to b of the scope, split where the separator stands at the scope's own level.</summary>
        Private Function Parts(ByVal sql As String, ByVal top As String, ByVal offset As Integer, ByVal a As Integer, ByVal b As Integer, ByVal separator As String) As List(Of String)
            Dim result As New List(Of String), prev = a
            For Each m As Match In Regex.Matches(top.Substring(a, b - a), separator, Opts)
                result.Add(sql.Substring(offset + prev, a + m.Index - prev).Trim())
                prev = a + m.Index + m.Length
            Next
            result.Add(sql.Substring(offset + prev, b - prev).Trim())
            Return result
        End Function

        Private Function Matched(ByVal top As String, ByVal pattern As String, ByVal from As Integer) As Match
            Return New Regex(pattern, Opts).Match(top, from)
        End Function

        ''' <summary>(+) conditions and ROWNUM in the WHERE of the query around pos.</summary>
        Private Function Joins(ByVal sql As String, ByVal flat As String, ByVal pos As Integer) As String
            Dim s = Scope(flat, pos), top = Outline(flat, s)
            Dim f = Matched(top, "\bfrom\b", 0), w = Matched(top, "\bwhere\b", f.Index + f.Length)
            If Not f.Success OrElse Not w.Success Then Return sql
            Dim t = Matched(top, Tail, w.Index + w.Length)
            Dim items = Parts(sql, top, s.Item1, f.Index + f.Length, w.Index, ",")
            Dim ons As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            Dim kept As New List(Of String), limit = ""
            For Each c In Parts(sql, top, s.Item1, w.Index + w.Length, t.Index, "\band\b")
                Dim r = Regex.Match(c, "^rownum\s*(<=?)\s*(\d+)$", Opts), j = Regex.Match(c, "(\w+)\s*\.\s*\w+\s*\(\s*\+\s*\)")
                If r.Success Then
                    limit = " LIMIT " & (CLng(r.Groups(2).Value) - If(r.Groups(1).Value = "<", 1, 0))
                ElseIf j.Success Then
                    If Not ons.ContainsKey(j.Groups(1).Value) Then ons(j.Groups(1).Value) = New List(Of String)
                    ons(j.Groups(1).Value).Add(Regex.Replace(c, "\(\s*\+\s*\)", ""))
                Else
                    kept.Add(c)
                End If
            Next
            Dim aliasOf = Function(item As String) Regex.Match(item, "(\w+)$").Value
            If ons.Keys.Any(Function(k) Not items.Any(Function(i) aliasOf(i).Equals(k, StringComparison.OrdinalIgnoreCase))) Then Return sql
            Dim from = sql.Substring(s.Item1 + f.Index + f.Length, w.Index - f.Index - f.Length)
            If ons.Count > 0 Then
                from = " " & String.Join(" CROSS JOIN ", items.Where(Function(i) Not ons.ContainsKey(aliasOf(i)))) &
                       String.Concat(items.Where(Function(i) ons.ContainsKey(aliasOf(i))).Select(Function(i) " LEFT JOIN " & i & " ON " & String.Join(" AND ", ons(aliasOf(i))))) & " "
            End If
            Return sql.Substring(0, s.Item1 + f.Index + f.Length) & from & If(kept.Count > 0, "WHERE " & String.Join(" AND ", kept) & " ", "") &
                   sql.Substring(s.Item1 + t.Index, s.Item2 - s.Item1 - t.Index) & limit & sql.Substring(s.Item2)
        End Function

        ''' <summary>SELECT ... FROM table [WHERE ...] START WITH ... CONNECT BY [NOCYCLE] ... around pos, as WITH RECURSIVE.</summary>
        Private Function ConnectBy(ByVal sql As String, ByVal flat As String, ByVal pos As Integer) As String
            Dim s = Scope(flat, pos), top = Outline(flat, s)
            Dim f = Matched(top, "\bfrom\b", 0), sw = Matched(top, "\bstart\s+with\b", f.Index + 1)
            Dim cb = Matched(top, "\bconnect\s+by(\s+nocycle)?\b", sw.Index + 1), w = Matched(top, "\bwhere\b", f.Index + 1)
            If Not f.Success OrElse Not sw.Success OrElse Not cb.Success Then Return sql
            If Not w.Success OrElse w.Index > sw.Index Then w = sw
            Dim part = Function(a As Integer, b As Integer) sql.Substring(s.Item1 + a, b - a)
            Dim table = part(f.Index + f.Length, w.Index).Trim(), name = Regex.Match(table, "(\w+)$").Value
            Dim t = Matched(top, Tail, cb.Index + cb.Length)
            Dim parent = Regex.Replace(part(cb.Index + cb.Length, t.Index), "\bprior\s+(?:\w+\.)?(\w+)", "(connect_by_parent.r).$1", Opts)
            Return sql.Substring(0, s.Item1) & "WITH RECURSIVE connect_by (r, level) AS (SELECT " & name & ", 1 FROM " & table & " WHERE " & part(sw.Index + sw.Length, cb.Index) &
                   " UNION ALL SELECT " & name & ", connect_by_parent.level + 1 FROM " & table & ", connect_by connect_by_parent WHERE " & parent & ") CYCLE r SET is_cycle USING path " &
                   part(0, f.Index) & "FROM (SELECT (r).*, level FROM connect_by WHERE NOT is_cycle) " & name & " " & part(w.Index, sw.Index) & part(t.Index, s.Item2 - s.Item1) & sql.Substring(s.Item2)
        End Function
    End Module

End Namespace
