// Stand-in for Microsoft SQL Server: runs the T-SQL that the suite sends by rewriting it for
// SQLite (one file per catalog, other catalogs attached). Only the constructs listed in
// shared/sql-standin.md are supported; anything else answers with an error.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public enum ColType { Int, BigInt, Bit, Float, Decimal, String, DateTime }

public class Column
{
    public string Name;
    public ColType Type;
    public int Length;
    public byte Precision = 38, Scale;
}

public class Result
{
    public List<Column> Columns;
    public List<object[]> Rows;
    public int Count = -1;
    public string Error;
    public int ErrorNumber;
}

public class SqlError : Exception
{
    public int Number;
    public SqlError(int number, string message) : base(message) { Number = number; }
}

public partial class Session : IDisposable
{
    // Stored dates: "yyyy-MM-dd HH:mm:ss", with ".fff" only when there are milliseconds; both
    // compare as text in time order.
    static string Canon(DateTime d) => d.ToString(d.Millisecond == 0 ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
    static readonly string[] CanonForms = { "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff" };
    const RegexOptions I = RegexOptions.IgnoreCase;
    /// <summary>
    /// Unlike SQL Server's binary(8) rowversion, this is a plain long. It is seeded from the clock
    /// in milliseconds and raised by one for each insert, update or delete that changes rows.
    /// </summary>
    static long rowVersion = DateTime.UtcNow.Ticks / 10000;
    SqliteConnection db;
    string current;
    bool inTransaction;
    List<string> literals;
    Dictionary<string, object> parameters;

    public Session(string database) { Use(database); }

    public void Dispose() => db?.Dispose();

    static string FileOf(string name) => Path.Combine(Program.DataFolder, name.ToLowerInvariant() + ".db");

    void Use(string name)
    {
        db?.Dispose();
        current = name.Trim('"').ToLowerInvariant();
        db = new SqliteConnection($"Data Source={FileOf(current)};Pooling=False");
        db.Open();
        db.DefaultTimeout = 60;
        Run("PRAGMA journal_mode=WAL");
        // getdate() returns text in the stored date form, where SQL Server returns a datetime
        // value.
        db.CreateFunction("getdate", () => Canon(DateTime.Now));
        db.CreateFunction("min_active_rowversion", () => Interlocked.Read(ref rowVersion));
        // A negative length gives an empty string here, where SQL Server's LEFT and RIGHT raise an
        // invalid length error.
        db.CreateFunction("t_left", (string s, int n) => s == null ? null : s.Substring(0, Math.Min(Math.Max(n, 0), s.Length)));
        db.CreateFunction("t_right", (string s, int n) => s == null ? null : s.Substring(s.Length - Math.Min(Math.Max(n, 0), s.Length)));
        foreach (var f in Directory.GetFiles(Program.DataFolder, "*.db"))
        {
            var other = Path.GetFileNameWithoutExtension(f);
            if (other != current) Attach(other);
        }
    }

    void Run(string sql)
    {
        using var c = db.CreateCommand();
        c.CommandText = sql;
        c.ExecuteNonQuery();
    }

    void Attach(string name)
    {
        using var c = db.CreateCommand();
        c.CommandText = $"ATTACH DATABASE @f AS \"{name}\"";
        c.Parameters.AddWithValue("@f", FileOf(name));
        c.ExecuteNonQuery();
    }

    bool IsAttached(string name)
    {
        using var c = db.CreateCommand();
        c.CommandText = "select count(*) from pragma_database_list where name = @n collate nocase";
        c.Parameters.AddWithValue("@n", name);
        return (long)c.ExecuteScalar() > 0;
    }

    public void Begin() { Run("BEGIN"); inTransaction = true; }
    /// <summary>
    /// COMMIT or ROLLBACK with no open transaction does nothing here, where SQL Server raises an
    /// error.
    /// </summary>
    public void Commit() { if (inTransaction) Run("COMMIT"); inTransaction = false; }
    public void Rollback() { if (inTransaction) Run("ROLLBACK"); inTransaction = false; }

    // Runs a schema script: statements that fail (e.g. tables that already exist) are reported
    // and skipped.
    public IEnumerable<string> RunScript(string script)
    {
        var errors = new List<string>();
        foreach (var stmt in Split(Mask(script)))
        {
            try { ExecStatement(stmt, new List<Result>()); }
            catch (Exception e) when (!e.Message.Contains("already exists")) { errors.Add(e.Message); }
            catch (Exception) { }
        }
        return errors;
    }

    public List<Result> Execute(string sql, Dictionary<string, object> ps)
    {
        var results = new List<Result>();
        parameters = ps;
        try
        {
            foreach (var stmt in Split(Mask(sql))) ExecStatement(stmt, results);
        }
        catch (SqlError e) { results.Add(new Result { Error = e.Message, ErrorNumber = e.Number }); }
        catch (SqliteException e) { results.Add(new Result { Error = Describe(e), ErrorNumber = ErrorNumberOf(e) }); }
        catch (Exception e) { results.Add(new Result { Error = e.Message, ErrorNumber = 50000 }); }
        return results;
    }

    static string Describe(SqliteException e)
    {
        var m = Regex.Match(e.Message, "no such table: (?:\\w+\\.)?([\\w$#]+)");
        return m.Success ? $"Invalid object name '{m.Groups[1].Value}'." : e.Message;
    }

    static int ErrorNumberOf(SqliteException e) =>
        e.Message.Contains("no such table") ? 208 : e.Message.Contains("no such column") ? 207 :
        e.Message.Contains("UNIQUE") ? 2627 : e.Message.Contains("already exists") ? 2714 : 50000;

    // Turns string literals into numbered placeholders (kept in `literals`), [names] into "names"
    // and drops comments, so that the rewrites below never touch the contents of a literal.
    string Mask(string sql)
    {
        literals = new List<string>();
        var sb = new StringBuilder();
        for (int i = 0; i < sql.Length; i++)
        {
            char ch = sql[i];
            if (ch == '\'')
            {
                var lit = new StringBuilder();
                for (i++; i < sql.Length; i++)
                {
                    if (sql[i] == '\'' && i + 1 < sql.Length && sql[i + 1] == '\'') { lit.Append('\''); i++; }
                    else if (sql[i] == '\'') break;
                    else lit.Append(sql[i]);
                }
                if (sb.Length > 0 && (sb[^1] == 'N' || sb[^1] == 'n') && (sb.Length == 1 || !IsWord(sb[^2]))) sb.Length--;
                sb.Append('\u0001').Append(literals.Count).Append('\u0002');
                literals.Add(lit.ToString());
            }
            else if (ch == '[')
            {
                int end = sql.IndexOf(']', i);
                sb.Append('"').Append(sql, i + 1, end - i - 1).Append('"');
                i = end;
            }
            else if (ch == '"')
            {
                int end = sql.IndexOf('"', i + 1);
                sb.Append(sql, i, end - i + 1);
                i = end;
            }
            else if (ch == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
            {
                while (i < sql.Length && sql[i] != '\n') i++;
                sb.Append('\n');
            }
            else if (ch == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
            {
                int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                i = end < 0 ? sql.Length : end + 1;
                sb.Append(' ');
            }
            else sb.Append(ch);
        }
        return sb.ToString();
    }

    static bool IsWord(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#';

    static IEnumerable<string> Split(string masked)
    {
        // GO is a client batch separator that SQL Server itself rejects, but here it is accepted.
        // Each batch except a procedure body is further split at semicolons and run one statement
        // at a time.
        foreach (var batch in Regex.Split(masked, @"^\s*GO\s*$", RegexOptions.Multiline | I))
            foreach (var s in Regex.IsMatch(batch, @"^\s*create\s+proc", I) ? new[] { batch } : batch.Split(';'))
                if (s.Trim().Length > 0) yield return s.Trim();
    }

    // Restores the literals, giving dates the one stored form that compares like SQL Server's
    // datetime.
    string Unmask(string masked) =>
        Regex.Replace(masked, "\u0001(\\d+)\u0002", m => Literal(NormalizeDate(literals[int.Parse(m.Groups[1].Value)])));

    public static string Literal(object v) => v switch
    {
        null => "NULL",
        string s => "'" + s.Replace("'", "''") + "'",
        bool b => b ? "1" : "0",
        DateTime d => "'" + Canon(d) + "'",
        IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
        _ => "'" + v + "'"
    };

    static readonly string[] DateForms =
    {
        "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.f", "yyyy-MM-dd HH:mm:ss.ff",
        "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss", "d-MMM-yyyy", "dd-MMM-yyyy", "dd-MMM-yyyy HH:mm:ss", "d-MMM-yyyy HH:mm:ss",
        "dd MMM yyyy", "dd-MMM-yy"
    };

    static string NormalizeDate(string s)
    {
        if (s.Length < 8 || s.Length > 23 || !char.IsDigit(s[0])) return s;
        return DateTime.TryParseExact(s, DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d)
            ? Canon(d) : s;
    }

    const string Ident = "(?:\"[^\"]+\"|[A-Za-z_#][\\w$#]*)";

    // Rewrites T-SQL names and functions for SQLite (on masked text).
    string Rewrite(string s)
    {
        s = Regex.Replace(s, $"(?<![\\w.\"])({Ident})\\s*\\.\\s*({Ident})?\\s*\\.\\s*({Ident})", m =>
        {
            string a = m.Groups[1].Value.Trim('"'), b = m.Groups[2].Value.Trim('"'), c = m.Groups[3].Value;
            if (a.Equals("dbo", StringComparison.OrdinalIgnoreCase)) return b + "." + c;
            var view = (b == "" || b.Equals("dbo", StringComparison.OrdinalIgnoreCase) ? "" : b + ".") + c.Trim('"');
            if (CatalogName.IsMatch(view)) return CatalogView(a, view);
            if (b != "" && !b.Equals("dbo", StringComparison.OrdinalIgnoreCase)) return m.Value;
            return SchemaOf(a) + c;
        });
        s = Regex.Replace(s, "(?<![\\w.\"])(dbo|\"dbo\")\\s*\\.\\s*", "", I);
        s = Top(s);
        s = Regex.Replace(s, @"\bisnull\s*\(", "ifnull(", I);
        // SQL Server's LEN ignores trailing spaces, while SQLite's length counts them.
        s = Regex.Replace(s, @"\blen\s*\(", "length(", I);
        s = Regex.Replace(s, @"\bleft\s*\(", "t_left(", I);
        s = Regex.Replace(s, @"\bright\s*\(", "t_right(", I);
        // SQLite's substr counts a negative start from the end of the string, unlike SQL Server's
        // SUBSTRING.
        s = Regex.Replace(s, @"\bsubstring\s*\(", "substr(", I);
        // Both map to last_insert_rowid(), which gives 0 rather than NULL when nothing was
        // inserted. It also does not leave out trigger inserts as SCOPE_IDENTITY does.
        s = Regex.Replace(s, @"@@identity|\bscope_identity\s*\(\s*\)", "last_insert_rowid()", I);
        // Only the first two arguments are used, so CONVERT's style argument has no effect on date
        // or number formatting.
        s = ReplaceCall(s, "convert", args => $"cast({args[1]} as {args[0]})");
        return RewriteCatalog(s);
    }

    string SchemaOf(string database)
    {
        var name = database.ToLowerInvariant();
        if (name == current) return "";
        if (!IsAttached(name))
        {
            if (inTransaction) throw new SqlError(50000, $"catalog {database} is not attached");
            Attach(name);
        }
        return "\"" + name + "\".";
    }

    // SELECT TOP n ... becomes SELECT ... LIMIT n at the end of the same (sub)query.
    static string Top(string s)
    {
        var ms = Regex.Matches(s, @"\bselect\s+(distinct\s+)?top\s*(?:\(\s*(\d+)\s*\)|(\d+))(\s+percent)?", I);
        for (int k = ms.Count - 1; k >= 0; k--)
        {
            var m = ms[k];
            int end = ScopeEnd(s, m.Index + m.Length);
            var n = m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value;
            // With PERCENT no LIMIT is added, so all rows come back rather than that share of
            // them.
            if (!m.Groups[4].Success) s = s.Insert(end, $" LIMIT {n} ");
            s = s.Remove(m.Index, m.Length).Insert(m.Index, "select " + m.Groups[1].Value);
        }
        return s;
    }

    static int ScopeEnd(string s, int from)
    {
        int depth = 0;
        for (int j = from; j < s.Length; j++)
        {
            if (s[j] == '(') depth++;
            else if (s[j] == ')' && depth-- == 0) return j;
        }
        return s.Length;
    }

    // Replaces every call name(a, b, ...) with build(args), arguments split at top-level commas.
    static string ReplaceCall(string s, string name, Func<List<string>, string> build)
    {
        Match m;
        int start = 0;
        while ((m = new Regex($@"\b{name}\s*\(", I).Match(s, start)).Success)
        {
            int open = m.Index + m.Length, end = ScopeEnd(s, open);
            var repl = build(SplitArgs(s[open..end]));
            s = s[..m.Index] + repl + s[(end + 1)..];
            start = m.Index + 1;
        }
        return s;
    }

    void ExecStatement(string stmt, List<Result> results)
    {
        Match m;
        if ((m = Regex.Match(stmt, @"^use\s+(\S+)$", I)).Success) { Use(m.Groups[1].Value); return; }
        // SET statements are ignored, so options such as NOCOUNT or IDENTITY_INSERT have no
        // effect.
        if (Regex.IsMatch(stmt, @"^set\s", I)) return;
        if (Regex.IsMatch(stmt, @"^begin\s+tran", I)) { Begin(); return; }
        if (Regex.IsMatch(stmt, @"^commit\b", I)) { Commit(); return; }
        if (Regex.IsMatch(stmt, @"^rollback\b", I)) { Rollback(); return; }
        if ((m = Regex.Match(stmt, @"^if\s+(not\s+)?exists\s*\(", I)).Success)
        {
            int end = ScopeEnd(stmt, m.Length);
            var inner = stmt[m.Length..end];
            bool found = System.Convert.ToInt64(Scalar($"select exists({inner})")) != 0;
            if (found != m.Groups[1].Success && end + 1 < stmt.Length) ExecStatement(stmt[(end + 1)..].Trim(), results);
            return;
        }
        // Unlike SQL Server's TRUNCATE TABLE, the delete does not reset the identity counter.
        if ((m = Regex.Match(stmt, @"^truncate\s+table\s+", I)).Success) stmt = "delete from " + stmt[m.Length..];
        if (Regex.IsMatch(stmt, @"^create\s+table\s", I)) stmt = CreateTable(stmt);
        if (Regex.IsMatch(stmt, @"^create\s+proc", I)) { CreateProcedure(stmt); return; }
        if (Regex.IsMatch(stmt, @"^dbcc\s+checkident", I)) { Reseed(stmt); return; }
        if (Regex.IsMatch(stmt, @"^bulk\s+insert\s", I)) { BulkInsert(stmt, results); return; }
        if ((m = Regex.Match(stmt, @"^select\s+(.*?)\s+into\s+(\S+)\s+(from\s.*)$", I | RegexOptions.Singleline)).Success)
            stmt = $"create table {m.Groups[2].Value} as select {m.Groups[1].Value} {m.Groups[3].Value}";
        if (Regex.IsMatch(stmt, @"^exec(ute)?\s", I)) { Exec(stmt, results); return; }
        results.Add(Query(Unmask(Rewrite(stmt))));
    }

    object Scalar(string masked)
    {
        using var c = Command(Unmask(Rewrite(masked)));
        return c.ExecuteScalar();
    }

    static string CreateTable(string s)
    {
        // The identity seed and increment are dropped. SQLite instead numbers from one more than
        // the highest rowid the table has used, stepping by one.
        s = Regex.Replace(s, @"\b(?:big)?int\s+identity\s*(\(\s*\d+\s*,\s*\d+\s*\))?(\s+not\s+null)?(\s+primary\s+key(\s+(non)?clustered)?)?", "INTEGER PRIMARY KEY AUTOINCREMENT", I);
        // SQLite reports a declared type without its "(...)": keep the size in the name instead.
        s = Regex.Replace(s, @"\b((?:n?var)?char|numeric|decimal|(?:var)?binary)\s*\(\s*(\d+|max)\s*(?:,\s*(\d+)\s*)?\)",
            m => m.Groups[1].Value + "_" + m.Groups[2].Value + (m.Groups[3].Success ? "_" + m.Groups[3].Value : ""), I);
        s = Regex.Replace(s, @"\b((?:n?var)?char(?:_\w+)?|n?text)(?=[\s,)])", "$1 COLLATE NOCASE", I);
        s = Regex.Replace(s, @"\b(clustered|nonclustered)\b|\bon\s+""?primary""?|\btextimage_on\s+""?primary""?", "", I);
        return s;
    }

    SqliteCommand Command(string sql)
    {
        var c = db.CreateCommand();
        c.CommandText = sql;
        if (parameters != null)
            foreach (var (name, v) in parameters)
                if (sql.Contains(name, StringComparison.OrdinalIgnoreCase))
                    c.Parameters.AddWithValue(name, v switch
                    {
                        null => DBNull.Value,
                        DateTime d => Canon(d),
                        decimal d => (double)d,
                        bool b => b ? 1 : 0,
                        _ => v
                    });
        return c;
    }

    Result Query(string sql)
    {
        using var c = Command(sql);
        using var r = c.ExecuteReader();
        bool dml = Regex.IsMatch(sql, @"^\s*(insert|update|delete)\b", I);
        if (r.FieldCount == 0)
        {
            if (dml && r.RecordsAffected > 0) Interlocked.Increment(ref rowVersion);
            return new Result { Count = dml ? Math.Max(r.RecordsAffected, 0) : -1 };
        }
        var rows = new List<object[]>();
        var decl = new string[r.FieldCount];
        while (r.Read())
        {
            var row = new object[r.FieldCount];
            for (int i = 0; i < row.Length; i++)
            {
                row[i] = r.IsDBNull(i) ? null : r.GetValue(i);
                if (rows.Count == 0) decl[i] = r.GetDataTypeName(i);
            }
            rows.Add(row);
        }
        var cols = new List<Column>();
        for (int i = 0; i < r.FieldCount; i++)
        {
            if (rows.Count == 0) try { decl[i] = r.GetDataTypeName(i); } catch { decl[i] = ""; }
            var name = r.GetName(i);
            if (!Regex.IsMatch(name, @"^[\w#@$]+$") && !sql.Contains("\"" + name + "\"")) name = "";
            cols.Add(Typed(name, decl[i] ?? "", rows, i));
        }
        return new Result { Columns = cols, Rows = rows };
    }

    // Chooses the SQL Server type of a result column from its declared type (or, for computed
    // columns, from its values) and converts the column's values to it.
    static Column Typed(string name, string decl, List<object[]> rows, int i)
    {
        var col = new Column { Name = name };
        var m = Regex.Match(decl.ToLowerInvariant(), @"^([a-z0-9]+)(?:_(\w+?)(?:_(\d+))?)?$");
        var t = m.Groups[1].Value;
        col.Type = t switch
        {
            "int" or "integer" or "smallint" or "tinyint" => ColType.Int,
            "bigint" => ColType.BigInt,
            "bit" => ColType.Bit,
            "float" or "real" or "double" => ColType.Float,
            "numeric" or "decimal" or "money" or "smallmoney" => ColType.Decimal,
            "datetime" or "date" or "smalldatetime" or "datetime2" => ColType.DateTime,
            _ => ColType.String
        };
        if (col.Type == ColType.Decimal)
        {
            bool money = t.EndsWith("money");
            col.Precision = (byte)(money ? 19 : int.TryParse(m.Groups[2].Value, out var p) ? p : 18);
            col.Scale = (byte)(money ? 4 : int.TryParse(m.Groups[3].Value, out var sc) ? sc : 0);
        }
        if (col.Type == ColType.String && t is "text" or "" && rows.Count > 0 &&
            rows.All(r => r[i] == null || r[i] is string s && DateTime.TryParseExact(s, CanonForms, CultureInfo.InvariantCulture, DateTimeStyles.None, out _)) &&
            rows.Any(r => r[i] != null))
            col.Type = ColType.DateTime;
        if (col.Type == ColType.Int && rows.Any(r => r[i] is long l && (l > int.MaxValue || l < int.MinValue))) col.Type = ColType.BigInt;
        var converted = new object[rows.Count];
        for (int k = 0; k < rows.Count; k++)
        {
            var v = rows[k][i];
            try { converted[k] = v == null ? null : Convert(col, v); }
            catch (Exception e) when (e is FormatException or InvalidCastException or OverflowException) { col.Type = ColType.String; k = -1; }
        }
        for (int k = 0; k < rows.Count; k++) rows[k][i] = converted[k];
        if (col.Type == ColType.String)
        {
            int.TryParse(m.Groups[2].Value, out var len);
            if (m.Groups[2].Value == "max" || t.EndsWith("text") && t != "text") len = 8000;
            col.Length = Math.Max(len, rows.Select(r => ((string)r[i])?.Length ?? 0).DefaultIfEmpty(0).Max());
        }
        return col;
    }

    static object Convert(Column col, object v)
    {
        var ci = CultureInfo.InvariantCulture;
        if (v is string s && s.Length == 0 && col.Type is ColType.Int or ColType.BigInt or ColType.Float or ColType.Decimal or ColType.Bit) v = 0L;
        if (v is byte[] bytes) v = Encoding.UTF8.GetString(bytes);
        switch (col.Type)
        {
            case ColType.Int: return v is string si ? int.Parse(si, ci) : System.Convert.ToInt32(v, ci);
            case ColType.BigInt: return v is string sl ? long.Parse(sl, ci) : System.Convert.ToInt64(v, ci);
            case ColType.Bit:
                if (v is string sb) return sb == "1" || bool.Parse(sb);
                return System.Convert.ToInt64(v, ci) != 0;
            case ColType.Float: return v is string sf ? double.Parse(sf, ci) : System.Convert.ToDouble(v, ci);
            case ColType.Decimal: return v is string sd ? decimal.Parse(sd, NumberStyles.Float, ci) : System.Convert.ToDecimal(v, ci);
            case ColType.DateTime:
                if (v is string sdt)
                {
                    if (sdt.Length == 0) return new DateTime(1900, 1, 1);
                    return DateTime.ParseExact(NormalizeDate(sdt), CanonForms, ci, DateTimeStyles.None);
                }
                return new DateTime(1900, 1, 1).AddDays(System.Convert.ToDouble(v, ci));
            default: return v is IFormattable f ? f.ToString(null, ci) : v.ToString();
        }
    }
}
