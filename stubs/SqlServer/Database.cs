// Part of the SQL Server stand-in: runs T-SQL on one SQLite file and writes the results as TDS tokens.
// The T-SQL is rewritten to SQLite's dialect; the SQL Server column types are kept as SQLite declared
// types (money -> money_real, decimal(18,2) -> decimal_18_2_real, nvarchar(max) -> nvarchar_max) and
// reported back from there.
using System.Globalization;
using System.Numerics;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

sealed class Database : IDisposable
{
    const string DateFormat = "yyyy-MM-dd HH:mm:ss.fff";
    const RegexOptions I = RegexOptions.IgnoreCase;
    static readonly object creating = new object();
    readonly SqliteConnection conn;
    Dictionary<string, string> columns = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
    List<string> views = new List<string>();
    long schemaVersion = -1;

    public static string Text(DateTime t) => t.ToString(DateFormat, CultureInfo.InvariantCulture);

    Database(string file)
    {
        conn = new SqliteConnection($"Data Source={file};Pooling=False;Default Timeout=60");
        conn.Open();
        Exec("PRAGMA journal_mode=WAL; PRAGMA foreign_keys=ON");
        // Text compares as in SQL Server's default collation: case and trailing spaces ignored.
        conn.CreateCollation("TSQL", (a, b) => string.Compare(a.TrimEnd(' '), b.TrimEnd(' '), StringComparison.OrdinalIgnoreCase));
        conn.CreateFunction("getdate", () => Text(DateTime.Now));
        conn.CreateFunction<object, object>("len", v => v is null or DBNull ? DBNull.Value : (object)(long)Convert.ToString(v, CultureInfo.InvariantCulture).TrimEnd(' ').Length);
        Exec("CREATE TABLE IF NOT EXISTS __functions (name TEXT PRIMARY KEY, params TEXT, body TEXT)");
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "SELECT name, params, body FROM __functions";
        using var r = cmd.ExecuteReader();
        while (r.Read()) Register(r.GetString(0), r.GetString(1), r.GetString(2));
    }

    /// <summary>Opens a database by name; the first login of a new name creates it and runs the schema.</summary>
    public static Database Open(string dir, string name, string schema)
    {
        // Characters other than letters, digits, '_', '.' and '-' become '_', so the names "a b"
        // and "a_b" open the same file. An unknown name is created here, where SQL Server refuses
        // a login to a database that does not exist.
        string file = Path.Combine(dir, Regex.Replace(name, @"[^\w.-]", "_") + ".db");
        lock (creating)
        {
            bool created = !File.Exists(file);
            var db = new Database(file);
            if (created && schema != null && File.Exists(schema))
            {
                var w = new TdsWriter();
                string error = db.Execute(File.ReadAllText(schema), null, w, false);
                if (error != null) Console.Error.WriteLine($"schema {schema} on {name}: {error}");
            }
            return db;
        }
    }

    public void Dispose() => conn.Dispose();
    /// <summary>
    /// BEGIN IMMEDIATE takes SQLite's write lock on the whole file, so a second session's
    /// transaction waits for this one, up to the 60 second timeout, even where SQL Server would
    /// lock only the rows it touched.
    /// </summary>
    public void Begin() => Exec("BEGIN IMMEDIATE");
    public void Commit() => Exec("COMMIT");
    public void Rollback()
    {
        try { Exec("ROLLBACK"); } catch (SqliteException) { }
    }

    void Exec(string sql)
    {
        using var cmd = conn.CreateCommand();
        cmd.CommandText = sql;
        cmd.ExecuteNonQuery();
    }

    /// <summary>A T-SQL error with a SQL Server error number.</summary>
    sealed class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }

    public static int ErrorNumber(Exception e)
    {
        if (e is SqlError s) return s.Number;
        if (e is SqliteException q)
        {
            switch (q.SqliteExtendedErrorCode)
            {
                // Unique and primary key failures both give 2627; SQL Server gives 2601 instead
                // for a duplicate in a unique index that is not a constraint.
                case 1555: case 2067: return 2627;
                case 787: return 547;
                case 1299: return 515;
            }
            if (q.Message.Contains("no such table")) return 208;
            if (q.Message.Contains("no such column")) return 207;
            if (q.Message.Contains("syntax error")) return 102;
        }
        return e is FormatException or InvalidCastException or OverflowException ? 8114 : 50000;
    }

    /// <summary>Runs a batch (or sp_executesql when rpc) and writes its tokens; returns the error, if any.</summary>
    public string Execute(string tsql, Dictionary<string, object> parameters, TdsWriter w, bool rpc)
    {
        string error = null;
        var (statements, literals) = Split(tsql);
        foreach (string statement in statements)
        {
            try
            {
                Run(statement, literals, parameters, w, rpc ? 0xFF : 0xFD);
            }
            catch (Exception e)
            {
                int number = ErrorNumber(e);
                error = number switch
                {
                    2627 => "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key. ",
                    547 => "The statement conflicted with a FOREIGN KEY constraint. ",
                    515 => "Cannot insert the value NULL into a column that does not allow nulls. ",
                    _ => ""
                } + e.Message;
                w.Error(number, error);
                w.Done(rpc ? 0xFF : 0xFD, 0x03, 0, 0);
                // The batch stops at the first failing statement, while SQL Server goes on to the
                // next statement after a statement-level error such as a duplicate key, unless
                // XACT_ABORT is on.
                break;
            }
        }
        if (rpc)
        {
            w.U8(0x79); w.I32(error == null ? 0 : -6);
            w.Done(0xFE, error == null ? 0x01 : 0x03, 0, 0);
        }
        w.EndBatch();
        return error;
    }

    // ---- splitting and rewriting ----

    /// <summary>Splits a batch at ';' and GO lines; string literals become \x01n\x01 and comments go.</summary>
    static (List<string>, List<string>) Split(string sql)
    {
        var code = new StringBuilder();
        var literals = new List<string>();
        for (int i = 0; i < sql.Length; i++)
        {
            char c = sql[i];
            if (c == '\'')
            {
                int j = i + 1;
                while (j < sql.Length && (sql[j] != '\'' || (j + 1 < sql.Length && sql[j + 1] == '\'' && ++j > 0))) j++;
                literals.Add(sql[i..Math.Min(j + 1, sql.Length)]);
                code.Append('\x01').Append(literals.Count - 1).Append('\x01');
                i = j;
            }
            else if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
            {
                while (i < sql.Length && sql[i] != '\n') i++;
                code.Append('\n');
            }
            else if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
            {
                int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? sql.Length : end + 1;
                code.Append(' ');
            }
            else code.Append(c);
        }
        // N'...' is a plain string here.
        string all = Regex.Replace(code.ToString(), @"(?<![\w@\x01])N(?=\x01)", "", I);
        // GO splits the batch here, while SQL Server rejects GO as a syntax error. Every ';' also
        // splits, even one inside a BEGIN...END body, which SQL Server keeps as one statement.
        var statements = Regex.Split(all, @"^\s*GO\s*$|;", RegexOptions.Multiline | I)
            .Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
        return (statements, literals);
    }

    static string Restore(string code, List<string> literals) =>
        Regex.Replace(code, @"\x01(\d+)\x01", m => literals[int.Parse(m.Groups[1].Value)]);

    void Run(string code, List<string> literals, Dictionary<string, object> parameters, TdsWriter w, int done)
    {
        RefreshSchema();
        string verb = Regex.Match(code, @"^\w+").Value.ToUpperInvariant();
        // SET, USE and PRINT do nothing here. After SET NOCOUNT ON, row counts still go out in the
        // DONE tokens, USE never switches database and PRINT sends no message, all unlike SQL
        // Server.
        if (verb is "SET" or "USE" or "PRINT")
        {
            w.Done(done, 0x01, 0, 0);
            return;
        }
        Match function = Regex.Match(code, @"^CREATE\s+FUNCTION\s+(?:dbo\.)?(\w+)\s*\((.*?)\)\s*RETURNS\s+(\w+)(?:\s*\([^)]*\))?\s+AS\s+(?:BEGIN\s+)?RETURN\s*(.*?)(?:\s+END)?$", I | RegexOptions.Singleline);
        if (function.Success && function.Groups[3].Value.Equals("TABLE", StringComparison.OrdinalIgnoreCase))
        {
            // An inline table function without parameters is a view; its callers' "()" is dropped.
            string body = Regex.Replace(function.Groups[4].Value.Trim(), @"^\((.*)\)$", "$1", RegexOptions.Singleline);
            code = $"CREATE VIEW {function.Groups[1].Value} AS {body}";
        }
        else if (function.Success)
        {
            // A scalar function: a SQLite function that runs its RETURN expression with the arguments bound.
            string name = function.Groups[1].Value;
            string names = string.Join(",", Regex.Matches(function.Groups[2].Value, @"@\w+").Select(m => m.Value));
            string body = Restore(Rewrite(function.Groups[4].Value, null), literals);
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = "INSERT OR REPLACE INTO __functions VALUES (@name, @params, @body)";
                cmd.Parameters.AddWithValue("@name", name);
                cmd.Parameters.AddWithValue("@params", names);
                cmd.Parameters.AddWithValue("@body", body);
                cmd.ExecuteNonQuery();
            }
            Register(name, names, body);
            w.Done(done, 0x01, 0, 0);
            return;
        }
        if (Regex.IsMatch(code, @"^CREATE\s+TABLE\b", I)) code = CreateTable(code);
        else code = Rewrite(Regex.Replace(code, @"\b(NON)?CLUSTERED\s+", "", I), parameters);

        using var command = conn.CreateCommand();
        command.CommandText = Restore(code, literals);
        if (verb is "CREATE" or "DROP" or "ALTER")
        {
            command.ExecuteNonQuery();
            w.Done(done, 0x01, 0, 0);
            return;
        }
        foreach (string name in Regex.Matches(code, @"@\w+").Select(m => m.Value).Distinct())
        {
            if (parameters == null) throw new SqlError(137, $"Must declare the scalar variable \"{name}\".");
            if (!parameters.TryGetValue(name, out object value))
                throw new SqlError(8178, $"The parameterized query expects the parameter '{name}', which was not supplied.");
            // SQL Server reads text such as "2024/01/31 23:59:59" met with a date column as that
            // date; it is bound in the form the dates are stored in.
            if (value is string s && Regex.IsMatch(s, @"^\d{4}/\d{2}/\d{2} \d{2}:\d{2}:\d{2}$")) value = Text(DateTime.Parse(s, CultureInfo.InvariantCulture));
            command.Parameters.AddWithValue(name, value);
        }
        using var reader = command.ExecuteReader();
        if (reader.FieldCount == 0)
        {
            int cmd = verb switch { "INSERT" => 0xC3, "UPDATE" => 0xC5, "DELETE" => 0xC4, _ => 0 };
            w.Done(done, cmd == 0 ? 0x01 : 0x11, cmd, cmd == 0 ? 0 : reader.RecordsAffected);
            return;
        }
        var rows = new List<object[]>();
        while (reader.Read())
        {
            var row = new object[reader.FieldCount];
            reader.GetValues(row);
            rows.Add(row);
        }
        string[] items = SelectItems(code);
        var cols = new Col[reader.FieldCount];
        // Written aside first, so a value that doesn't convert leaves only the error behind.
        var result = new TdsWriter();
        result.U8(0x81); result.U16(cols.Length);
        for (int i = 0; i < cols.Length; i++)
        {
            string declared = reader.GetDataTypeName(i);
            cols[i] = (declared is "INTEGER" or "REAL" or "TEXT" or "BLOB" ? null : Col.Of(declared))
                ?? TypeOf(items != null && items.Length == cols.Length ? items[i] : null, rows, i, parameters);
            if (cols[i].Type == 0xE7 && rows.Any(r => r[i] is string s && s.Length > 4000)) cols[i].Plp = true;
            string name = reader.GetName(i);
            result.I32(0); result.U16(0x0001);
            cols[i].Info(result);
            // A column whose name has a space or '(' goes out unnamed, so an alias such as [Total
            // Due] arrives empty, where SQL Server sends it as written.
            result.BVarChar(name.Contains('(') || name.Contains(' ') ? "" : name);
        }
        foreach (var row in rows)
        {
            result.U8(0xD1);
            for (int i = 0; i < cols.Length; i++) cols[i].Value(result, row[i]);
        }
        w.Bytes(result.ToArray());
        w.Done(done, 0x11, 0xC1, rows.Count);
    }

    void Register(string name, string names, string body)
    {
        string[] parameters = names.Split(',', StringSplitOptions.RemoveEmptyEntries);
        conn.CreateFunction(name, (Func<object[], object>)(args =>
        {
            using var cmd = conn.CreateCommand();
            cmd.CommandText = "SELECT " + body;
            for (int i = 0; i < parameters.Length; i++) cmd.Parameters.AddWithValue(parameters[i], i < args.Length ? args[i] ?? DBNull.Value : DBNull.Value);
            return cmd.ExecuteScalar() ?? DBNull.Value;
        }));
    }

    /// <summary>Reads the declared column types of every table and view again when the schema changed.</summary>
    void RefreshSchema()
    {
        using var cmd = conn.CreateCommand();
        cmd.CommandText = "PRAGMA schema_version";
        long version = (long)cmd.ExecuteScalar();
        if (version == schemaVersion) return;
        schemaVersion = version;
        columns = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        views = new List<string>();
        cmd.CommandText = "SELECT m.type, m.name, p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type IN ('table', 'view') ORDER BY m.type";
        using var r = cmd.ExecuteReader();
        while (r.Read())
        {
            if (r.GetString(0) == "view" && !views.Contains(r.GetString(1))) views.Add(r.GetString(1));
            columns.TryAdd(r.GetString(2), r.GetString(3));
        }
    }

    /// <summary>T-SQL to SQLite for a statement other than CREATE TABLE (literals stay as placeholders).</summary>
    string Rewrite(string code, Dictionary<string, object> parameters)
    {
        code = Regex.Replace(code, @"\bdbo\.", "", I);
        code = Regex.Replace(code, @"\bisnull\s*\(", "ifnull(", I);
        // Lock hints are dropped. Each Database has its own connection in WAL mode, so a NOLOCK
        // read sees only committed rows, while SQL Server can return another session's uncommitted
        // ones.
        code = Regex.Replace(code, @"\bWITH\s*\(\s*\w*LOCK(\s*,\s*\w*LOCK)*\s*\)", "", I);
        // The length is lost: CAST('abcdef' AS varchar(3)) gives 'abcdef' here and 'abc' in SQL
        // Server.
        code = Regex.Replace(code, @"\bAS\s+n?(?:var)?char\s*\(\s*(?:\d+|max)\s*\)", "AS TEXT", I);
        foreach (string view in views) code = Regex.Replace(code, $@"\b{view}\s*\(\s*\)", view, I);
        return Concatenation(Top(code), parameters);
    }

    /// <summary>SELECT TOP n -> LIMIT n at the end of that SELECT; a UNION branch is wrapped first.</summary>
    static string Top(string code)
    {
        var top = new Regex(@"\bSELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+|@\w+)\s*\)?\s+", I);
        for (MatchCollection found; (found = top.Matches(code)).Count > 0;)
        {
            Match m = found[^1];
            string head = "SELECT " + m.Groups[1].Value;
            int start = m.Index;
            code = code[..start] + head + code[(start + m.Length)..];
            int depth = 0, j = start + head.Length;
            bool union = Regex.IsMatch(code[..start], @"\bUNION(\s+ALL)?\s*$", I);
            for (; j < code.Length; j++)
            {
                if (code[j] == '(') depth++;
                else if (code[j] == ')' && depth-- == 0) break;
                else if (depth == 0 && Regex.IsMatch(code[j..], @"^UNION\b", I) && !IsWord(code[j - 1])) { union = true; break; }
            }
            string body = code[start..j].TrimEnd();
            code = code[..start] + (union ? $"SELECT * FROM ({body} LIMIT {m.Groups[2].Value}) " : $"{body} LIMIT {m.Groups[2].Value} ") + code[j..];
        }
        return code;
    }

    static bool IsWord(char c) => char.IsLetterOrDigit(c) || c is '_' or '.' or '@' or '\x01';

    /// <summary>'+' with a string operand (literal, text column, string parameter, string function) -> '||'.</summary>
    string Concatenation(string code, Dictionary<string, object> parameters)
    {
        for (int i = code.Length - 1; i > 0; i--)
        {
            if (code[i] != '+') continue;
            int j = i - 1, end;
            while (j >= 0 && char.IsWhiteSpace(code[j])) j--;
            end = j + 1;
            if (j >= 0 && code[j] == ')')
            {
                for (int depth = 0; j >= 0; j--)
                    if (code[j] == ')') depth++;
                    else if (code[j] == '(' && --depth == 0) break;
                j--;
            }
            while (j >= 0 && IsWord(code[j])) j--;
            string left = code[(j + 1)..end].Trim();
            j = i + 1;
            while (j < code.Length && char.IsWhiteSpace(code[j])) j++;
            int start = j;
            while (j < code.Length && IsWord(code[j])) j++;
            if (j < code.Length && code[j] == '(')
                for (int depth = 0; j < code.Length; j++)
                    if (code[j] == '(') depth++;
                    else if (code[j] == ')' && --depth == 0) { j++; break; }
            string right = code[start..j];
            // A string literal on either side makes '+' concatenate, so '1' + 1 gives '11' here,
            // where SQL Server converts the text to int and gives 2.
            if (left.Length > 0 && (IsText(left, parameters) || IsText(right, parameters)))
                code = code[..i] + "||" + code[(i + 1)..];
        }
        return code;
    }

    bool IsText(string operand, Dictionary<string, object> parameters)
    {
        if (Regex.IsMatch(operand, @"^\x01\d+\x01$")) return true;
        if (operand.StartsWith('@')) return parameters != null && parameters.TryGetValue(operand, out var v) && v is string;
        Match call = Regex.Match(operand, @"^(\w*)\s*\((.*)\)$", RegexOptions.Singleline);
        if (call.Success)
        {
            string f = call.Groups[1].Value.ToLowerInvariant();
            if (f is "ltrim" or "rtrim" or "upper" or "lower" or "replace" or "substring" or "trim" || Regex.IsMatch(operand, @"\bAS\s+TEXT\s*\)$", I)) return true;
            return f is "ifnull" or "coalesce" or "iif" && Arguments(call.Groups[2].Value).Any(a => IsText(a.Trim(), parameters));
        }
        return columns.TryGetValue(operand[(operand.LastIndexOf('.') + 1)..], out string type) && Col.Of(type)?.Type == 0xE7;
    }

    /// <summary>Splits at the commas outside parentheses.</summary>
    static List<string> Arguments(string list)
    {
        var parts = new List<string>();
        int depth = 0, from = 0;
        for (int i = 0; i < list.Length; i++)
        {
            if (list[i] == '(') depth++;
            else if (list[i] == ')') depth--;
            else if (list[i] == ',' && depth == 0) { parts.Add(list[from..i]); from = i + 1; }
        }
        parts.Add(list[from..]);
        return parts;
    }

    /// <summary>The select list of a SELECT, item by item, or null.</summary>
    static string[] SelectItems(string code)
    {
        Match m = Regex.Match(code, @"^SELECT\s+(DISTINCT\s+)?", I);
        if (!m.Success) return null;
        int depth = 0, j = m.Length;
        for (; j < code.Length; j++)
        {
            if (code[j] == '(') depth++;
            else if (code[j] == ')') depth--;
            else if (depth == 0 && !IsWord(code[j - 1]) && Regex.IsMatch(code[j..], @"^(FROM|UNION)\b", I)) break;
        }
        return Arguments(code[m.Length..j]).Select(s => s.Trim()).ToArray();
    }

    /// <summary>The type of an expression: from the columns it names, else from its values.</summary>
    Col TypeOf(string item, List<object[]> rows, int i, Dictionary<string, object> parameters)
    {
        object value = rows.Select(r => r[i]).FirstOrDefault(v => v is not DBNull);
        var named = new List<Col>();
        if (item != null)
        {
            if (Regex.IsMatch(item, @"^count\s*\(", I)) return new Col(0x26, 4);
            foreach (Match m in Regex.Matches(Regex.Replace(item, @"\x01\d+\x01", ""), @"(?<![@\w])[A-Za-z_]\w*(?!\s*\(|\w)"))
                if (columns.TryGetValue(m.Value, out string type) && Col.Of(type) is Col c) named.Add(c);
            if (Regex.IsMatch(item, @"\bgetdate\s*\(", I)) named.Add(new Col(0x6F, 8));
        }
        if (value is string s)
            return named.Any(c => c.Type == 0x6F) && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out _) ? new Col(0x6F, 8) : new Col(0xE7, 0);
        if (value is byte[]) return new Col(0xA5, 0) { Plp = true };
        Col numeric = named.Where(c => c.Rank > 0).OrderByDescending(c => c.Rank).FirstOrDefault();
        if (numeric != null && !(value is double && numeric.Rank <= 5)) return numeric;
        if (value is double) return new Col(0x6D, 8);
        if (value is long) return rows.All(r => r[i] is not long n || n is >= int.MinValue and <= int.MaxValue) ? new Col(0x26, 4) : new Col(0x26, 8);
        return named.FirstOrDefault() ?? new Col(0xE7, 0);
    }

    /// <summary>CREATE TABLE with SQL Server types -> SQLite, keeping the types in the declared names.</summary>
    static string CreateTable(string code)
    {
        Match t = Regex.Match(code, @"^CREATE\s+TABLE\s+(?:dbo\.)?(\w+)\s*\((.*)\)$", I | RegexOptions.Singleline);
        if (!t.Success) return code;
        string table = t.Groups[1].Value, identity = null;
        var items = Arguments(t.Groups[2].Value).Select(s => Regex.Replace(s.Trim(), @"\b(NON)?CLUSTERED\b", "", I)).ToList();
        for (int i = 0; i < items.Count; i++)
        {
            if (Regex.IsMatch(items[i], @"^(CONSTRAINT|PRIMARY|UNIQUE|FOREIGN|CHECK)\b", I)) continue;
            Match c = Regex.Match(items[i], @"^(\w+)\s+(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?(.*)$", I | RegexOptions.Singleline);
            if (!c.Success) continue;
            string type = c.Groups[2].Value.ToLowerInvariant(), size = c.Groups[3].Value, rest = c.Groups[5].Value;
            string declared = type switch
            {
                "money" or "smallmoney" => type + "_real",
                "decimal" or "numeric" => $"decimal_{(size == "" ? "18" : size)}_{(c.Groups[4].Value == "" ? "0" : c.Groups[4].Value)}_real",
                _ when size.Equals("max", StringComparison.OrdinalIgnoreCase) => type + "_max",
                _ when size != "" && (type.Contains("char") || type.Contains("binary")) => $"{type}({size})",
                _ => type
            };
            rest = Regex.Replace(rest, @"\bDEFAULT\s*\(*\s*getdate\s*\(\s*\)\s*\)*", "DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime'))", I);
            rest = Regex.Replace(rest, @"\bCOLLATE\s+\w+", "", I);
            if (Regex.IsMatch(rest, @"\bIDENTITY\b", I))
            {
                // The seed and step are discarded: IDENTITY(100,5) numbers rows from 1 by 1 here,
                // in both the rowid form and the trigger form.
                rest = Regex.Replace(rest, @"\bIDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?", "", I);
                // An identity key is SQLite's rowid; the type name "integer" still reports int.
                int key = items.FindIndex(s => Regex.IsMatch(s, $@"^(CONSTRAINT\s+\w+\s+)?PRIMARY\s+KEY\s*\(\s*{c.Groups[1].Value}\s*\)$", I));
                if (key >= 0) { items[key] = ""; rest += " PRIMARY KEY"; }
                if (Regex.IsMatch(rest, @"PRIMARY\s+KEY", I)) { declared = "integer"; rest = Regex.Replace(rest, @"PRIMARY\s+KEY", "PRIMARY KEY AUTOINCREMENT", I); }
                else
                {
                    // Else a trigger numbers the rows, so the column may be null until it has run.
                    identity = c.Groups[1].Value;
                    rest = Regex.Replace(rest, @"\bNOT\s+NULL\b", "", I);
                }
            }
            if (type.Contains("char") || type.Contains("text") || type == "sysname") rest += " COLLATE TSQL";
            items[i] = $"{c.Groups[1].Value} {declared} {rest.Trim()}";
        }
        string sql = $"CREATE TABLE {table} ({string.Join(", ", items.Where(s => s.Length > 0))})";
        // The trigger takes max + 1, so deleting the highest row lets its number be given out
        // again, which a SQL Server identity does not do.
        if (identity != null)
            sql += $"; CREATE TRIGGER {table}_{identity} AFTER INSERT ON {table} WHEN NEW.{identity} IS NULL BEGIN UPDATE {table} SET {identity} = (SELECT ifnull(max({identity}), 0) + 1 FROM {table}) WHERE rowid = NEW.rowid; END";
        return sql;
    }
}

/// <summary>A reported column type: TDS type, size, precision and scale, and how values are written.</summary>
sealed class Col
{
    static readonly DateTime Epoch = new DateTime(1900, 1, 1);
    public readonly int Type, Size;
    public int Precision, Scale;
    public bool Plp;

    public Col(int type, int size) { Type = type; Size = size; }

    public static decimal Pow10(int n) => (decimal)Math.Pow(10, n);

    /// <summary>float > decimal > money > bigint > int > smallint > tinyint > bit; 0 for the rest.</summary>
    public int Rank => Type switch
    {
        0x6D => 8, 0x6A => 7, 0x6E => 6, 0x68 => 1,
        0x26 => Size switch { 8 => 5, 4 => 4, 2 => 3, _ => 2 },
        _ => 0
    };

    /// <summary>The type for a declared column type, or null when it names none.</summary>
    public static Col Of(string declared)
    {
        if (string.IsNullOrEmpty(declared)) return null;
        string d = declared.ToLowerInvariant();
        if (d.Contains('(')) d = d[..d.IndexOf('(')];
        if (d.EndsWith("_real")) d = d[..^5];
        Match dec = Regex.Match(d, @"^(decimal|numeric)_(\d+)_(\d+)$");
        if (dec.Success) return new Col(0x6A, 17) { Precision = int.Parse(dec.Groups[2].Value), Scale = int.Parse(dec.Groups[3].Value) };
        return d.Trim() switch
        {
            "int" or "integer" => new Col(0x26, 4),
            "smallint" => new Col(0x26, 2),
            "tinyint" => new Col(0x26, 1),
            "bigint" => new Col(0x26, 8),
            "bit" => new Col(0x68, 1),
            "money" or "smallmoney" => new Col(0x6E, 8),
            "decimal" or "numeric" => new Col(0x6A, 17) { Precision = 18 },
            "float" or "double" => new Col(0x6D, 8),
            "real" => new Col(0x6D, 4),
            "datetime" or "smalldatetime" or "date" or "datetime2" => new Col(0x6F, 8),
            var b when b.StartsWith("image") || b.Contains("binary") || b == "blob" => new Col(0xA5, 0) { Plp = true },
            var s when s.Contains("char") || s.Contains("text") || s is "sysname" or "uniqueidentifier" => new Col(0xE7, 0) { Plp = s.Contains("max") || s.EndsWith("text") },
            _ => null
        };
    }

    public void Info(TdsWriter w)
    {
        w.U8(Type);
        switch (Type)
        {
            case 0x6A: w.U8(17); w.U8(Precision); w.U8(Scale); break;
            case 0xE7: w.U16(Plp ? 0xFFFF : 8000); w.Bytes(Session.Collation); break;
            case 0xA5: w.U16(0xFFFF); break;
            default: w.U8(Size); break;
        }
    }

    public void Value(TdsWriter w, object v)
    {
        if (v is null or DBNull)
        {
            if (Plp) w.I64(-1);
            else if (Type == 0xE7) w.U16(0xFFFF);
            else w.U8(0);
            return;
        }
        var inv = CultureInfo.InvariantCulture;
        // SQL Server stores '' as 0 in int, bit, float and money columns.
        if (v is string blank && blank.Trim().Length == 0 && Type is 0x26 or 0x68 or 0x6D or 0x6E) v = 0L;
        switch (Type)
        {
            case 0x26:
                // A float is rounded to the nearest integer, with ties to even (2.5 gives 2, 2.7
                // gives 3), where SQL Server's conversion to int truncates 2.7 to 2.
                long n = v is double dbl ? (long)Math.Round(dbl) : Convert.ToInt64(v, inv);
                w.U8(Size);
                w.Bytes(BitConverter.GetBytes(n)[..Size]);
                break;
            case 0x68: w.U8(1); w.U8(Convert.ToDouble(v, inv) != 0 ? 1 : 0); break;
            case 0x6D:
                w.U8(Size);
                w.Bytes(Size == 8 ? BitConverter.GetBytes(Convert.ToDouble(v, inv)) : BitConverter.GetBytes(Convert.ToSingle(v, inv)));
                break;
            case 0x6E:
                long money = (long)Math.Round(Convert.ToDecimal(v, inv) * 10000);
                w.U8(8); w.I32((int)(money >> 32)); w.I32((int)money);
                break;
            case 0x6A:
                decimal d = Math.Round(Convert.ToDecimal(v, inv), Scale);
                var magnitude = new BigInteger(Math.Abs(d) * Pow10(Scale)).ToByteArray(isUnsigned: true);
                w.U8(17); w.U8(d >= 0 ? 1 : 0);
                w.Bytes(magnitude); w.Bytes(new byte[16 - magnitude.Length]);
                break;
            case 0x6F:
                DateTime t = DateTime.Parse(Convert.ToString(v, inv), inv);
                w.U8(8); w.I32((t.Date - Epoch).Days);
                w.I32((int)Math.Min(25919999, Math.Round(t.TimeOfDay.Ticks * 0.3 / 10000)));
                break;
            case 0xE7:
                var text = Encoding.Unicode.GetBytes(v is double f ? f.ToString("R", inv) : Convert.ToString(v, inv));
                if (Plp) w.Plp(text); else { w.U16(text.Length); w.Bytes(text); }
                break;
            case 0xA5: w.Plp(v as byte[] ?? Encoding.UTF8.GetBytes(Convert.ToString(v, inv))); break;
        }
    }
}
