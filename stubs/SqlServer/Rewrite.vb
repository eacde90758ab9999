' Stand-in for SQL Server: rewrites the T-SQL the app sends into PostgreSQL and creates the shim objects it needs.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public Class TSqlError
    Inherits Exception
    Public Sub New(msg As String)
        MyBase.New(msg)
    End Sub
End Class

Public Module TSql
    Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Const LitOpen As Char = ChrW(1), LitClose As Char = ChrW(2)

    ' Identifiers of schema.sql, lower case -> as written, for giving result columns their case back.
    Public SchemaNames As New Dictionary(Of String, String)

    ' Functions and operators that give PostgreSQL the T-SQL built-ins and conversions the app relies on.
    Public Function ShimSql() As List(Of String)
        Dim l As New List(Of String)
        Dim f = Sub(sig As String, ret As String, body As String) l.Add("CREATE OR REPLACE FUNCTION " & sig & " RETURNS " & ret & " LANGUAGE sql IMMUTABLE AS $f$SELECT " & body & "$f$")
        f("tsql_num(text)", "numeric", "CASE WHEN btrim($1)='' THEN 0 ELSE btrim($1)::numeric END")
        For Each t In {"text", "integer", "bigint", "numeric", "timestamp"}
            f("isnull(" & t & "," & t & ")", t, "COALESCE($1,$2)")
        Next
        f("isnull(text,integer)", "text", "COALESCE($1,$2::text)")
        f("isnull(integer,text)", "integer", "COALESCE($1,tsql_num($2)::integer)")
        f("isnull(timestamp,text)", "timestamp", "COALESCE($1,CASE WHEN btrim($2)='' THEN timestamp '1900-01-01' ELSE $2::timestamp END)")
        ' SQL Server's STR fills the field with asterisks when the number does not fit; lpad here
        ' cuts the text down to the length instead.
        f("str(numeric)", "text", "lpad(round($1)::text,10)")
        f("str(numeric,integer)", "text", "lpad(round($1)::text,$2)")
        f("len(text)", "integer", "length(rtrim($1))")
        f("charindex(text,text)", "integer", "strpos($2,$1)")
        f("space(integer)", "text", "repeat(' ',$1)")
        f("replicate(text,integer)", "text", "repeat($1,$2)")
        ' SQL Server's ISNUMERIC also returns 1 for values such as currency symbols or exponent
        ' notation like '1e5'; this pattern accepts only plain signed decimals, so those give 0.
        f("isnumeric(text)", "integer", "CASE WHEN $1 ~ '^\s*[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)\s*$' THEN 1 ELSE 0 END")
        For Each p In {"year", "month", "day"}
            f(p & "(timestamp)", "integer", "extract(" & p & " from $1)::integer")
        Next
        ' As a STABLE function returning LOCALTIMESTAMP, this gives the start time of the current
        ' transaction, so every statement in one transaction sees the same value, whereas SQL
        ' Server's GETDATE reads the clock for each statement.
        l.Add("CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT LOCALTIMESTAMP'")
        l.Add("DO $d$BEGIN CREATE OPERATOR + (LEFTARG=text, RIGHTARG=text, FUNCTION=textcat); EXCEPTION WHEN duplicate_function THEN NULL; END$d$")
        ' T-SQL compares a character value with a number by converting the text to the number.
        Dim ops = {"=", "<>", "<", ">", "<=", ">="}
        Dim n = 0
        For Each num In {"smallint", "integer", "bigint", "numeric"}
            For Each side In {0, 1}
                For Each op In ops
                    n += 1
                    Dim lt = If(side = 0, "text", num), rt = If(side = 0, num, "text")
                    Dim le = If(side = 0, "tsql_num($1)", "$1"), re = If(side = 0, "$2", "tsql_num($2)")
                    f("tsql_cmp" & n & "(" & lt & "," & rt & ")", "boolean", le & " " & op & " " & re)
                    l.Add("DO $d$BEGIN CREATE OPERATOR " & op & " (LEFTARG=" & lt & ", RIGHTARG=" & rt & ", FUNCTION=tsql_cmp" & n & "); EXCEPTION WHEN duplicate_function THEN NULL; END$d$")
                Next
            Next
        Next
        Return l
    End Function

    ' Replaces string literals with markers, drops comments, resolves [bracketed] names.
    Public Function Mask(sql As String, lits As List(Of String)) As String
        Dim sb As New StringBuilder
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c))) Then
                If c <> "'"c Then i += 1
                Dim j = i + 1
                Dim s As New StringBuilder("'")
                While j < sql.Length
                    If sql(j) = "'"c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then
                            s.Append("''") : j += 2 : Continue While
                        End If
                        Exit While
                    End If
                    s.Append(sql(j)) : j += 1
                End While
                s.Append("'")
                sb.Append(LitOpen).Append(lits.Count).Append(LitClose)
                lits.Add(s.ToString())
                i = j + 1
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
                sb.Append(" "c)
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, sql.Length, e + 2)
                sb.Append(" "c)
            ElseIf c = "["c Then
                Dim e = sql.IndexOf("]"c, i)
                If e < 0 Then e = sql.Length
                Dim name = sql.Substring(i + 1, e - i - 1)
                sb.Append(If(Regex.IsMatch(name, "^[\w]+$"), name, """" & name & """"))
                i = e + 1
            ElseIf c = """"c Then
                Dim e = sql.IndexOf(""""c, i + 1)
                If e < 0 Then e = sql.Length - 1
                sb.Append(sql, i, e - i + 1)
                i = e + 1
            Else
                sb.Append(c) : i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Public Function Unmask(code As String, lits As List(Of String)) As String
        Return Regex.Replace(code, LitOpen & "(\d+)" & LitClose, Function(m) lits(Integer.Parse(m.Groups(1).Value)))
    End Function

    ' Splits a masked batch into statements at semicolons; for script files also before lines starting a new statement.
    Public Function Split(masked As String, script As Boolean) As List(Of String)
        Dim parts As IEnumerable(Of String) = masked.Split(";"c)
        If script Then parts = parts.SelectMany(Function(p) Regex.Split(p, "(?m)^(?=[ \t]*(?:CREATE|INSERT|ALTER|DROP|UPDATE|DELETE|SET)\b)", RegexOptions.IgnoreCase))
        Return parts.Where(Function(p) p.Trim() <> "").ToList()
    End Function

    ' Renders a parameter value as a PostgreSQL literal (strings go through the literal list).
    Public Function Literal(v As Object, lits As List(Of String)) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return "NULL"
        Dim s As String
        Select Case True
            Case TypeOf v Is String
                lits.Add("'" & CStr(v).Replace(ChrW(0), "").Replace("'", "''") & "'")
                Return LitOpen & (lits.Count - 1).ToString() & LitClose
            Case TypeOf v Is Boolean : Return If(CBool(v), "1", "0")
            Case TypeOf v Is DateTime : Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'::timestamp"
            Case TypeOf v Is Byte() : Return "'\x" & Convert.ToHexString(CType(v, Byte())) & "'::bytea"
            Case TypeOf v Is Guid : Return "'" & v.ToString() & "'"
            Case TypeOf v Is Double : s = CDbl(v).ToString("R", CultureInfo.InvariantCulture)
            Case TypeOf v Is Decimal : s = CDec(v).ToString(CultureInfo.InvariantCulture)
            Case Else : s = Convert.ToString(v, CultureInfo.InvariantCulture)
        End Select
        Return If(s.StartsWith("-"), "(" & s & ")", s)
    End Function

    ' Finds the index of the parenthesis closing the one at open (masked text has no literals to trip on).
    Private Function CloseParen(s As String, open As Integer) As Integer
        Dim d = 0
        For k = open To s.Length - 1
            If s(k) = "("c Then d += 1
            If s(k) = ")"c Then d -= 1 : If d = 0 Then Return k
        Next
        Return s.Length - 1
    End Function

    ' Splits the text between parentheses at top-level commas.
    Private Function Args(s As String) As List(Of String)
        Dim r As New List(Of String), d = 0, st = 0
        For k = 0 To s.Length - 1
            If s(k) = "("c Then d += 1
            If s(k) = ")"c Then d -= 1
            If s(k) = ","c AndAlso d = 0 Then r.Add(s.Substring(st, k - st)) : st = k + 1
        Next
        r.Add(s.Substring(st))
        Return r
    End Function

    ' T-SQL type name -> PostgreSQL type name.
    Public Function PgType(t As String) As String
        t = Regex.Replace(t.Trim(), "\s+", " ").ToLowerInvariant()
        Dim m = Regex.Match(t, "^(\w+)\s*(?:\((.*)\))?$")
        Dim b = m.Groups(1).Value, a = m.Groups(2).Value.Replace(" ", "")
        Select Case b
            Case "varchar", "nvarchar", "char", "nchar", "sysname"
                If a = "" OrElse a = "max" Then Return "text"
                Return If(b.EndsWith("char") AndAlso Not b.Contains("var"), "char(" & a & ")", "varchar(" & a & ")")
            Case "text", "ntext", "xml" : Return "text"
            Case "int", "integer" : Return "integer"
            ' bit and tinyint both become smallint, so results carry them as 2-byte integers
            ' rather than as SQL Server's bit and 1-byte tinyint types.
            Case "tinyint", "smallint", "bit" : Return "smallint"
            Case "bigint" : Return "bigint"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            Case "decimal", "numeric" : Return "numeric" & If(a = "", "(18,0)", "(" & a & ")")
            Case "datetime", "smalldatetime", "datetime2" : Return "timestamp"
            Case "float" : Return "float8"
            Case "real" : Return "float4"
            Case "image", "varbinary", "binary" : Return "bytea"
            Case "uniqueidentifier" : Return "uuid"
        End Select
        Return t
    End Function

    ' CONVERT(type, x [, style]) -> CAST / to_char; COUNT(...) -> CAST(COUNT(...) AS integer) as SQL Server returns int.
    Private Function CallRewrites(c As String) As String
        For Each fn In {"CONVERT", "COUNT"}
            Dim ms = Regex.Matches(c, "\b" & fn & "\s*\(", RegexOptions.IgnoreCase).Cast(Of Match)().Reverse().ToList()
            For Each m In ms
                Dim open = m.Index + m.Length - 1, close = CloseParen(c, open)
                Dim inner = c.Substring(open + 1, close - open - 1), rep As String
                If fn = "COUNT" Then
                    rep = "CAST(COUNT(" & inner & ") AS integer)"
                Else
                    Dim a = Args(inner)
                    If a.Count < 2 Then Continue For
                    Dim t = PgType(a(0)), x = a(1).Trim(), fmt As String = Nothing
                    If a.Count > 2 Then
                        ' Styles not listed here, such as 103, are ignored and the value goes
                        ' through a plain CAST, whereas SQL Server formats by each of its
                        ' documented styles.
                        Select Case a(2).Trim()
                            Case "111" : fmt = "YYYY/MM/DD"
                            Case "112" : fmt = "YYYYMMDD"
                            Case "120", "20" : fmt = "YYYY-MM-DD HH24:MI:SS"
                            Case "121", "21" : fmt = "YYYY-MM-DD HH24:MI:SS.MS"
                            Case "23" : fmt = "YYYY-MM-DD"
                            Case "108", "8" : fmt = "HH24:MI:SS"
                            Case "101" : fmt = "MM/DD/YYYY"
                            Case "102" : fmt = "YYYY.MM.DD"
                            Case "126" : fmt = "YYYY-MM-DD""T""HH24:MI:SS"
                        End Select
                    End If
                    If t = "integer" OrElse t = "smallint" OrElse t = "bigint" Then
                        ' T-SQL truncates toward zero and reads '' as 0
                        rep = "CAST(trunc(tsql_num((" & x & ")::text)) AS " & t & ")"
                    ElseIf fmt IsNot Nothing AndAlso (t = "text" OrElse t.StartsWith("varchar") OrElse t.StartsWith("char")) Then
                        rep = "CAST(to_char((" & x & ")::timestamp, '" & fmt & "') AS " & t & ")"
                    Else
                        rep = "CAST(" & x & " AS " & t & ")"
                    End If
                End If
                c = c.Substring(0, m.Index) & rep & c.Substring(close + 1)
            Next
        Next
        Return c
    End Function

    ' SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n (at the end of that SELECT's level).
    Private Function TopRewrite(c As String) As String
        Dim ms = Regex.Matches(c, "\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?(\s+PERCENT)?", RegexOptions.IgnoreCase).Cast(Of Match)().Reverse().ToList()
        For Each m In ms
            Dim head = "SELECT" & m.Groups(1).Value & " "
            Dim rest = c.Substring(m.Index + m.Length)
            Dim d = 0, e = rest.Length
            For k = 0 To rest.Length - 1
                If rest(k) = "("c Then d += 1
                If rest(k) = ")"c Then d -= 1 : If d < 0 Then e = k : Exit For
            Next
            ' With PERCENT no LIMIT is added, so every row comes back instead of the requested
            ' share that SQL Server returns.
            Dim lim = If(m.Groups(3).Success, "", " LIMIT " & m.Groups(2).Value & " ")
            c = c.Substring(0, m.Index) & head & rest.Substring(0, e) & lim & rest.Substring(e)
        Next
        Return c
    End Function

    Private Function DdlRewrite(c As String) As String
        c = Regex.Replace(c, "\b(?:n?varchar|n?char|varbinary)\s*\(\s*max\s*\)", Function(m) If(m.Value.ToLower().StartsWith("varb"), "bytea", "text"), RegexOptions.IgnoreCase)
        c = Regex.Replace(c, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", RegexOptions.IgnoreCase)
        c = Regex.Replace(c, "\b(?:NON)?CLUSTERED\b|\bCOLLATE\s+\w+|\bTEXTIMAGE_ON\s+\w+|\bON\s+PRIMARY\b|\bWITH\s*\(\s*PAD_INDEX[^)]*\)|\b(?:ASC|DESC)\b(?=\s*[,)])", "", RegexOptions.IgnoreCase)
        ' Column types: the word following a column name (or in the type position) that is a T-SQL type.
        c = Regex.Replace(c, "\b(nvarchar|nchar|money|smallmoney|smalldatetime|datetime2?|tinyint|bit|ntext|image|uniqueidentifier|float|sysname)\b(\s*\(\s*[\d,\s]+\))?", Function(m) PgType(m.Value), RegexOptions.IgnoreCase)
        ' ALTER TABLE t ADD [CONSTRAINT x] DEFAULT v FOR col
        c = Regex.Replace(c, "^\s*ALTER\s+TABLE\s+(\S+)\s+ADD\s+(?:CONSTRAINT\s+\S+\s+)?DEFAULT\s+(.+?)\s+FOR\s+(\S+)\s*$", "ALTER TABLE $1 ALTER COLUMN $3 SET DEFAULT $2", RX)
        Return c
    End Function

    ' Rewrites one masked T-SQL statement; returns Nothing for session settings that PostgreSQL does not need.
    Public Function Rewrite(stmt As String, lits As List(Of String), pars As Dictionary(Of String, Object)) As String
        Dim c = stmt
        c = Regex.Replace(c, "@@?\w+", Function(m)
                                            If m.Value.StartsWith("@@") Then Return m.Value
                                            Dim v As Object = Nothing
                                            If pars Is Nothing OrElse Not pars.TryGetValue(m.Value.ToLowerInvariant(), v) Then Throw New TSqlError("Must declare the scalar variable """ & m.Value & """.")
                                            Return Literal(v, lits)
                                        End Function)
        ' SET options, USE and PRINT are dropped: session options take no effect, USE does not
        ' switch database and PRINT sends no message, unlike SQL Server.
        If Regex.IsMatch(c, "^\s*(SET\s+(?!@)\w+|USE\s|PRINT\s)", RX) Then Return Nothing
        ' Database and schema prefixes are stripped, so db.dbo.t reaches the same table whichever
        ' database the prefix names.
        c = Regex.Replace(c, "\b\w+\.(?:dbo)?\.(?=[\w""])|\bdbo\.(?=[\w""])", "", RegexOptions.IgnoreCase)
        ' NOLOCK hints are removed; PostgreSQL never reads uncommitted rows, so the dirty reads
        ' SQL Server allows with this hint do not happen here.
        c = Regex.Replace(c, "\bWITH\s*\(\s*NOLOCK\s*\)|\(\s*NOLOCK\s*\)", "", RegexOptions.IgnoreCase)
        Dim m1 As Match
        ' DELETE a FROM t a [INNER] JOIN b [x] ON cond [WHERE w]
        m1 = Regex.Match(c, "^\s*DELETE\s+(?:FROM\s+)?\w+\s+FROM\s+(\w+)(?:\s+(?:AS\s+)?(?!INNER\b|JOIN\b|WHERE\b)(\w+))?\s+(?:INNER\s+)?JOIN\s+(\w+)(?:\s+(?:AS\s+)?(?!ON\b)(\w+))?\s+ON\s+(.*?)(?:\s+WHERE\s+(.*?))?\s*$", RX)
        If m1.Success Then
            c = "DELETE FROM " & m1.Groups(1).Value & " " & m1.Groups(2).Value & " USING " & m1.Groups(3).Value & " " & m1.Groups(4).Value &
                " WHERE (" & m1.Groups(5).Value & ")" & If(m1.Groups(6).Success, " AND (" & m1.Groups(6).Value & ")", "")
        Else
            c = Regex.Replace(c, "^\s*DELETE\s+(?!FROM\b)\w+\s+FROM\b", "DELETE FROM", RX)
            c = Regex.Replace(c, "^\s*DELETE\s+(?!FROM\b)(?=\w)", "DELETE FROM ", RX)
        End If
        m1 = Regex.Match(c, "^\s*UPDATE\s+TOP\s*\(\s*(\d+)\s*\)\s+(\S+)\s+(SET\s+.*?)(?:\s+WHERE\s+(.*?))?\s*$", RX)
        If m1.Success Then
            c = "UPDATE " & m1.Groups(2).Value & " " & m1.Groups(3).Value & " WHERE ctid = ANY(ARRAY(SELECT ctid FROM " & m1.Groups(2).Value &
                If(m1.Groups(4).Success, " WHERE " & m1.Groups(4).Value, "") & " LIMIT " & m1.Groups(1).Value & "))"
        End If
        c = TopRewrite(c)
        c = CallRewrites(c)
        c = Regex.Replace(c, "\bAS\s+(n?varchar|n?char|money|smallmoney|smalldatetime|datetime2?|tinyint|bit|decimal|int)\b(\s*\(\s*[\w,\s]+\))?(?=\s*\))", Function(m) "AS " & PgType(m.Value.Substring(2)), RegexOptions.IgnoreCase)
        If Regex.IsMatch(c, "^\s*(CREATE|ALTER)\s+TABLE\b", RX) Then c = DdlRewrite(c)
        Return Unmask(c, lits)
    End Function

    ' lower-case name -> name as the query (aliases first, then other identifiers) or the schema wrote it.
    Public Function NameMap(masked As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(masked, "\bAS\s+(?:""([^""]+)""|(\w+))", RegexOptions.IgnoreCase)
            Dim n = m.Groups(1).Value & m.Groups(2).Value
            If Not d.ContainsKey(n.ToLowerInvariant()) Then d(n.ToLowerInvariant()) = n
        Next
        For Each m As Match In Regex.Matches(masked, "(?<![@\w])([^\W\d]\w*)(?!\w|\s*\()")
            If Not d.ContainsKey(m.Value.ToLowerInvariant()) Then d(m.Value.ToLowerInvariant()) = m.Value
        Next
        Return d
    End Function

    Public Sub AddSchemaNames(text As String)
        For Each m As Match In Regex.Matches(text, "(?<![@\w])([^\W\d]\w*)")
            If Not SchemaNames.ContainsKey(m.Value.ToLowerInvariant()) Then SchemaNames(m.Value.ToLowerInvariant()) = m.Value
        Next
    End Sub
End Module
