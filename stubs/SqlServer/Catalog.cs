// Stand-in for Microsoft SQL Server: the catalog views and functions the suite queries
// (sys.objects/tables/columns/types, sysobjects, syscolumns, INFORMATION_SCHEMA.TABLES,
// OBJECT_ID, OBJECTPROPERTY, IDENT_CURRENT), DBCC CHECKIDENT, SELECT ... INTO, and procedures that
// schema scripts define with CREATE PROCEDURE (kept in each catalog's __procs table).
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn;

public partial class Session
{
    const string BaseType = "case when instr(c.type, '_') > 0 then lower(substr(c.type, 1, instr(c.type, '_') - 1)) " +
                            "when lower(c.type) = 'integer' then 'int' else lower(c.type) end";

    // The subquery standing for a catalog view of a database ("" for the current one).
    string CatalogView(string database, string view)
    {
        var p = database == "" ? "" : SchemaOf(database);
        var schema = p == "" ? "main" : p.Trim('"', '.');
        var columns = $"from {p}sqlite_master m join pragma_table_info(m.name, '{schema}') c where m.type = 'table'";
        return view.ToLowerInvariant() switch
        {
            "sys.objects" => $"(select name collate nocase as name, rowid as object_id, case type when 'table' then 'U' else 'V' end collate nocase as type from {p}sqlite_master where type in ('table','view'))",
            "sys.tables" => $"(select name, rowid as object_id from {p}sqlite_master where type = 'table')",
            "sys.columns" => $"(select c.name as name, m.rowid as object_id, {BaseType} as user_type_id, " +
                             $"case when instr(c.type, '_') > 0 then cast(substr(c.type, instr(c.type, '_') + 1) as int) else 0 end as max_length {columns})",
            "sys.types" => $"(select distinct {BaseType} as name, {BaseType} as user_type_id {columns})",
            "sysobjects" => $"(select name collate nocase as name, rowid as id, case type when 'table' then 'U' else 'V' end collate nocase as xtype from {p}sqlite_master where type in ('table','view'))",
            "syscolumns" => $"(select c.name as name, m.rowid as id, case when c.pk = 1 and m.sql like '%AUTOINCREMENT%' then 128 else 0 end as status {columns})",
            "information_schema.tables" => $"(select name as TABLE_NAME, case type when 'table' then 'BASE TABLE' else 'VIEW' end as TABLE_TYPE from {p}sqlite_master where type in ('table','view'))",
            _ => null
        };
    }

    static readonly Regex CatalogName = new(@"^(sys\.(objects|tables|columns|types)|sysobjects|syscolumns|information_schema\.tables)$", RegexOptions.IgnoreCase);

    // Rewrites the catalog names and functions of a statement (masked text, after name rewriting).
    string RewriteCatalog(string s)
    {
        s = Regex.Replace(s, @"(?<![\w."")])(sys\s*\.\s*(objects|tables|columns|types)|information_schema\s*\.\s*tables|sysobjects|syscolumns)\b(?!\s*\.)",
            m => CatalogView("", Regex.Replace(m.Value, @"\s", "")), I);
        // Only the name argument is used; a second argument giving the object type is ignored,
        // whereas SQL Server's OBJECT_ID returns an id only for an object of that type.
        s = ReplaceCall(s, "object_id", a => ObjectId(a[0]));
        // The property argument is ignored: the result is 1 when the object's CREATE statement
        // contains AUTOINCREMENT and 0 otherwise, whereas SQL Server's OBJECTPROPERTY answers the
        // property that was named.
        s = ReplaceCall(s, "objectproperty", a => $"(select count(*) from sqlite_master where rowid = {a[0]} and sql like '%AUTOINCREMENT%')");
        // A table with no sqlite_sequence row, unknown tables included, gives 1 here, whereas SQL
        // Server's IDENT_CURRENT gives NULL for a table that does not exist.
        s = ReplaceCall(s, "ident_current", a => $"ifnull((select seq from sqlite_sequence where name = {a[0]} collate nocase), 1)");
        return s;
    }

    // A name given as a literal ('db.dbo.t', '[t]') or an expression: (database, table).
    // The text of a masked string literal, or null when the argument is not one.
    string LiteralText(string masked)
    {
        var m = Regex.Match(masked.Trim(), "^\u0001(\\d+)\u0002$");
        return m.Success ? literals[int.Parse(m.Groups[1].Value)] : null;
    }

    (string, string) NameOf(string arg)
    {
        var text = LiteralText(arg);
        if (text == null) return ("", arg.Trim('"'));
        var parts = text.Replace("[", "").Replace("]", "").Split('.');
        return (parts.Length == 3 ? parts[0] : "", parts[^1]);
    }

    string ObjectId(string arg)
    {
        var (database, name) = NameOf(arg);
        var table = LiteralText(arg) != null ? $"'{name}'" : name;
        return $"(select rowid from {(database == "" ? "" : SchemaOf(database))}sqlite_master where name = {table} collate nocase)";
    }

    // DBCC CHECKIDENT (t, RESEED, n): the next identity of t follows n.
    void Reseed(string masked)
    {
        var m = Regex.Match(masked, @"checkident\s*\(\s*([^,]+?)\s*,\s*reseed\s*,\s*(-?\d+)\s*\)", I);
        var (database, name) = NameOf(m.Groups[1].Value);
        var p = database == "" ? "" : SchemaOf(database);
        using var c = db.CreateCommand();
        c.CommandText = $"update {p}sqlite_sequence set seq = @n where name = @t collate nocase; " +
                        $"insert into {p}sqlite_sequence (name, seq) select @t, @n where changes() = 0";
        c.Parameters.AddWithValue("@t", name);
        c.Parameters.AddWithValue("@n", long.Parse(m.Groups[2].Value));
        c.ExecuteNonQuery();
    }

    void CreateProcedure(string masked)
    {
        var m = Regex.Match(masked, @"^create\s+proc(?:edure)?\s+(\S+)\s*(.*?)\s+as\s+(.*)$", I | RegexOptions.Singleline);
        var names = Regex.Matches(m.Groups[2].Value, @"@\w+").Select(p => p.Value);
        Run("create table if not exists __procs (name text primary key collate nocase, params text, body text)");
        using var c = db.CreateCommand();
        // Redefining a name replaces the stored procedure here, whereas SQL Server's CREATE
        // PROCEDURE fails when the procedure already exists.
        c.CommandText = "insert or replace into __procs values (@n, @p, @b)";
        c.Parameters.AddWithValue("@n", m.Groups[1].Value.Trim('"'));
        c.Parameters.AddWithValue("@p", string.Join(",", names));
        c.Parameters.AddWithValue("@b", Unmask(m.Groups[3].Value));
        c.ExecuteNonQuery();
    }

    // EXEC of a procedure: a built-in one, or one that a schema script created.
    void Exec(string stmt, List<Result> results)
    {
        var m = Regex.Match(stmt, @"^exec(?:ute)?\s+(\S+)\s*(.*)$", I | RegexOptions.Singleline);
        var name = m.Groups[1].Value.Trim('"');
        var args = m.Groups[2].Value.Trim().Length == 0 ? new List<string>() : SplitArgs(m.Groups[2].Value);
        object[] values = args.Select(a =>
        {
            var text = LiteralText(a);
            if (text != null) return text;
            if (Regex.IsMatch(a, "^@\\w+$") && parameters != null && parameters.TryGetValue(a, out var v)) return v;
            return long.TryParse(a, out var n) ? n : (object)a;
        }).ToArray();
        if (BuiltIn(name, values, results)) return;
        string paramList = null, body = null;
        try
        {
            using var c = db.CreateCommand();
            c.CommandText = "select params, body from __procs where name = @n";
            c.Parameters.AddWithValue("@n", name);
            using var r = c.ExecuteReader();
            if (r.Read()) { paramList = r.GetString(0); body = r.GetString(1); }
        }
        catch (SqliteException) { }
        if (body == null) throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
        var ps = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        var names = paramList.Split(',', StringSplitOptions.RemoveEmptyEntries);
        // Arguments bind by position only, parameters missing from the call get null, and defaults
        // declared in CREATE PROCEDURE are not kept, whereas SQL Server accepts @name = value,
        // uses declared defaults and raises an error for a missing parameter without one.
        for (int i = 0; i < names.Length; i++) ps[names[i]] = i < values.Length ? values[i] : null;
        var (savedLiterals, savedParameters) = (literals, parameters);
        parameters = ps;
        foreach (var s in Split(Mask(body))) ExecStatement(s, results);
        (literals, parameters) = (savedLiterals, savedParameters);
    }

    static List<string> SplitArgs(string s)
    {
        var args = new List<string>();
        int depth = 0, last = 0;
        for (int j = 0; j < s.Length; j++)
        {
            if (s[j] == '(') depth++;
            else if (s[j] == ')') depth--;
            else if (s[j] == ',' && depth == 0) { args.Add(s[last..j].Trim()); last = j + 1; }
        }
        args.Add(s[last..].Trim());
        return args;
    }

    // crosstab_view 'query', 'aggregate', 'pivot column', 'table', 'view name': the view of the
    // query's columns plus one column per distinct value of the pivot column, each the aggregate
    // over that value's rows.
    bool BuiltIn(string name, object[] args, List<Result> results)
    {
        if (!name.Equals("crosstab_view", StringComparison.OrdinalIgnoreCase)) return false;
        string query = (string)args[0], aggregate = (string)args[1], pivot = (string)args[2], table = (string)args[3], view = (string)args[4];
        var values = new List<string>();
        using (var c = Command(Unmask(Rewrite(Mask($"select distinct {pivot} from {table} where {pivot} is not null")))))
        using (var r = c.ExecuteReader())
            while (r.Read()) values.Add(System.Convert.ToString(r.GetValue(0)));
        var open = aggregate.IndexOf('(');
        var columns = string.Concat(values.Select(v =>
            $", {aggregate[..open]}(case when {pivot} = '{v.Replace("'", "''")}' then {aggregate[(open + 1)..aggregate.LastIndexOf(')')]} end) as [{v}]"));
        var from = Regex.Match(query, @"\sfrom\s", I).Index;
        var sql = $"IF EXISTS (SELECT * FROM sysobjects WHERE name = '{view}') DROP VIEW {view}; CREATE VIEW {view} AS {query[..from]}{columns}{query[from..]}";
        foreach (var s in Split(Mask(sql))) ExecStatement(s, results);
        return true;
    }

    // BULK INSERT t FROM 'file' WITH (FIRSTROW = n, FIELDTERMINATOR = 'x', ROWTERMINATOR = '\n')
    void BulkInsert(string masked, List<Result> results)
    {
        var m = Regex.Match(masked, @"^bulk\s+insert\s+(\S+)\s+from\s+(\S+)\s*(?:with\s*\((.*)\))?", I | RegexOptions.Singleline);
        var table = Rewrite(m.Groups[1].Value);
        var option = (string key, string fallback) =>
        {
            var o = Regex.Match(m.Groups[3].Value, key + @"\s*=\s*(\S+?)\s*(,|$)", I);
            if (!o.Success) return fallback;
            return LiteralText(o.Groups[1].Value) ?? o.Groups[1].Value;
        };
        var file = LiteralText(m.Groups[2].Value).Replace('\\', '/');
        var field = option("fieldterminator", "\t");
        var rowEnd = option("rowterminator", "\\n").Replace("\\n", "\n").Replace("\\r", "\r");
        var lines = File.ReadAllText(file).Split(rowEnd).Skip(int.Parse(option("firstrow", "1")) - 1).Where(l => l.TrimEnd('\r').Length > 0).ToList();
        int count = 0;
        foreach (var line in lines)
        {
            var cells = line.TrimEnd('\r').Split(field);
            using var c = db.CreateCommand();
            c.CommandText = $"insert into {table} values ({string.Join(",", cells.Select((_, i) => "@v" + i))})";
            for (int i = 0; i < cells.Length; i++) c.Parameters.AddWithValue("@v" + i, cells[i]);
            count += c.ExecuteNonQuery();
        }
        results.Add(new Result { Count = count });
    }
}
