' Part of the SQL Server stand-in (stubs/): turns the T-SQL that its callers send into SQLite's
' form and runs it against one SQLite file a database, as SQL Server would answer it.
Public Class SqlEngine
    Private Shared ReadOnly Lock As New Object
    Private Shared ReadOnly Starters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "EXEC", "EXECUTE", "CREATE", "DROP", "ALTER", "TRUNCATE", "DECLARE", "USE", "PRINT"}
    Private Shared ReadOnly DateFormats As String() = {
        "yyyy-M-d H:m:s.FFFFFFF", "yyyy-M-d H:m:s", "yyyy-M-d H:m", "yyyy-M-d", "yyyy-M-dTH:m:s.FFFFFFF", "yyyy-M-d H:m:sZ",
        "M/d/yyyy", "M/d/yyyy H:m:s", "M/d/yyyy h:m:s tt", "yyyyMMdd", "d-MMM-yy", "d-MMM-yyyy"}
    Private ReadOnly xFolder As String
    Private ReadOnly xConnections As New Dictionary(Of String, SqliteConnection)

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(IsNumericFunction))
        SqliteFunction.RegisterFunction(GetType(DateFunction))
        SqliteFunction.RegisterFunction(GetType(NumberFunction))
        SqliteFunction.RegisterFunction(GetType(TSqlCollation))
    End Sub

    Public Sub New(ByVal xDataFolder As String)
        xFolder = xDataFolder
        Directory.CreateDirectory(xFolder)
    End Sub

    ''' <summary>The one SQLite connection of a database, shared by every client: statements run one
    ''' at a time under Lock, so no client waits on another's SQLite locks.</summary>
    Public Function Open(ByVal xDatabase As String) As SqliteConnection
        SyncLock Lock
            Dim c As SqliteConnection = Nothing
            If Not xConnections.TryGetValue(xDatabase.ToLowerInvariant(), c) Then
                c = New SqliteConnection("Data Source=" & Path.Combine(xFolder, xDatabase & ".db") & ";Version=3")
                c.Open()
                xConnections(xDatabase.ToLowerInvariant()) = c
            End If
            Return c
        End SyncLock
    End Function

    ''' <summary>Runs a T-SQL script against a database, batch by batch (GO lines), as sqlcmd -i does.</summary>
    Public Sub RunScript(ByVal xDatabase As String, ByVal xScript As String)
        Dim s As New Session With {.Connection = Open(xDatabase)}
        ' Only a bare GO line splits the script. sqlcmd's "GO 5", which repeats a batch, stays
        ' inside the batch text here.
        For Each xBatch In Regex.Split(File.ReadAllText(xScript), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            If xBatch.Trim() <> "" Then Execute(s, xBatch, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), New TdsWriter(), &HFD)
        Next
    End Sub

    ''' <summary>Runs each statement of a batch and writes its result and DONE token.</summary>
    Public Sub Execute(ByVal s As Session, ByVal xText As String, ByVal xParams As Dictionary(Of String, Object), ByVal w As TdsWriter, ByVal xDone As Byte)
        SyncLock Lock
            For Each xStatement In SplitStatements(Tokenize(xText))
                ExecuteStatement(s, xStatement, xParams, w, xDone)
            Next
        End SyncLock
    End Sub

    Private Sub ExecuteStatement(ByVal s As Session, ByVal xTokens As List(Of Token), ByVal xParams As Dictionary(Of String, Object), ByVal w As TdsWriter, ByVal xDone As Byte)
        Dim xWords As List(Of Token) = xTokens.Where(Function(t) t.Kind <> " "c).ToList()
        Dim xFirst As String = xWords(0).Text.ToUpperInvariant()
        Dim xSecond As String = If(xWords.Count > 1, xWords(1).Text.ToUpperInvariant(), "")
        ' Only FMTONLY and NO_BROWSETABLE change anything here. Other options such as NOCOUNT are
        ' acknowledged and ignored. "SET @x = 5" also lands here, so unlike in SQL Server the
        ' variable is never assigned.
        If xFirst = "SET" Then
            Dim xOn As Boolean = xWords.Last().Text.ToUpperInvariant() = "ON"
            If xSecond = "FMTONLY" Then s.FmtOnly = xOn
            If xSecond = "NO_BROWSETABLE" Then s.Browse = xOn
            w.Done(xDone, 1, 0, 0)
            Return
        End If
        If xFirst.StartsWith("EXEC") Then
            ' SQL Server runs any stored procedure, but here every EXEC other than
            ' sp_tablecollations throws NotSupportedException.
            If Not xWords.Any(Function(t) t.Text.StartsWith("sp_tablecollations", StringComparison.OrdinalIgnoreCase)) Then Throw New NotSupportedException("Only sp_tablecollations can be executed here")
            TableCollations(s, LastName(xWords.Last().Text.Trim("N"c, "n"c, "'"c)), w, xDone)
            Return
        End If
        If xFirst = "INSERT" AndAlso xSecond = "BULK" Then
            s.BulkTable = LastName(xWords(2).Text)
            w.Done(xDone, 1, 0, 0)
            Return
        End If
        Dim xSql As String = Translate(xTokens)
        If xFirst = "CREATE" AndAlso xSecond = "TABLE" Then xSql = TranslateCreate(xSql)
        If xFirst = "INSERT" Then xSql = AddColumnList(s, xSql)
        If xFirst = "UPDATE" Then xSql = RewriteUpdate(xSql)
        If s.FmtOnly AndAlso xFirst <> "SELECT" Then
            w.Done(xDone, 1, 0, 0)
            Return
        End If
        Using xCmd As New SqliteCommand(xSql, s.Connection)
            For Each xName In xTokens.Where(Function(t) t.Kind = "@"c AndAlso Not t.Text.StartsWith("@@")).Select(Function(t) t.Text).Distinct()
                If xParams.ContainsKey(xName) Then xCmd.Parameters.AddWithValue(xName, ToSqlite(xParams(xName)))
            Next
            Using r As SqliteDataReader = xCmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    WriteResult(s, r, w, xDone)
                Else
                    Dim xCommand As Integer = If(xFirst = "INSERT", &HC3, If(xFirst = "DELETE", &HC4, If(xFirst = "UPDATE", &HC5, 0)))
                    w.Done(xDone, &H11, xCommand, Math.Max(r.RecordsAffected, 0))
                End If
            End Using
        End Using
        If xFirst = "CREATE" AndAlso xSecond = "TABLE" Then AddTriggers(s, LastName(xWords(2).Text))
    End Sub

    Private Sub WriteResult(ByVal s As Session, ByVal r As SqliteDataReader, ByVal w As TdsWriter, ByVal xDone As Byte)
        Dim xSchema As DataTable = r.GetSchemaTable()
        Dim xHasRow As Boolean = r.Read()
        Dim xColumns As New List(Of ResultColumn)
        For i As Integer = 0 To r.FieldCount - 1
            Dim sr As DataRow = xSchema.Rows(i)
            Dim c As New ResultColumn With {.Name = r.GetName(i), .BaseTable = sr("BaseTableName").ToString(), .BaseColumn = sr("BaseColumnName").ToString()}
            c.IsKey = Flag(sr, "IsKey")
            c.Identity = Flag(sr, "IsAutoIncrement")
            c.Nullable = Flag(sr, "AllowDBNull")
            SetType(c, sr, If(xHasRow, r.GetValue(i), DBNull.Value))
            c.Fixed = Not c.Nullable AndAlso c.TdsType <> &HE7 AndAlso c.TdsType <> &H6A
            xColumns.Add(c)
        Next
        w.ColMetaData(xColumns)
        If s.Browse Then w.BrowseInfo(xColumns)
        Dim xCount As Integer = 0
        If Not s.FmtOnly Then
            While xHasRow
                Dim xValues(r.FieldCount - 1) As Object
                r.GetValues(xValues)
                w.Row(xColumns, xValues)
                xCount += 1
                xHasRow = r.Read()
            End While
        End If
        w.Done(xDone, &H11, &HC1, xCount)
    End Sub

    Private Shared Function Flag(ByVal sr As DataRow, ByVal xName As String) As Boolean
        Return Not IsDBNull(sr(xName)) AndAlso CBool(sr(xName))
    End Function

    ''' <summary>The TDS type of a column, from its declared type, else from its first value.</summary>
    Private Shared Sub SetType(ByVal c As ResultColumn, ByVal sr As DataRow, ByVal xSample As Object)
        Dim xDeclared As String = sr("DataTypeName").ToString().ToLowerInvariant()
        c.TdsType = &HE7
        Select Case xDeclared
            Case "int", "integer", "smallint", "tinyint" : c.TdsType = &H26 : c.Length = 4
            Case "bigint" : c.TdsType = &H26 : c.Length = 8
            Case "bit" : c.TdsType = &H68 : c.Length = 1
            Case "float", "real", "double" : c.TdsType = &H6D : c.Length = 8
            Case "money", "smallmoney" : c.TdsType = &H6E : c.Length = 8
            Case "decimal", "numeric" : c.TdsType = &H6A : c.Scale = CByte(If(IsDBNull(sr("NumericScale")), 0, sr("NumericScale")))
            Case "datetime", "date", "smalldatetime", "datetime2" : c.TdsType = &H6F : c.Length = 8
            Case "char", "nchar" : c.PadTo = CInt(sr("ColumnSize"))
            Case ""
                If TypeOf xSample Is Long Then
                    ' A result column with no declared type, such as an expression, is typed from
                    ' the first row's value. It stays nvarchar (0xE7) for text, a null or no row
                    ' at all, whereas SQL Server types it from the expression itself.
                    c.TdsType = &H26 : c.Length = If(Math.Abs(CLng(xSample)) <= Integer.MaxValue, 4, 8)
                ElseIf TypeOf xSample Is Double Then
                    c.TdsType = &H6D : c.Length = 8
                End If
        End Select
    End Sub

    ''' <summary>sp_tablecollations_100: one row a column of the table; no collation is named.</summary>
    Private Sub TableCollations(ByVal s As Session, ByVal xTable As String, ByVal w As TdsWriter, ByVal xDone As Byte)
        Dim xColumns As New List(Of ResultColumn) From {New ResultColumn With {.Name = "colid", .TdsType = &H26, .Length = 4}}
        For Each xName In {"name", "tds_collation_28", "tds_collation_90", "tds_collation_100", "collation_28", "collation_90", "collation_100"}
            xColumns.Add(New ResultColumn With {.Name = xName, .TdsType = &HE7})
        Next
        w.ColMetaData(xColumns)
        Dim xNames As List(Of String) = TableColumns(s, xTable).Select(Function(c) c.Name).ToList()
        For i As Integer = 0 To xNames.Count - 1
            w.Row(xColumns, {i + 1, xNames(i), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing})
        Next
        w.Done(xDone, &H11, &HC1, xNames.Count)
    End Sub

    Private Class TableColumn
        Public Name As String
        Public Type As String
        Public Identity As Boolean
    End Class

    Private Shared Function TableColumns(ByVal s As Session, ByVal xTable As String) As List(Of TableColumn)
        Dim xList As New List(Of TableColumn)
        Using xCmd As New SqliteCommand("PRAGMA table_info([" & xTable & "])", s.Connection)
            Using r = xCmd.ExecuteReader()
                While r.Read()
                    Dim xType As String = r("type").ToString()
                    xList.Add(New TableColumn With {.Name = r("name").ToString(), .Type = xType.ToLowerInvariant(), .Identity = CLng(r("pk")) > 0 AndAlso xType.ToUpperInvariant() = "INTEGER"})
                End While
            End Using
        End Using
        Return xList
    End Function

    ''' <summary>Rows of a bulk load go into the table that the last "insert bulk" named.</summary>
    Public Function BulkInsert(ByVal s As Session, ByVal xNames As List(Of String), ByVal xRows As List(Of Object())) As Integer
        SyncLock Lock
            Dim xSql As String = "INSERT INTO [" & s.BulkTable & "] (" & String.Join(", ", xNames.Select(Function(n) "[" & n & "]")) & ") VALUES (" &
                String.Join(", ", xNames.Select(Function(n, i) "@b" & i)) & ")"
            Using xTransaction = s.Connection.BeginTransaction()
                For Each xRow In xRows
                    Using xCmd As New SqliteCommand(xSql, s.Connection, xTransaction)
                        For i As Integer = 0 To xRow.Length - 1
                            xCmd.Parameters.AddWithValue("@b" & i, ToSqlite(xRow(i)))
                        Next
                        xCmd.ExecuteNonQuery()
                    End Using
                Next
                xTransaction.Commit()
            End Using
        End SyncLock
        Return xRows.Count
    End Function

#Region "T-SQL to SQLite"
    Public Class Token
        Public Kind As Char
        Public Text As String
    End Class

    ''' <summary>Words (w), quoted names (q), strings (s), numbers (n), variables (@), white space and comments ( ), other characters (p).</summary>
    Public Shared Function Tokenize(ByVal x As String) As List(Of Token)
        Dim xList As New List(Of Token)
        Dim i As Integer = 0
        While i < x.Length
            Dim c As Char = x(i)
            Dim j As Integer = i + 1
            Dim xKind As Char = "p"c
            If Char.IsWhiteSpace(c) Then
                While j < x.Length AndAlso Char.IsWhiteSpace(x(j)) : j += 1 : End While
                xKind = " "c
            ElseIf c = "-"c AndAlso j < x.Length AndAlso x(j) = "-"c Then
                While j < x.Length AndAlso x(j) <> vbLf : j += 1 : End While
                xKind = " "c
            ElseIf c = "/"c AndAlso j < x.Length AndAlso x(j) = "*"c Then
                j = x.IndexOf("*/", j + 1) + 2
                If j < 2 Then j = x.Length
                xKind = " "c
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < x.Length AndAlso x(j) = "'"c) Then
                If c <> "'"c Then j += 1
                Do
                    While j < x.Length AndAlso x(j) <> "'"c : j += 1 : End While
                    j += 1
                    If j < x.Length AndAlso x(j) = "'"c Then j += 1 Else Exit Do
                Loop
                xKind = "s"c
            ElseIf c = "["c OrElse c = """"c Then
                j = x.IndexOf(If(c = "["c, "]"c, """"c), j) + 1
                If j = 0 Then j = x.Length
                xKind = "q"c
            ElseIf c = "@"c Then
                While j < x.Length AndAlso (Char.IsLetterOrDigit(x(j)) OrElse "_@#$".IndexOf(x(j)) >= 0) : j += 1 : End While
                xKind = "@"c
            ElseIf Char.IsDigit(c) Then
                While j < x.Length AndAlso (Char.IsDigit(x(j)) OrElse x(j) = "."c) : j += 1 : End While
                xKind = "n"c
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While j < x.Length AndAlso (Char.IsLetterOrDigit(x(j)) OrElse "_#$".IndexOf(x(j)) >= 0) : j += 1 : End While
                xKind = "w"c
            End If
            xList.Add(New Token With {.Kind = xKind, .Text = x.Substring(i, Math.Min(j, x.Length) - i)})
            i = j
        End While
        Return xList
    End Function

    ''' <summary>Splits a batch into statements: at ";" and where a statement keyword starts a new
    ''' statement outside parentheses, as SQL Server reads batches without separators.</summary>
    Public Shared Function SplitStatements(ByVal xTokens As List(Of Token)) As List(Of List(Of Token))
        Dim xList As New List(Of List(Of Token))
        Dim xCurrent As New List(Of Token)
        Dim xDepth As Integer = 0
        Dim xLast As String = ""
        For Each t In xTokens
            If t.Text = "(" Then xDepth += 1
            If t.Text = ")" Then xDepth -= 1
            Dim xWord As String = If(t.Kind = "w"c, t.Text.ToUpperInvariant(), "")
            Dim xStart As String = xCurrent.Where(Function(x) x.Kind <> " "c).Select(Function(x) x.Text.ToUpperInvariant()).FirstOrDefault()
            Dim xBreak As Boolean = t.Text = ";" OrElse (xDepth = 0 AndAlso Starters.Contains(xWord) AndAlso xStart IsNot Nothing)
            If xBreak AndAlso xWord = "SELECT" AndAlso (xStart = "CREATE" OrElse {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(xLast) OrElse
                (xStart = "INSERT" AndAlso Not xCurrent.Any(Function(x) x.Text.ToUpperInvariant() = "VALUES"))) Then xBreak = False
            If xBreak AndAlso xWord = "SET" AndAlso xStart = "UPDATE" AndAlso Not xCurrent.Any(Function(x) x.Text.ToUpperInvariant() = "SET") Then xBreak = False
            If xBreak Then
                If xCurrent.Any(Function(x) x.Kind <> " "c) Then xList.Add(xCurrent)
                xCurrent = New List(Of Token)
            End If
            If t.Text <> ";" Then xCurrent.Add(t)
            If t.Kind <> " "c Then xLast = t.Text.ToUpperInvariant()
        Next
        If xCurrent.Any(Function(x) x.Kind <> " "c) Then xList.Add(xCurrent)
        Return xList
    End Function

    ''' <summary>N'' strings, dbo. and database prefixes, @@identity and CONVERT in SQLite's form.</summary>
    Private Shared Function Translate(ByVal xTokens As List(Of Token)) As String
        Dim o As New List(Of Token)
        Dim i As Integer = 0
        While i < xTokens.Count
            Dim t As Token = xTokens(i)
            Dim xName As String = t.Text.Trim("["c, "]"c, """"c).ToUpperInvariant()
            If (t.Kind = "w"c OrElse t.Kind = "q"c) AndAlso xName = "DBO" AndAlso i + 1 < xTokens.Count AndAlso xTokens(i + 1).Text = "." Then
                If o.Count >= 2 AndAlso o(o.Count - 1).Text = "." Then o.RemoveRange(o.Count - 2, 2)
                i += 2
                Continue While
            End If
            If t.Kind = "s"c AndAlso t.Text(0) <> "'"c Then
                t = New Token With {.Kind = "s"c, .Text = t.Text.Substring(1)}
            ElseIf t.Kind = "@"c AndAlso t.Text.StartsWith("@@") Then
                Select Case t.Text.ToUpperInvariant()
                    Case "@@IDENTITY" : t = New Token With {.Kind = "w"c, .Text = "last_insert_rowid()"}
                    Case "@@ROWCOUNT" : t = New Token With {.Kind = "w"c, .Text = "changes()"}
                    ' @@TRANCOUNT is always 0 here, where SQL Server returns the number of open
                    ' transactions.
                    Case "@@TRANCOUNT" : t = New Token With {.Kind = "n"c, .Text = "0"}
                End Select
            End If
            o.Add(t)
            i += 1
        End While
        Return String.Concat(RewriteConvert(o).Select(Function(x) x.Text))
    End Function

    ''' <summary>CONVERT(type, expression [, style]) becomes CAST(expression AS type).</summary>
    Private Shared Function RewriteConvert(ByVal xTokens As List(Of Token)) As List(Of Token)
        Dim o As New List(Of Token)
        Dim i As Integer = 0
        While i < xTokens.Count
            Dim t As Token = xTokens(i)
            Dim xOpen As Integer = i + 1
            While xOpen < xTokens.Count AndAlso xTokens(xOpen).Kind = " "c : xOpen += 1 : End While
            If t.Kind = "w"c AndAlso t.Text.ToUpperInvariant() = "CONVERT" AndAlso xOpen < xTokens.Count AndAlso xTokens(xOpen).Text = "(" Then
                Dim xDepth As Integer = 0
                Dim xCommas As New List(Of Integer)
                Dim j As Integer = xOpen
                Do
                    If xTokens(j).Text = "(" Then xDepth += 1
                    If xTokens(j).Text = ")" Then xDepth -= 1
                    If xDepth = 1 AndAlso xTokens(j).Text = "," Then xCommas.Add(j)
                    If xDepth = 0 Then Exit Do
                    j += 1
                Loop
                ' Only the type name keeps its meaning here. A length such as varchar(3) does not
                ' truncate, and the style argument is dropped. So CONVERT(varchar(8), d, 112)
                ' gives the stored "yyyy-MM-dd HH:mm:ss.fff" text rather than SQL Server's
                ' yyyymmdd.
                Dim xType As String = String.Concat(xTokens.Skip(xOpen + 1).Take(xCommas(0) - xOpen - 1).Select(Function(x) x.Text)).ToLowerInvariant()
                Dim xEnd As Integer = If(xCommas.Count > 1, xCommas(1), j)
                Dim xTarget As String = If(xType.Contains("int"), "INTEGER", If(xType.Contains("float") OrElse xType.Contains("real"), "REAL",
                    If(xType.Contains("decimal") OrElse xType.Contains("numeric") OrElse xType.Contains("money"), "NUMERIC", "TEXT")))
                o.Add(New Token With {.Kind = "w"c, .Text = "CAST("})
                o.AddRange(RewriteConvert(xTokens.Skip(xCommas(0) + 1).Take(xEnd - xCommas(0) - 1).ToList()))
                o.Add(New Token With {.Kind = "w"c, .Text = " AS " & xTarget & ")"})
                i = j + 1
            Else
                o.Add(t)
                i += 1
            End If
        End While
        Return o
    End Function

    ''' <summary>IDENTITY columns become SQLite's row ids; text columns compare as SQL Server's
    ''' case-insensitive collation does, and refuse a longer value than their declared length.</summary>
    Private Shared Function TranslateCreate(ByVal xSql As String) As String
        ' The seed and increment are dropped, so IDENTITY(100, 5) numbers new rows 1, 2, 3 here
        ' rather than 100, 105, 110.
        xSql = Regex.Replace(xSql, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
        xSql = Regex.Replace(xSql, "(\[[^\]]+\]|""[^""]+""|\w+)\s+n?(var)?char\s*\(\s*(\d+)\s*\)", "$0 CONSTRAINT [String or binary data would be truncated] CHECK (length($1) <= $3)", RegexOptions.IgnoreCase)
        Return Regex.Replace(xSql, "\b(n?varchar|n?char|n?text)\b(\s*\(\s*(\d+|max)\s*\))?", "$0 COLLATE TSQL", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>After each write, '' in number columns becomes 0 and dates are kept in one form,
    ''' so that they read back and compare as SQL Server's typed columns do.</summary>
    Private Shared Sub AddTriggers(ByVal s As Session, ByVal xTable As String)
        Dim xSets As New List(Of String)
        For Each c In TableColumns(s, xTable).Where(Function(x) Not x.Identity)
            If Regex.IsMatch(c.Type, "date") Then xSets.Add("[" & c.Name & "] = tsql_date([" & c.Name & "])")
            If Regex.IsMatch(c.Type, "int|bit|decimal|numeric|money|float|real") Then xSets.Add("[" & c.Name & "] = tsql_num([" & c.Name & "])")
        Next
        If xSets.Count = 0 Then Return
        For Each xEvent In {"INSERT", "UPDATE"}
            Dim xSql As String = "CREATE TRIGGER [" & xTable & "_" & xEvent & "] AFTER " & xEvent & " ON [" & xTable & "] BEGIN UPDATE [" & xTable & "] SET " &
                String.Join(", ", xSets) & " WHERE rowid = NEW.rowid; END"
            Using xCmd As New SqliteCommand(xSql, s.Connection)
                xCmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>INSERT INTO t VALUES(...) fills every column but the identity, as in SQL Server.</summary>
    Private Shared Function AddColumnList(ByVal s As Session, ByVal xSql As String) As String
        Dim m As Match = Regex.Match(xSql, "^\s*INSERT\s+(INTO\s+)?(?<t>\[[^\]]+\]|""[^""]+""|\w+)\s*VALUES\s*\(", RegexOptions.IgnoreCase)
        If Not m.Success Then Return xSql
        Dim xColumns = TableColumns(s, LastName(m.Groups("t").Value)).Where(Function(c) Not c.Identity).Select(Function(c) "[" & c.Name & "]")
        Return xSql.Substring(0, m.Groups("t").Index + m.Groups("t").Length) & " (" & String.Join(", ", xColumns) & ") VALUES (" & xSql.Substring(m.Index + m.Length)
    End Function

    ''' <summary>UPDATE t SET t.a = x.b FROM t [LEFT OUTER|INNER] JOIN x ON c becomes one subquery
    ''' a column; qualified SET targets lose their qualifier.</summary>
    Private Shared Function RewriteUpdate(ByVal xSql As String) As String
        Dim m As Match = Regex.Match(xSql, "^\s*UPDATE\s+(?<t>\S+)\s+SET\s+(?<set>.+?)\s+FROM\s+(?<from>\S+)\s+(?<kind>LEFT\s+(OUTER\s+)?|INNER\s+)?JOIN\s+(?<x>\S+)\s+ON\s+(?<on>.+?)(\s+WHERE\s+(?<w>.+))?\s*$",
                                    RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then
            Dim u As Match = Regex.Match(xSql, "^\s*UPDATE\s+(?<t>\S+)", RegexOptions.IgnoreCase)
            Return Regex.Replace(xSql, "(\bSET\s+|,\s*)" & Regex.Escape(u.Groups("t").Value) & "\.", "$1", RegexOptions.IgnoreCase)
        End If
        Dim xFrom As String = " FROM " & m.Groups("x").Value & " WHERE " & m.Groups("on").Value
        Dim xSets = SplitTopLevel(m.Groups("set").Value).Select(
            Function(a)
                Dim xAt As Integer = a.IndexOf("="c)
                Return "[" & LastName(a.Substring(0, xAt).Trim()) & "] = (SELECT " & a.Substring(xAt + 1).Trim() & xFrom & " LIMIT 1)"
            End Function)
        Dim xWhere As New List(Of String)
        If m.Groups("kind").Value.Trim().ToUpperInvariant() = "INNER" OrElse m.Groups("kind").Value = "" Then xWhere.Add("EXISTS (SELECT 1" & xFrom & ")")
        If m.Groups("w").Success Then xWhere.Add("(" & m.Groups("w").Value & ")")
        Return "UPDATE " & m.Groups("t").Value & " SET " & String.Join(", ", xSets) & If(xWhere.Count > 0, " WHERE " & String.Join(" AND ", xWhere), "")
    End Function

    Private Shared Function SplitTopLevel(ByVal x As String) As List(Of String)
        Dim xParts As New List(Of String)
        Dim xDepth As Integer = 0
        Dim xStart As Integer = 0
        Dim xQuote As Boolean = False
        For i As Integer = 0 To x.Length - 1
            If x(i) = "'"c Then xQuote = Not xQuote
            If xQuote Then Continue For
            If x(i) = "("c Then xDepth += 1
            If x(i) = ")"c Then xDepth -= 1
            If x(i) = ","c AndAlso xDepth = 0 Then
                xParts.Add(x.Substring(xStart, i - xStart))
                xStart = i + 1
            End If
        Next
        xParts.Add(x.Substring(xStart))
        Return xParts
    End Function

    ''' <summary>The last part of a (multi-part, bracketed) name.</summary>
    Private Shared Function LastName(ByVal x As String) As String
        Return x.Split("."c).Last().Trim("["c, "]"c, """"c, " "c)
    End Function
#End Region

#Region "Values"
    ''' <summary>A value bound to SQLite: dates in the stored form, date strings too, booleans as 1/0.</summary>
    Public Shared Function ToSqlite(ByVal v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return FormatDate(CDate(v))
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\s*(\d{4}-\d{1,2}-\d{1,2}([ T]\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?Z?)?|\d{1,2}/\d{1,2}/\d{4}( \d{1,2}:\d{2}(:\d{2})?( ?[AP]M)?)?)\s*$") Then
            Return NormalizeDate(v)
        End If
        Return v
    End Function

    Public Shared Function ToDate(ByVal v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        Dim xDate As DateTime
        If DateTime.TryParseExact(v.ToString().Trim(), DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, xDate) Then Return xDate
        Return DateTime.Parse(v.ToString(), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>SQL Server keeps datetime to 1/300 of a second; stored dates are rounded alike.</summary>
    Public Shared Function FormatDate(ByVal d As DateTime) As String
        Dim xTicks As Long = CLng(Math.Round(d.TimeOfDay.Ticks * 3L / 100000.0))
        Return d.Date.AddTicks(xTicks * 100000L \ 3L).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Public Shared Function NormalizeDate(ByVal v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        If v.ToString().Trim() = "" Then Return FormatDate(New DateTime(1900, 1, 1))
        Try
            Return FormatDate(ToDate(v))
        Catch ex As FormatException
            ' A string that no date format parses is stored as it stands, where SQL Server refuses
            ' the statement with a conversion error.
            Return v
        End Try
    End Function
#End Region
End Class

<SqliteFunction(Name:="isnumeric", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class IsNumericFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim d As Double
        Return If(args(0) IsNot Nothing AndAlso Not IsDBNull(args(0)) AndAlso Double.TryParse(args(0).ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, d), 1L, 0L)
    End Function
End Class

<SqliteFunction(Name:="tsql_date", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class DateFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Return SqlEngine.NormalizeDate(args(0))
    End Function
End Class

<SqliteFunction(Name:="tsql_num", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class NumberFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim v As Object = args(0)
        If Not TypeOf v Is String Then Return v
        Dim xText As String = CStr(v).Trim()
        Dim l As Long
        Dim d As Double
        If xText = "" Then Return 0L
        If Long.TryParse(xText, l) Then Return l
        If Double.TryParse(xText, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        If xText.ToUpperInvariant() = "TRUE" OrElse xText.ToUpperInvariant() = "FALSE" Then Return If(xText.ToUpperInvariant() = "TRUE", 1L, 0L)
        ' Text that is neither a number nor TRUE/FALSE stays text in a number column, where SQL
        ' Server fails the insert or update with a conversion error.
        Return v
    End Function
End Class

''' <summary>Text compares as SQL Server's default collation does: case and trailing spaces ignored.</summary>
<SqliteFunction(Name:="TSQL", FuncType:=FunctionType.Collation)>
Public Class TSqlCollation
    Inherits SqliteFunction
    Public Overrides Function Compare(ByVal x As String, ByVal y As String) As Integer
        Return String.Compare(x.TrimEnd(" "c), y.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
