// Stand-in for the suite's HQ / CSDS web services and the peer-group DNS: an HTTP server on
// 127.0.0.1 that answers the URLs the programs build from HQ-side data kept in a SQLite file
// (tables created at start; rows written by whoever plays HQ), filtered by the request's keys.
// Usage: HqServer HQ_DATA.sqlite [--port N] [--vat-folder DIR]
using System.Net;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace HqServerStandIn;

public static partial class Program
{
    static string dataFile;

    const string Schema = @"
create table if not exists prod_version (outlet_id int, prod_name text, exe_verid int);
create table if not exists backup_timestamp (outlet_id int, license_no text, tran_year text, dbfromts integer, tracfromts integer, audfromts integer);
create table if not exists last_transactions (outlet_id int, product text, transtype text, transno text, trandate text, tranpk int);
create table if not exists max_ids (outlet_id int, product text, table_name text, auto_id_col_name text, auto_id int);
create table if not exists table_rows (outlet_id int, product text, table_name text, row_no int, column_name text, value text);
create table if not exists peers (phone text, license_no text, ip text, port text, identity text);";

    public static void Main(string[] args)
    {
        dataFile = Path.GetFullPath(args[0]);
        int port = 8090;
        for (int i = 1; i + 1 < args.Length; i += 2)
        {
            if (args[i] == "--port") port = int.Parse(args[i + 1]);
            else if (args[i] == "--vat-folder") vatFolder = Path.GetFullPath(args[i + 1]);
        }
        using (var db = Open()) Query(db, Schema + VatSchema);
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Start();
        Console.WriteLine($"HQ stand-in on http://127.0.0.1:{port}/, data in {dataFile}");
        while (true)
        {
            var ctx = listener.GetContext();
            ThreadPool.QueueUserWorkItem(_ => Answer(ctx));
        }
    }

    static SqliteConnection Open()
    {
        var db = new SqliteConnection($"Data Source={dataFile};Pooling=False");
        db.Open();
        db.DefaultTimeout = 30;
        return db;
    }

    // Runs a query with positional values (@0, @1, ...) and returns its rows as column → text.
    static List<Dictionary<string, string>> Query(SqliteConnection db, string sql, params object[] values)
    {
        using var c = db.CreateCommand();
        c.CommandText = sql;
        for (int i = 0; i < values.Length; i++) c.Parameters.AddWithValue("@" + i, values[i] ?? DBNull.Value);
        using var r = c.ExecuteReader();
        var rows = new List<Dictionary<string, string>>();
        while (r.Read())
        {
            var row = new Dictionary<string, string>();
            for (int i = 0; i < r.FieldCount; i++) row[r.GetName(i)] = r.IsDBNull(i) ? "" : Convert.ToString(r.GetValue(i), System.Globalization.CultureInfo.InvariantCulture);
            rows.Add(row);
        }
        return rows;
    }

    static void Answer(HttpListenerContext ctx)
    {
        string reply;
        int status = 200;
        try
        {
            using var db = Open();
            var path = ctx.Request.Url.AbsolutePath;
            var q = ctx.Request.QueryString;
            var body = new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd();
            reply = path switch
            {
                "/AlreLin_HQ/rest/hqwebservice/fetchXML" => FetchXml(db, q["method"] ?? "", Param(q["param"])),
                "/AlreLin_HQ/ds/backup/timestamp" => Timestamp(db, q["outletId"], q["licenseNo"], q["tranYear"]),
                "/TrueBooks/rest/branch/transdetail" => Results(Query(db, "select transtype as TRANSTYPE, transno as TRANSNO, trandate as TRANDATE, tranpk as TRANPK from last_transactions where outlet_id = @0 and product = 'TRAC' order by rowid", q["location"])),
                "/TrueBooks/rest/branch/transtabledetail" => TableDetail(db, q["location"], q["tablename"]),
                "/PeerGroupDNS/RegisterIP" => RegisterIp(db, body),
                _ => Vat(db, ctx.Request, path, body)
            };
            if (reply == null) { status = 404; reply = "Not found"; }
        }
        catch (Exception e) { status = 500; reply = e.Message; }
        var bytes = Encoding.UTF8.GetBytes(reply);
        ctx.Response.StatusCode = status;
        ctx.Response.ContentLength64 = bytes.Length;
        ctx.Response.OutputStream.Write(bytes);
        ctx.Response.Close();
    }

    // param={'OUTLET_ID':'5','PROD_NAME':'RPOS7'}
    static Dictionary<string, string> Param(string param) =>
        Regex.Matches(param ?? "", @"'(\w+)'\s*:\s*'([^']*)'").ToDictionary(m => m.Groups[1].Value.ToUpperInvariant(), m => m.Groups[2].Value);

    static string Results(List<Dictionary<string, string>> rows) =>
        "<Results>" + string.Concat(rows.Select(r => "<Row>" + string.Concat(r.Select(kv => $"<{kv.Key}>{SecurityElement.Escape(kv.Value)}</{kv.Key}>")) + "</Row>")) + "</Results>";

    static string FetchXml(SqliteConnection db, string method, Dictionary<string, string> p)
    {
        p.TryGetValue("OUTLET_ID", out var outlet);
        Match m;
        if (method == "PROD_VER_ID_FETCH")
        {
            var rows = Query(db, "select exe_verid as GPC_CRNT_EXE_VERID from prod_version where outlet_id = @0 and prod_name = @1", outlet, p.GetValueOrDefault("PROD_NAME"));
            return rows.Count == 0 ? "<Results><ERROR>No version for this outlet</ERROR></Results>" : Results(rows);
        }
        if ((m = Regex.Match(method, "^(R6|R7|DE)DBRecover_HQInfo$")).Success)
            return Results(Query(db, "select transtype as TRANSTYPE, transno as TRANSNO, trandate as TRANDATE, tranpk as TRANPK from last_transactions where outlet_id = @0 and product = @1 order by rowid", outlet, m.Groups[1].Value));
        if (method == "MAX_ID_FETCH")
        {
            var rows = Query(db, "select table_name as TABLE_NAME, auto_id_col_name as AUTO_ID_COL_NAME, auto_id as AUTO_ID from max_ids where outlet_id = @0 and product <> 'TRAC' order by rowid", outlet);
            return rows.Count == 0 ? "<Results><ERROR>No max ids for this outlet</ERROR></Results>" : Results(rows);
        }
        if ((m = Regex.Match(method, "^(R6|R7|DE)_(\\w+)_FETCH$")).Success)
            return TableRows(db, outlet, m.Groups[1].Value, m.Groups[2].Value);
        return null;
    }

    // A table's rows as HQ keeps them for the outlet: one element per column, named in capitals.
    static string TableRows(SqliteConnection db, string outlet, string product, string table)
    {
        var cells = Query(db, "select row_no, column_name, value from table_rows where outlet_id = @0 and product = @1 and table_name = @2 collate nocase order by row_no, rowid", outlet, product, table);
        var rows = cells.GroupBy(c => c["row_no"]).Select(g => g.ToDictionary(c => c["column_name"].ToUpperInvariant(), c => c["value"])).ToList();
        return Results(rows);
    }

    static string TableDetail(SqliteConnection db, string outlet, string table)
    {
        if (table == "maxtsid")
        {
            var rows = Query(db, "select table_name as TABLE_NAME, auto_id_col_name as AUTO_ID_COL_NAME, auto_id as AUTO_ID from max_ids where outlet_id = @0 and product = 'TRAC' order by rowid", outlet);
            return rows.Count == 0 ? "" : Results(rows);
        }
        var xml = TableRows(db, outlet, "TRAC", table);
        return xml == "<Results></Results>" ? "" : xml;
    }

    static string Timestamp(SqliteConnection db, string outlet, string license, string tranYear)
    {
        var rows = Query(db, "select dbfromts, tracfromts, audfromts from backup_timestamp where outlet_id = @0 and license_no = @1 and ifnull(tran_year, '') = @2", outlet, license, tranYear ?? "");
        if (rows.Count == 0) return "{STATUS=FAILURE, DBFROMTS=0, TRACFROMTS=0, AUDFROMTS=0}";
        var r = rows[0];
        return $"{{STATUS=SUCCESS, DBFROMTS={r["dbfromts"]}, TRACFROMTS={r["tracfromts"]}, AUDFROMTS={r["audfromts"]}}}";
    }

    // The peer-group DNS: the registered address of the licence's HQ, when the phone matches.
    static string RegisterIp(SqliteConnection db, string body)
    {
        var m = Regex.Match(body, "name=\"XMLCONTENT\"\\s*(.*?)\\s*--NetTrade", RegexOptions.Singleline);
        var xml = System.Xml.Linq.XElement.Parse(m.Groups[1].Value);
        var phone = (string)xml.Descendants("REQUIRED").FirstOrDefault() ?? "";
        var license = (string)xml.Descendants("LICNO").FirstOrDefault() ?? "";
        var peers = Query(db, "select phone, ip, port, identity, license_no from peers where license_no = @0", license);
        if (peers.Count != 1) return "Either your license number not yet added to evvevo or added more than one time";
        var p = peers[0];
        if (p["phone"] != phone) return "<xml version=\"1.0\"><IP>Either requested phone no or requested lic no invalid</IP></xml>";
        return $"<xml version=\"1.0\"><PEER><IP>{p["ip"]}</IP><PORT>{p["port"]}</PORT><IDENTITY>{p["identity"]}</IDENTITY><LIC_NO>{p["license_no"]}</LIC_NO></PEER></xml>";
    }
}
