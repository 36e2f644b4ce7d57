' Part of the SQL Server stand-in: rewrites the T-SQL forms that SynchroServer's own SQL uses into
' PostgreSQL's, and leaves everything else as written.
Option Strict On

Imports System.Text.RegularExpressions

Friend Module TSql

    Public Function Rewrite(sql As String) As String
        ' Even parts lie outside '...' literals; a doubled quote inside one makes an empty even part.
        Dim parts As String() = sql.Split("'"c)
        For i As Integer = 0 To parts.Length - 1 Step 2
            Dim part As String = parts(i)
            part = Regex.Replace(part, "\[([^\]]*)\]", Function(m) """" & FoldName(m.Groups(1).Value) & """")
            part = Regex.Replace(part, "GETDATE\(\)", "LOCALTIMESTAMP", RegexOptions.IgnoreCase)
            part = Regex.Replace(part, "CONVERT\(\s*date\s*,\s*([^()]+?)\s*\)", "CAST($1 AS date)", RegexOptions.IgnoreCase)
            part = Regex.Replace(part, "CONVERT\(\s*datetime\s*,\s*CONVERT\(\s*nvarchar\s*,\s*([^()]+?)\s*,\s*111\s*\)\s*,\s*111\s*\)", "CAST(CAST($1 AS date) AS timestamp)", RegexOptions.IgnoreCase)
            parts(i) = part
        Next
        sql = String.Join("'", parts)
        Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If top.Success Then
            sql = "SELECT " & sql.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value
        End If
        Return sql
    End Function

    ''' <summary>
    ''' A [bracketed] name as PostgreSQL folds an unquoted one: ASCII capitals lowered, all else kept.
    ''' </summary>
    Private Function FoldName(name As String) As String
        Return String.Concat(name.Select(Function(c) If(c >= "A"c AndAlso c <= "Z"c, Char.ToLowerInvariant(c), c)))
    End Function

End Module
