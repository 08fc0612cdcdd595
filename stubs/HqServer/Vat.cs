// Stand-in for the HQ VAT report services (004): genannexture registers a request for a VAT area,
// group and period; getannexture answers a progress text once, then builds the annexure CSVs from
// HQ's rows for that request into ddMMMyyyy_ddMMMyyyy.zip in the VAT folder and answers
// "Downloaded" (or "Failed" when HQ has no annexure rows for it).
using System.Globalization;
using System.IO.Compression;
using System.Net;
using System.Text.Json;
using Microsoft.Data.Sqlite;

namespace HqServerStandIn;

public static partial class Program
{
    static string vatFolder = ".";

    const string VatSchema = @"
create table if not exists vat_outlets (vatarea_code int, group_code int, outlet_name text, address1 text, address2 text, address3 text, telephone text, tin_number text);
create table if not exists vat_annexure_columns (annexure text, columns text);
create table if not exists vat_annexure_rows (vatarea_code int, group_code int, annexure text, trans_date text, vals text);
create table if not exists vat_requests (request_id text, token text, vatarea_code int, group_code int, from_date text, to_date text, polls int);";

    static string Vat(SqliteConnection db, HttpListenerRequest request, string path, string body)
    {
        if (path == "/AlreLin_HQ/rest/vatreport/genannexture" && request.HttpMethod == "POST")
        {
            var d = JsonDocument.Parse(body).RootElement[0];
            string Text(string key) => d.GetProperty(key).ValueKind == JsonValueKind.Null ? "" : d.GetProperty(key).ToString();
            var outlet = Query(db, "select * from vat_outlets where vatarea_code = @0 and group_code = @1", Text("VATAREACODE"), Text("GROUPCODE"));
            if (outlet.Count == 0)
                return JsonSerializer.Serialize(new { STATUS = "FAILURE", MESSAGE = "No outlet of this VAT area and group is registered at HQ" });
            Query(db, "delete from vat_requests where request_id = @0 and token = @1", Text("REQUESTID"), Text("AUTHTOKEN"));
            Query(db, "insert into vat_requests values (@0, @1, @2, @3, @4, @5, 0)", Text("REQUESTID"), Text("AUTHTOKEN"), Text("VATAREACODE"), Text("GROUPCODE"), Text("FROMDATE"), Text("TODATE"));
            var o = outlet[0];
            return JsonSerializer.Serialize(new
            {
                STATUS = "SUCCESS", OUTLET_NAME = o["outlet_name"], ADDRESS1 = o["address1"], ADDRESS2 = o["address2"],
                ADDRESS3 = o["address3"], TELEPHONE = o["telephone"], TIN_NUMBER = o["tin_number"]
            });
        }
        if (path == "/AlreLin_HQ/rest/vatreport/getannexture")
        {
            var req = Query(db, "select * from vat_requests where request_id = @0 and token = @1", request.QueryString["requestid"] ?? "", request.QueryString["token"] ?? "");
            if (req.Count == 0) return "Failed";
            var r = req[0];
            if (r["polls"] == "0")
            {
                Query(db, "update vat_requests set polls = 1 where request_id = @0 and token = @1", r["request_id"], r["token"]);
                return "Annexure generation in progress";
            }
            var rows = Query(db, "select a.annexure, c.columns, a.vals from vat_annexure_rows a join vat_annexure_columns c on c.annexure = a.annexure " +
                                 "where a.vatarea_code = @0 and a.group_code = @1 and a.trans_date between @2 and @3 order by a.annexure, a.rowid",
                             r["vatarea_code"], r["group_code"], r["from_date"], r["to_date"] + " 23:59:59");
            if (rows.Count == 0) return "Failed";
            var from = DateTime.Parse(r["from_date"], CultureInfo.InvariantCulture);
            var to = DateTime.Parse(r["to_date"], CultureInfo.InvariantCulture);
            var zip = Path.Combine(vatFolder, from.ToString("ddMMMyyyy", CultureInfo.InvariantCulture) + "_" + to.ToString("ddMMMyyyy", CultureInfo.InvariantCulture) + ".zip");
            Directory.CreateDirectory(vatFolder);
            File.Delete(zip);
            using (var archive = ZipFile.Open(zip, ZipArchiveMode.Create))
                foreach (var annexure in rows.GroupBy(x => x["annexure"]))
                {
                    using var w = new StreamWriter(archive.CreateEntry(annexure.Key + ".csv").Open());
                    w.Write(annexure.First()["columns"] + "\n" + string.Concat(annexure.Select(x => x["vals"] + "\n")));
                }
            return "Downloaded";
        }
        return null;
    }
}
