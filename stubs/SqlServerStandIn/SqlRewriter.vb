' Stand-in for SQL Server: rewrites the four SQL Server constructs MariaDB rejects and leaves all else as it is:
' SELECT TOP n, bare bussp_ procedure calls, UPDATE ... SET ... FROM ..., DATEDIFF(s, a, b).
Imports System.Text.RegularExpressions

Public Module SqlRewriter
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant
    Private ReadOnly TopRx As New Regex("\bSELECT\s+(TOP\s+(\d+)\s+)", Opts)
    Private ReadOnly ProcRx As New Regex("^\s*(bussp_\w+)\b", Opts)
    Private ReadOnly UpdateRx As New Regex("^\s*UPDATE\s+(.+?)\s+SET\s", Opts)
    Private ReadOnly FromRx As New Regex("\bFROM\b", Opts)
    Private ReadOnly WhereRx As New Regex("\bWHERE\b", Opts)
    Private ReadOnly DateDiffRx As New Regex("\bDATEDIFF\s*\(\s*s\s*,", Opts)

    Public Function Rewrite(sql As String) As String
        If String.IsNullOrWhiteSpace(sql) Then Return sql
        sql = RewriteDateDiff(sql)
        sql = RewriteTop(sql)
        sql = RewriteUpdateFrom(sql)
        Return RewriteProcCall(sql)
    End Function

    ' SELECT TOP n ... -> SELECT ... LIMIT n, at the end of the statement.
    Private Function RewriteTop(sql As String) As String
        Dim m As Match = TopRx.Match(Mask(sql))
        If Not m.Success Then Return sql
        Return sql.Insert(sql.TrimEnd().Length, " LIMIT " & m.Groups(2).Value).Remove(m.Groups(1).Index, m.Groups(1).Length)
    End Function

    ' bussp_name arg, arg ... -> CALL bussp_name(arg, arg ...), arguments kept as written.
    Private Function RewriteProcCall(sql As String) As String
        Dim m As Match = ProcRx.Match(sql)
        If Not m.Success Then Return sql
        Return "CALL " & m.Groups(1).Value & "(" & sql.Substring(m.Index + m.Length).Trim() & ")"
    End Function

    ' UPDATE target SET assignments FROM joins [WHERE cond] -> UPDATE joins SET assignments [WHERE cond].
    Private Function RewriteUpdateFrom(sql As String) As String
        Dim masked As String = Mask(sql)
        Dim u As Match = UpdateRx.Match(masked)
        If Not u.Success Then Return sql
        Dim setsStart As Integer = u.Index + u.Length
        Dim fromM As Match = FirstAtTopLevel(FromRx, masked, setsStart)
        If fromM Is Nothing Then Return sql
        Dim whereM As Match = FirstAtTopLevel(WhereRx, masked, setsStart)
        Dim joinsStart As Integer = fromM.Index + fromM.Length
        Dim joinsEnd As Integer = If(whereM Is Nothing, sql.Length, whereM.Index)
        Dim joins As String = sql.Substring(joinsStart, joinsEnd - joinsStart).Trim()
        Dim sets As String = sql.Substring(setsStart, fromM.Index - setsStart).Trim()
        Return sql.Substring(0, u.Groups(1).Index) & joins & " SET " & sets & " " & sql.Substring(joinsEnd)
    End Function

    ' DATEDIFF(s, a, b) -> TIMESTAMPDIFF(SECOND, a, b).
    Private Function RewriteDateDiff(sql As String) As String
        Dim found As MatchCollection = DateDiffRx.Matches(Mask(sql))
        For k As Integer = found.Count - 1 To 0 Step -1 ' right to left keeps earlier indexes valid
            sql = sql.Remove(found(k).Index, found(k).Length).Insert(found(k).Index, "TIMESTAMPDIFF(SECOND,")
        Next
        Return sql
    End Function

    ' Copy of sql with the contents of '...' strings ('' is an escaped quote) blanked to spaces: same length, so a
    ' regex on it sees only code and its indexes fit sql.
    Private Function Mask(sql As String) As String
        Dim c As Char() = sql.ToCharArray()
        Dim inString As Boolean = False
        For i As Integer = 0 To c.Length - 1
            If c(i) = "'"c Then
                inString = Not inString
            ElseIf inString Then
                c(i) = " "c
            End If
        Next
        Return New String(c)
    End Function

    ' First match at or after start that is at the same paren depth as start.
    Private Function FirstAtTopLevel(rx As Regex, masked As String, start As Integer) As Match
        Dim depth As Integer = 0
        Dim j As Integer = start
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
End Module
