' Stand-in for SQL Server: rewrites the four SQL Server constructs MariaDB rejects and leaves all else as it is:
' SELECT TOP n, bare bussp_ procedure calls, UPDATE ... SET ... FROM ..., DATEDIFF(unit, a, b).
Imports System.Text.RegularExpressions

Public Module SqlRewriter
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant
    Private ReadOnly TopRx As New Regex("\bSELECT\s+(?:DISTINCT\s+)?(TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*)", Opts)
    Private ReadOnly ProcRx As New Regex("^\s*(?:EXEC(?:UTE)?\s+)?(bussp_\w+)\b", Opts)
    Private ReadOnly UpdateRx As New Regex("^\s*UPDATE\s+(.+?)\s+SET\s", Opts)
    Private ReadOnly FromRx As New Regex("\bFROM\b", Opts)
    Private ReadOnly WhereRx As New Regex("\bWHERE\b", Opts)
    Private ReadOnly DateDiffRx As New Regex("\bDATEDIFF\s*(\()\s*(ss|s|second|mi|n|minute|hh|hour|dd|d|day)\s*,", Opts)

    Public Function Rewrite(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return sql
        sql = RewriteDateDiff(sql)
        sql = RewriteTop(sql)
        sql = RewriteUpdateFrom(sql)
        Return RewriteProcCall(sql)
    End Function

    ' SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n, at the end of its own (sub)query.
    Private Function RewriteTop(sql As String) As String
        Do
            Dim masked = Mask(sql)
            Dim found = TopRx.Matches(masked)
            If found.Count = 0 Then Return sql
            Dim m = found(found.Count - 1) ' last first: inner subqueries before outer ones
            Dim close = ScopeEnd(masked, m.Index)
            Dim limitAt = If(close = masked.Length, EndOfStatement(masked), masked.Substring(0, close).TrimEnd().Length)
            Dim n = m.Groups(2).Value & m.Groups(3).Value
            sql = sql.Insert(limitAt, " LIMIT " & n).Remove(m.Groups(1).Index, m.Groups(1).Length)
        Loop
    End Function

    ' [EXEC[UTE]] bussp_name arg, arg ... -> CALL bussp_name(arg, arg ...), arguments kept as written.
    Private Function RewriteProcCall(sql As String) As String
        Dim masked = Mask(sql)
        Dim m = ProcRx.Match(masked)
        If Not m.Success Then Return sql
        Dim argsEnd = EndOfStatement(masked)
        Dim args = sql.Substring(m.Index + m.Length, Math.Max(0, argsEnd - m.Index - m.Length)).Trim()
        Return "CALL " & m.Groups(1).Value & "(" & args & ")" & sql.Substring(Math.Max(argsEnd, m.Index + m.Length))
    End Function

    ' UPDATE target SET assignments FROM joins [WHERE cond] -> UPDATE joins SET assignments [WHERE cond].
    Private Function RewriteUpdateFrom(sql As String) As String
        Dim masked = Mask(sql)
        Dim u = UpdateRx.Match(masked)
        If Not u.Success Then Return sql
        Dim setsStart = u.Index + u.Length
        Dim fromM = FirstAtTopLevel(FromRx, masked, setsStart)
        If fromM Is Nothing Then Return sql
        Dim whereM = FirstAtTopLevel(WhereRx, masked, setsStart)
        If whereM IsNot Nothing AndAlso whereM.Index < fromM.Index Then Return sql
        Dim joinsStart = fromM.Index + fromM.Length
        Dim joinsEnd = If(whereM Is Nothing, EndOfStatement(masked), whereM.Index)
        Dim target = sql.Substring(u.Groups(1).Index, u.Groups(1).Length)
        Dim joins = sql.Substring(joinsStart, joinsEnd - joinsStart).Trim()
        Dim sets = sql.Substring(setsStart, fromM.Index - setsStart).Trim()
        ' T-SQL adds the target when FROM does not name it; MariaDB needs it listed.
        If Not Regex.IsMatch(Mask(joins), "(?<![\w.])" & Regex.Escape(target) & "(?!\w)", Opts) Then joins = target & ", " & joins
        Return sql.Substring(0, u.Groups(1).Index) & joins & " SET " & sets &
               If(whereM Is Nothing, "", " ") & sql.Substring(joinsEnd)
    End Function

    ' DATEDIFF(unit, a, b) with a SQL Server unit and three arguments -> TIMESTAMPDIFF(UNIT, a, b).
    Private Function RewriteDateDiff(sql As String) As String
        Dim masked = Mask(sql)
        Dim found = DateDiffRx.Matches(masked)
        For k = found.Count - 1 To 0 Step -1 ' right to left keeps earlier indexes valid
            Dim m = found(k)
            If TopLevelCommas(masked, m.Groups(1).Index) <> 2 Then Continue For
            Dim unit As String
            Select Case m.Groups(2).Value.ToLowerInvariant()
                Case "s", "ss", "second" : unit = "SECOND"
                Case "mi", "n", "minute" : unit = "MINUTE"
                Case "hh", "hour" : unit = "HOUR"
                Case Else : unit = "DAY"
            End Select
            sql = sql.Remove(m.Index, m.Length).Insert(m.Index, "TIMESTAMPDIFF(" & unit & ",")
        Next
        Return sql
    End Function

    ' --- small tokenizer helpers -------------------------------------------------------------

    ' Copy of sql with the contents of '...' strings ('' is an escaped quote) and of comments
    ' blanked to spaces: same length, so a regex on it sees only code and its indexes fit sql.
    Private Function Mask(sql As String) As String
        Dim c = sql.ToCharArray()
        Dim i = 0
        Do While i < c.Length
            Dim stopAt As Integer
            If c(i) = "'"c Then
                stopAt = i + 1
                Do While stopAt < c.Length
                    If c(stopAt) <> "'"c Then
                        stopAt += 1
                    ElseIf stopAt + 1 < c.Length AndAlso c(stopAt + 1) = "'"c Then
                        stopAt += 2
                    Else
                        Exit Do
                    End If
                Loop
                Blank(c, i + 1, stopAt)
                i = stopAt + 1
            ElseIf String.CompareOrdinal(sql, i, "--", 0, 2) = 0 Then
                stopAt = sql.IndexOf(ControlChars.Lf, i)
                If stopAt < 0 Then stopAt = c.Length
                Blank(c, i, stopAt)
                i = stopAt
            ElseIf String.CompareOrdinal(sql, i, "/*", 0, 2) = 0 Then
                stopAt = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                stopAt = If(stopAt < 0, c.Length, stopAt + 2)
                Blank(c, i, stopAt)
                i = stopAt
            Else
                i += 1
            End If
        Loop
        Return New String(c)
    End Function

    Private Sub Blank(c As Char(), fromIndex As Integer, toIndex As Integer)
        For j = fromIndex To Math.Min(toIndex, c.Length) - 1
            If c(j) <> ControlChars.Lf Then c(j) = " "c
        Next
    End Sub

    ' Index of the ')' closing the parentheses around position start, or the text's length at top level.
    Private Function ScopeEnd(masked As String, start As Integer) As Integer
        Dim depth = 0
        For j = start To masked.Length - 1
            If masked(j) = "("c Then depth += 1
            If masked(j) = ")"c Then depth -= 1
            If depth < 0 Then Return j
        Next
        Return masked.Length
    End Function

    ' First match at or after start that is at the same paren depth as start.
    Private Function FirstAtTopLevel(rx As Regex, masked As String, start As Integer) As Match
        Dim depth = 0, j = start
        For Each m As Match In rx.Matches(masked, start)
            Do While j < m.Index
                If masked(j) = "("c Then depth += 1
                If masked(j) = ")"c Then depth -= 1
                j += 1
            Loop
            If depth = 0 Then Return m
        Next
        Return Nothing
    End Function

    ' Number of commas directly inside the parentheses opened at openIndex.
    Private Function TopLevelCommas(masked As String, openIndex As Integer) As Integer
        Dim depth = 0, commas = 0
        For j = openIndex To masked.Length - 1
            If masked(j) = "("c Then depth += 1
            If masked(j) = ")"c Then depth -= 1
            If depth = 0 Then Return commas
            If depth = 1 AndAlso masked(j) = ","c Then commas += 1
        Next
        Return commas
    End Function

    ' End of the statement's code: before trailing whitespace, comments and one ';'.
    Private Function EndOfStatement(masked As String) As Integer
        Dim e = masked.TrimEnd().Length
        If e > 0 AndAlso masked(e - 1) = ";"c Then e = masked.Substring(0, e - 1).TrimEnd().Length
        Return e
    End Function
End Module
