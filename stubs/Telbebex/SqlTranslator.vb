' Stand-in for the Warehouse Pro vendor library: turns the SQL Server (T-SQL) forms that the parts' SQL holds into
' MariaDB's, and the positional ? placeholders into @p0, @p1, ...: SELECT [DISTINCT] TOP n -> LIMIT n, [name] and
' [dbo].name -> `name`, N'..' -> '..', GETDATE() [-+ n] -> NOW() [-+ INTERVAL n DAY], ISNULL(a,b) -> IFNULL,
' LEN(x) -> CHAR_LENGTH(RTRIM(x)), CHARINDEX -> LOCATE, ISNUMERIC(x) -> a REGEXP test, SCOPE_IDENTITY() -> LAST_INSERT_ID(),
' CONVERT(type, x[, style]) and CAST(x AS type) (date styles 20/103/104/108/112 -> DATE_FORMAT), + between strings -> CONCAT,
' UPDATE t SET .. FROM t JOIN .. WHERE .. -> UPDATE t JOIN .. SET .. WHERE .., and \ in literals (T-SQL has no escapes).
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Telbebex.Data

    Friend NotInheritable Class SqlTranslator

        Private Structure Item
            Public Text As String
            Public Kind As Char ' W space, S string operand, O other, X separator, P plus
            Public Sub New(text As String, kind As Char)
                Me.Text = text : Me.Kind = kind
            End Sub
        End Structure

        Private Shared ReadOnly Separators As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "DISTINCT", "ALL", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "SET", "WHEN", "THEN", "ELSE", "AS",
            "BY", "LIKE", "IN", "IS", "VALUES", "HAVING", "UNION", "JOIN", "INNER", "OUTER", "CROSS", "LEFT", "RIGHT",
            "GROUP", "ORDER", "INTO", "UPDATE", "INSERT", "DELETE", "BETWEEN", "EXISTS", "ASC", "DESC", "ESCAPE", "OVER",
            "WITH", "IF", "BEGIN", "DECLARE", "RETURN", "EXEC"}
        Private Shared ReadOnly StringFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "LEFT", "RIGHT", "SUBSTRING", "LTRIM", "RTRIM", "REPLACE", "UPPER", "LOWER", "CONCAT"}
        Private Shared ReadOnly Operators As New HashSet(Of String) From {",", "=", "<", ">", "<=", ">=", "<>", "!="}

        Private ReadOnly toks As New List(Of String)
        Private ReadOnly kinds As New List(Of Char) ' W space/comment, S string, Q quoted name, I word, N number, P ?, O other
        Private pos As Integer
        Private params As Integer

        Public Shared Function Translate(sql As String) As String
            Dim n As Integer
            Return Translate(sql, n)
        End Function

        Public Shared Function Translate(sql As String, ByRef paramCount As Integer) As String
            ' SQL Server's switches around an INSERT of explicit IDs (037): MariaDB needs none of them.
            sql = Regex.Replace(sql, "\bALTER\s+TABLE\s+\S+\s+(NO)?CHECK\s+CONSTRAINT\s+ALL\b|\bSET\s+IDENTITY_INSERT\s+\S+\s+(ON|OFF)\b", "", RegexOptions.IgnoreCase)
            ' A batch that copies rows aside with SELECT * INTO (025 OpenCartImport), one statement a line:
            ' the lines become ;-separated statements and SELECT * INTO t FROM -> CREATE TABLE t SELECT * FROM.
            If Regex.IsMatch(sql, "\bSELECT\s+\*\s+INTO\s+\w+\s+FROM\b", RegexOptions.IgnoreCase) Then
                Dim lines As New List(Of String)
                For Each line As String In sql.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    If line.Trim() <> "" Then lines.Add(line.Trim())
                Next
                sql = Regex.Replace(String.Join(";" & ControlChars.Lf, lines), "\bSELECT\s+\*\s+INTO\s+(\w+)\s+FROM\b", "CREATE TABLE $1 SELECT * FROM", RegexOptions.IgnoreCase)
            End If
            ' A table made when missing (020): IF NOT EXISTS (SELECT .. sysobjects ..) CREATE TABLE .. [int] IDENTITY(1,1) ..
            ' PRIMARY KEY CLUSTERED (..) WITH (..) ON [PRIMARY]) ON [PRIMARY] -> CREATE TABLE IF NOT EXISTS .. int AUTO_INCREMENT ..
            If Regex.IsMatch(sql, "^\s*IF\s+NOT\s+EXISTS\s*\(\s*SELECT\s+\*\s+FROM\s+sysobjects\b[^)]*\)\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then
                sql = Regex.Replace(sql, "^\s*IF\s+NOT\s+EXISTS\s*\([^)]*\)\s*CREATE\s+TABLE\b", "CREATE TABLE IF NOT EXISTS", RegexOptions.IgnoreCase)
                sql = Regex.Replace(sql, "\[(int|datetime)\]|\bIDENTITY\s*\(\s*1\s*,\s*1\s*\)|\bCLUSTERED\b|\bWITH\s*\([^)]*\)|\bON\s+\[PRIMARY\]", Function(m) If(m.Groups(1).Success, m.Groups(1).Value, If(m.Value.StartsWith("I", StringComparison.OrdinalIgnoreCase), "AUTO_INCREMENT", "")), RegexOptions.IgnoreCase)
            End If
            ' After a UNION, SQL Server orders by a column of the first SELECT named with its table (018:
            ' ORDER BY operations.Date); MariaDB takes only the bare column name there.
            If Regex.IsMatch(sql, "\bUNION\b", RegexOptions.IgnoreCase) Then
                sql = Regex.Replace(sql, "(\bORDER\s+BY\s+)\w+\.(\[?\w+\]?)(?=[^()]*$)", "$1$2", RegexOptions.IgnoreCase)
                ' An expression there (035: ORDER BY SUBSTRING(g.Catalog3,166,15)) becomes the name it is selected as.
                Dim last As Match = Regex.Match(sql, "\bORDER\s+BY\s+(\w+\s*\([^()]*\))\s*$", RegexOptions.IgnoreCase)
                For Each col As Match In Regex.Matches(sql, "(\w+\s*\([^()]*\))\s+AS\s+(\[?\w+\]?)", RegexOptions.IgnoreCase)
                    If last.Success AndAlso String.Equals(Regex.Replace(col.Groups(1).Value, "\s", ""), Regex.Replace(last.Groups(1).Value, "\s", ""), StringComparison.OrdinalIgnoreCase) Then
                        sql = sql.Substring(0, last.Groups(1).Index) & col.Groups(2).Value
                        Exit For
                    End If
                Next
            End If
            Dim tr As New SqlTranslator(sql)
            Dim result As String = Join(tr.Seq(Nothing))
            paramCount = tr.params
            Return result
        End Function

        Private Sub New(sql As String)
            Dim i As Integer = 0, n As Integer = sql.Length
            While i < n
                Dim c As Char = sql(i), j As Integer = i + 1, kind As Char = "O"c, text As String = Nothing
                Dim nx As Char = If(i + 1 < n, sql(i + 1), ChrW(0))
                If Char.IsWhiteSpace(c) Then
                    While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                    kind = "W"c
                ElseIf c = "-"c AndAlso nx = "-"c Then
                    j = sql.IndexOf(ControlChars.Lf, i) : If j < 0 Then j = n
                    kind = "W"c
                ElseIf c = "/"c AndAlso nx = "*"c Then
                    j = sql.IndexOf("*/", i + 2) : j = If(j < 0, n, j + 2)
                    kind = "W"c
                ElseIf c = "'"c OrElse c = """"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nx = "'"c) Then
                    Dim q As Char = If(c = """"c, """"c, "'"c), start As Integer = If(c = q, i, i + 1)
                    j = start + 1
                    While j < n
                        If sql(j) = q Then
                            If j + 1 < n AndAlso sql(j + 1) = q Then j += 2 : Continue While
                            j += 1 : Exit While
                        End If
                        j += 1
                    End While
                    kind = "S"c : text = sql.Substring(start, j - start).Replace("\", "\\") ' T-SQL has no escapes in literals
                ElseIf c = "["c OrElse c = "`"c Then
                    j = sql.IndexOf(If(c = "["c, "]"c, "`"c), i + 1) : j = If(j < 0, n, j + 1)
                    kind = "Q"c : text = "`" & sql.Substring(i + 1, Math.Max(0, j - i - 2)) & "`"
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c Then
                    While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".IndexOf(sql(j)) >= 0) : j += 1 : End While
                    kind = "I"c
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                    While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                    kind = "N"c
                ElseIf c = "?"c Then
                    kind = "P"c
                ElseIf (c = "<"c AndAlso (nx = "="c OrElse nx = ">"c)) OrElse ((c = ">"c OrElse c = "!"c) AndAlso nx = "="c) Then
                    j = i + 2
                End If
                toks.Add(If(text, sql.Substring(i, j - i))) : kinds.Add(kind)
                i = j
            End While
        End Sub

        ' Reads items up to the matching ")" or END (or the end), folding groups, calls and CASE ... END into one item.
        Private Function Seq(closer As String) As List(Of Item)
            Dim items As New List(Of Item)
            Dim limit As String = Nothing
            While pos < toks.Count
                Dim s As String = toks(pos), kind As Char = kinds(pos), u As String = s.ToUpperInvariant()
                If closer = ")" AndAlso kind = "O"c AndAlso s = ")" Then pos += 1 : Exit While
                If closer = "END" AndAlso kind = "I"c AndAlso u = "END" Then pos += 1 : Exit While
                pos += 1
                Select Case kind
                    Case "W"c, "S"c
                        items.Add(New Item(s, kind))
                    Case "P"c
                        items.Add(New Item("@p" & params, "O"c)) : params += 1
                    Case "N"c
                        items.Add(New Item(s, "O"c))
                    Case "Q"c, "I"c
                        If (u = "DBO" OrElse u = "`DBO`") AndAlso pos < toks.Count AndAlso toks(pos) = "." Then
                            pos += 1 ' [dbo].name -> name
                        ElseIf kind = "I"c AndAlso u = "TOP" AndAlso {"SELECT", "DISTINCT", "ALL"}.Contains(PrevWord(items)) AndAlso NextKind() = "N"c Then
                            SkipSpace() : limit = toks(pos) : pos += 1
                        ElseIf kind = "I"c AndAlso u = "CASE" Then
                            items.Add(New Item(s & Join(Seq("END")) & "END", "O"c))
                        ElseIf kind = "I"c AndAlso (Not Separators.Contains(u) OrElse u = "LEFT" OrElse u = "RIGHT") AndAlso NextText() = "(" Then
                            SkipSpace() : pos += 1
                            items.Add([Call](s, u, SplitArgs(Seq(")"))))
                        ElseIf kind = "I"c AndAlso Separators.Contains(u) Then
                            items.Add(New Item(s, "X"c))
                        Else
                            items.Add(New Item(s, "O"c))
                        End If
                    Case Else
                        If s = "(" Then
                            Dim inner As List(Of Item) = Seq(")")
                            items.Add(New Item("(" & Join(inner) & ")", If(IsString(inner), "S"c, "O"c)))
                        ElseIf s = "+" Then
                            items.Add(New Item(s, "P"c))
                        ElseIf s = ";" Then
                            If limit IsNot Nothing Then items.Add(New Item(" LIMIT " & limit, "X"c)) : limit = Nothing
                            items.Add(New Item(s, "X"c))
                        Else
                            items.Add(New Item(s, If(Operators.Contains(s), "X"c, "O"c)))
                        End If
                End Select
            End While
            If limit IsNot Nothing Then items.Add(New Item(" LIMIT " & limit, "X"c))
            items = Concat(items)
            Return If(closer Is Nothing, UpdateFrom(items), items)
        End Function

        ' UPDATE t SET ... FROM t JOIN ... WHERE ... -> UPDATE t JOIN ... SET ... WHERE ...
        Private Shared Function UpdateFrom(items As List(Of Item)) As List(Of Item)
            Dim u As Integer = items.FindIndex(Function(x) x.Kind <> "W"c)
            If u < 0 OrElse items(u).Text.ToUpperInvariant() <> "UPDATE" Then Return items
            Dim setAt As Integer = Word(items, "SET", u), fromAt As Integer = Word(items, "FROM", setAt)
            If setAt < 0 OrElse fromAt < 0 OrElse items.Skip(u).Take(fromAt - u).Any(Function(x) x.Text = ";") Then Return items
            Dim endAt As Integer = Word(items, "WHERE", fromAt)
            If endAt < 0 Then endAt = items.Count
            Return items.Take(u + 1).Concat({New Item(" ", "W"c)}).Concat(items.Skip(fromAt + 1).Take(endAt - fromAt - 1)).
                Concat({New Item(" ", "W"c)}).Concat(items.Skip(setAt).Take(fromAt - setAt)).Concat(items.Skip(endAt)).ToList()
        End Function

        Private Shared Function Word(items As List(Of Item), w As String, after As Integer) As Integer
            If after < 0 Then Return -1
            Return items.FindIndex(after + 1, Function(x) x.Kind = "X"c AndAlso x.Text.ToUpperInvariant() = w)
        End Function

        Private Function [Call](name As String, u As String, args As List(Of List(Of Item))) As Item
            Dim a As List(Of String) = args.Select(Function(x) Join(x)).ToList()
            Select Case u
                Case "GETDATE"
                    ' GETDATE() - n counts days
                    Dim save As Integer = pos
                    SkipSpace()
                    If pos < toks.Count AndAlso (toks(pos) = "-" OrElse toks(pos) = "+") Then
                        Dim op As String = toks(pos)
                        pos += 1 : SkipSpace()
                        If pos < toks.Count AndAlso kinds(pos) = "N"c Then
                            pos += 1
                            Return New Item("(NOW() " & op & " INTERVAL " & toks(pos - 1) & " DAY)", "O"c)
                        End If
                    End If
                    pos = save
                    Return New Item("NOW()", "O"c)
                Case "ISNULL"
                    If a.Count = 2 Then Return New Item("IFNULL(" & a(0) & "," & a(1) & ")", If(IsString(args(0)), "S"c, "O"c)) ' typed as its first argument
                Case "LEN"
                    Return New Item("CHAR_LENGTH(RTRIM(" & a(0) & "))", "O"c)
                Case "CHARINDEX"
                    Return New Item("LOCATE(" & String.Join(",", a) & ")", "O"c)
                Case "ISNUMERIC"
                    Return New Item("IFNULL((" & a(0) & ") REGEXP '^[[:space:]]*[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)[[:space:]]*$',0)", "O"c)
                Case "SCOPE_IDENTITY"
                    Return New Item("LAST_INSERT_ID()", "O"c)
                Case "CAST"
                    Dim arg As List(Of Item) = args(0)
                    Dim asAt As Integer = arg.FindLastIndex(Function(x) x.Kind = "X"c AndAlso x.Text.ToUpperInvariant() = "AS")
                    If asAt > 0 Then
                        Dim tp As String = MapType(Join(arg.Skip(asAt + 1)))
                        Return New Item("CAST(" & Join(arg.Take(asAt)) & " AS " & tp & ")", If(tp.StartsWith("CHAR"), "S"c, "O"c))
                    End If
                Case "CONVERT"
                    If a.Count >= 2 Then
                        Dim m As Match = Regex.Match(a(0).Trim(), "^\w+\s*\(\s*(\d+)\s*\)$")
                        Dim tp As String = MapType(a(0))
                        If Not tp.StartsWith("CHAR") Then Return New Item("CAST(" & a(1) & " AS " & tp & ")", "O"c)
                        Dim fmt As String = Nothing
                        If a.Count > 2 AndAlso Not IsString(args(1)) Then fmt = DateStyle(a(2).Trim())
                        Dim res As String = If(fmt Is Nothing, "CAST(" & a(1) & " AS CHAR)", "DATE_FORMAT(" & a(1) & ",'" & fmt & "')")
                        If m.Success Then res = "LEFT(" & res & "," & m.Groups(1).Value & ")"
                        Return New Item(res, "S"c)
                    End If
            End Select
            Return New Item(name & "(" & String.Join(",", a) & ")", If(StringFunctions.Contains(u), "S"c, "O"c))
        End Function

        Private Shared Function DateStyle(style As String) As String
            Select Case style
                Case "20", "120" : Return "%Y-%m-%d %H:%i:%s"
                Case "103" : Return "%d/%m/%Y"
                Case "104" : Return "%d.%m.%Y"
                Case "108" : Return "%H:%i:%s"
                Case "112" : Return "%Y%m%d"
            End Select
            Return Nothing
        End Function

        Private Shared Function MapType(sqlType As String) As String
            Dim m As Match = Regex.Match(sqlType.Trim(), "^(\w+)\s*(\(\s*([^)]*)\))?$")
            If Not m.Success Then Return sqlType
            Dim arg As String = m.Groups(3).Value.Trim()
            Select Case m.Groups(1).Value.ToLowerInvariant()
                Case "varchar", "nvarchar", "char", "nchar", "text", "ntext"
                    Return If(arg = "" OrElse arg.ToLowerInvariant() = "max", "CHAR", "CHAR(" & arg & ")")
                Case "float", "real" : Return "DOUBLE"
                Case "int", "integer", "smallint", "tinyint", "bigint", "bit" : Return "SIGNED"
                Case "decimal", "numeric" : Return If(arg = "", "DECIMAL", "DECIMAL(" & arg & ")")
                Case "money", "smallmoney" : Return "DECIMAL(19,4)"
                Case "datetime", "smalldatetime", "datetime2" : Return "DATETIME"
            End Select
            Return sqlType.Trim()
        End Function

        ' string + string (an operand that is a literal, a group of one, or a string function) -> CONCAT(...)
        Private Shared Function Concat(items As List(Of Item)) As List(Of Item)
            Dim result As New List(Of Item), seg As New List(Of Item)
            For Each it As Item In items.Concat({New Item("", "X"c)})
                If it.Kind <> "X"c Then seg.Add(it) : Continue For
                Dim first As Integer = seg.FindIndex(Function(x) x.Kind <> "W"c), last As Integer = seg.FindLastIndex(Function(x) x.Kind <> "W"c)
                If first >= 0 AndAlso seg.Any(Function(x) x.Kind = "P"c) Then
                    Dim ops As New List(Of List(Of Item)) From {New List(Of Item)}
                    For Each x As Item In seg.Skip(first).Take(last - first + 1)
                        If x.Kind = "P"c Then ops.Add(New List(Of Item)) Else ops(ops.Count - 1).Add(x)
                    Next
                    If ops.Any(Function(op) op.FirstOrDefault(Function(x) x.Kind <> "W"c).Kind = "S"c) Then
                        Dim text As String = "CONCAT(" & String.Join(", ", ops.Select(Function(op) Join(op).Trim())) & ")"
                        seg = seg.Take(first).Concat({New Item(text, "S"c)}).Concat(seg.Skip(last + 1)).ToList()
                    End If
                End If
                result.AddRange(seg) : seg.Clear()
                If it.Text <> "" Then result.Add(it)
            Next
            Return result
        End Function

        Private Shared Function SplitArgs(items As List(Of Item)) As List(Of List(Of Item))
            Dim args As New List(Of List(Of Item)) From {New List(Of Item)}
            For Each x As Item In items
                If x.Kind = "X"c AndAlso x.Text = "," Then args.Add(New List(Of Item)) Else args(args.Count - 1).Add(x)
            Next
            Return args
        End Function

        Private Shared Function IsString(items As List(Of Item)) As Boolean
            Dim real As List(Of Item) = items.Where(Function(x) x.Kind <> "W"c).ToList()
            Return real.Count = 1 AndAlso real(0).Kind = "S"c
        End Function

        Private Shared Function Join(items As IEnumerable(Of Item)) As String
            Dim sb As New StringBuilder()
            For Each x As Item In items : sb.Append(x.Text) : Next
            Return sb.ToString()
        End Function

        Private Shared Function PrevWord(items As List(Of Item)) As String
            Dim i As Integer = items.FindLastIndex(Function(x) x.Kind <> "W"c)
            Return If(i < 0, "", items(i).Text.ToUpperInvariant())
        End Function

        Private Sub SkipSpace()
            While pos < toks.Count AndAlso kinds(pos) = "W"c : pos += 1 : End While
        End Sub

        Private Function NextText() As String
            Dim i As Integer = pos
            While i < toks.Count AndAlso kinds(i) = "W"c : i += 1 : End While
            Return If(i < toks.Count, toks(i), "")
        End Function

        Private Function NextKind() As Char
            Dim i As Integer = pos
            While i < toks.Count AndAlso kinds(i) = "W"c : i += 1 : End While
            Return If(i < toks.Count, kinds(i), " "c)
        End Function

    End Class

End Namespace
