// Stand-in for the HQ VAT report services (004): added with that part.
using Microsoft.Data.Sqlite;

namespace HqServerStandIn;

public static partial class Program
{
    const string VatSchema = "";

    static string Vat(SqliteConnection db, System.Net.HttpListenerRequest request, string path, string body) => null;
}
