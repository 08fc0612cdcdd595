using System.Data;
using Microsoft.VisualBasic;

namespace VATGenerator
{
	/// <summary>
	/// The VAT reporter's shared state. The connection and settings come from the product folder's
	/// localdata.ini (section LOCAL) through the suite's common_connection, when the class is first
	/// used: DBName, ProductName, HQURL (host:port), VATFolder, ProductCode, SalWOCT, CenServ,
	/// PurRepGenOn and CompCode.
	/// </summary>
	public static class CoMMonVariable
	{
		public static string dbname = Setting("DBName");
		public static classConnection SQLCONN = common_connection.initializeConnectionObject(Setting("ProductName")) ? new classConnection(dbname) : null;
		public static string hqurl = Setting("HQURL");
		public static string folderpath = Setting("VATFolder");
		public static string PRODUCTCODE = Conversion.Val(Setting("ProductCode")).ToString();
		public static int iSalWOCT = (int)Conversion.Val(Setting("SalWOCT"));
		public static int iCenServ = (int)Conversion.Val(Setting("CenServ"));
		public static int iPurRepGenOn = (int)Conversion.Val(Setting("PurRepGenOn"));
		public static int iglbCompCode = (int)Conversion.Val(Setting("CompCode"));
		public static string sDateSpliter = "'";
		public static string dteFormat = "yyyy-MM-dd";

		public static int vatareacode, groupcode, loginreqid;
		public static string vatareaname, groupareaname, loginauthtoken = "", sState;
		public static string strshopname, strshopaddr1, strshopaddr2, strshopaddr3, strshoptel, strShopFAX, strshopEmail, strVATTIN;
		public static DataTable DT_vat_value;
		public static DataRow[] TMPROW;

		static string Setting(string key)
		{
			return common_connection.getLocalData(key, "LOCAL");
		}
	}

	public class CommonFunctions
	{
		public enum ItemCategory { MedicalItems = 1, NonMedicalItems = 2 }
	}

	/// <summary>One VAT area's annexure request, as HQ's genannexture takes it.</summary>
	public class vatarea_details
	{
		public string AUTHTOKEN;
		public int REQUESTID;
		public string FROMDATE;
		public string TODATE;
		public int VATAREACODE;
		public int GROUPCODE;
	}
}
