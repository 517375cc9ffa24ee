' Part of the SQL Server stand-in (see TdsStandIn.vb): turns the T-SQL forms of the project's SQL
' into PostgreSQL. String literals and -- comments are copied as they are.
Imports System.Text
Imports Npgsql

Module SqlText
    ' Returns the statement in PostgreSQL's form. Each @name becomes $n, matched to the request's
    ' parameters without regard to case; the parameters go into ordered in the order of their $n.
    Function ToPostgres(sql As String, args As List(Of KeyValuePair(Of String, NpgsqlParameter)), ordered As List(Of NpgsqlParameter)) As String
        Dim sb As New StringBuilder()
        Dim numbers As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim i = 0
        While i < sql.Length
            Dim j = SkipQuoted(sql, i)
            If j > i Then sb.Append(sql, i, j - i) : i = j : Continue While
            If sql(i) = "@"c Then
                j = i + 1
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c) : j += 1 : End While
                Dim name = sql.Substring(i, j - i)
                If Not numbers.ContainsKey(name) Then
                    Dim arg = If(args, New List(Of KeyValuePair(Of String, NpgsqlParameter))).FindIndex(Function(a) String.Equals(a.Key, name, StringComparison.OrdinalIgnoreCase))
                    If arg < 0 Then Throw New ArgumentException("Must declare the scalar variable """ & name & """.")
                    ordered.Add(args(arg).Value)
                    numbers(name) = ordered.Count
                End If
                sb.Append("$" & numbers(name)) : i = j : Continue While
            End If
            sb.Append(sql(i)) : i += 1
        End While
        Dim pg = RewriteCalls(sb.ToString(), "ISNULL", Function(a) "COALESCE(" & String.Join(",", a) & ")")
        pg = RewriteCalls(pg, "STR", Function(a) "LPAD(CAST(ROUND(" & a(0) & ") AS varchar), 10)")
        Return RewriteCalls(pg, "CONVERT", Function(a) "CAST(" & a(1) & " AS " & a(0).Trim().ToLower().Replace("nvarchar", "varchar") & ")")
    End Function

    ' Where a string literal or a -- comment starts at i, returns the index after it; else i.
    Private Function SkipQuoted(sql As String, i As Integer) As Integer
        If sql(i) = "'"c Then
            Dim j = i + 1
            Do While j < sql.Length
                If sql(j) = "'"c Then
                    If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 2 : Continue Do
                    Return j + 1
                End If
                j += 1
            Loop
            Return sql.Length
        End If
        If sql(i) = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
            Dim j = sql.IndexOf(ControlChars.Lf, i)
            Return If(j < 0, sql.Length, j)
        End If
        Return i
    End Function

    ' Replaces each call name(args) by what rewrite makes of its top-level arguments.
    Private Function RewriteCalls(sql As String, name As String, rewrite As Func(Of List(Of String), String)) As String
        Dim sb As New StringBuilder()
        Dim i = 0
        While i < sql.Length
            Dim j = SkipQuoted(sql, i)
            If j > i Then sb.Append(sql, i, j - i) : i = j : Continue While
            Dim open = i + name.Length
            While open < sql.Length AndAlso sql(open) = " "c : open += 1 : End While
            If String.Compare(sql, i, name, 0, name.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
               open < sql.Length AndAlso sql(open) = "("c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse "_.@$".Contains(sql(i - 1)))) Then
                Dim args As New List(Of String)
                Dim depth = 0, start = open + 1, k = open + 1
                While k < sql.Length
                    j = SkipQuoted(sql, k)
                    If j > k Then k = j : Continue While
                    If sql(k) = "("c Then depth += 1
                    If sql(k) = ")"c Then
                        If depth = 0 Then Exit While
                        depth -= 1
                    End If
                    If sql(k) = ","c AndAlso depth = 0 Then args.Add(sql.Substring(start, k - start)) : start = k + 1
                    k += 1
                End While
                args.Add(sql.Substring(start, k - start))
                sb.Append(rewrite(args.Select(Function(a) RewriteCalls(a, name, rewrite)).ToList()))
                i = k + 1 : Continue While
            End If
            sb.Append(sql(i)) : i += 1
        End While
        Return sb.ToString()
    End Function
End Module
