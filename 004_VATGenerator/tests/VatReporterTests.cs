/*
 * Exercises the VAT reporter against a SQL Server database and an HQ service whose data lives in
 * SQLite, both located through environment variables. Each test first resets the tables it reads.
 * It then drives frmMain directly or, where the code ends the process, runs the built program
 * under mono and types keys into it. Message boxes are closed by a timer that records their texts.
 * The purchase-tax and VAT-value tests call Functions and check both its results and the
 * vat_values rows it writes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Mono.Data.Sqlite;
using Xunit;

namespace VATGenerator.Tests
{
	public class VatReporterTests
	{
		/// <summary>
		/// Defaults apply when the variables are unset.
		/// </summary>
		static readonly string Server = Environment.GetEnvironmentVariable("SQLSTANDIN") ?? "127.0.0.1,14333";
		static readonly string Hq = Environment.GetEnvironmentVariable("HQSTANDIN") ?? "127.0.0.1:18090";
		static readonly string HqData = Environment.GetEnvironmentVariable("HQSTANDIN_DATA");
		/// <summary>
		/// Becomes the program's VATFolder, where the downloaded zip is looked for; it is the temp
		/// folder when the variable is unset.
		/// </summary>
		static readonly string VatFolder = Environment.GetEnvironmentVariable("HQSTANDIN_VAT") ?? Path.GetTempPath();
		static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;

		// The product folder's settings, before the program's shared state is first used.
		static VatReporterTests()
		{
			// Written in the parent of the test binaries' folder, with DBName fixed to medishopdb,
			// the catalog the other tests read.
			File.WriteAllText(Path.Combine(Bin, "..", "localdata.ini"), "[LOCAL]\nProductName=RPOS6\nServerName=" + Server +
				"\nDBName=medishopdb\nHQURL=" + Hq + "\nVATFolder=" + VatFolder + "\nCompCode=1\n");
		}

		static void Sql(string catalog, params string[] statements)
		{
			// Each call opens its own connection to the named catalog and runs the statements in
			// order.
			using (var conn = new SqlConnection("data source=" + Server + ";Initial Catalog=" + catalog + ";User Id=sa;Password=x"))
			{
				conn.Open();
				foreach (var statement in statements) new SqlCommand(statement, conn).ExecuteNonQuery();
			}
		}

		static List<string> Rows(string catalog, string query)
		{
			using (var conn = new SqlConnection("data source=" + Server + ";Initial Catalog=" + catalog + ";User Id=sa;Password=x"))
			{
				conn.Open();
				var dt = new DataTable();
				dt.Load(new SqlCommand(query, conn).ExecuteReader());
				// Each row becomes its values joined by |, e.g. INV1 and 1000 give INV1|1000.
				return dt.Rows.Cast<DataRow>().Select(r => string.Join("|", r.ItemArray)).ToList();
			}
		}

		static void HqSql(params string[] statements)
		{
			// Edits the data HQ answers from.
			using (var db = new SqliteConnection("Data Source=" + HqData))
			{
				db.Open();
				foreach (var statement in statements) new SqliteCommand(statement, db).ExecuteNonQuery();
			}
		}

		// Runs the action; the message boxes it shows are closed and their texts returned.
		static List<string> Messages(Action action)
		{
			var texts = new List<string>();
			var timer = new System.Windows.Forms.Timer { Interval = 50 };
			// The boxes are modal, so this Windows Forms timer keeps ticking inside their own
			// message loop; every 50 ms it reads each MessageBoxForm's private msgbox_text by
			// reflection and closes the box.
			timer.Tick += (s, e) =>
			{
				foreach (var box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
				{
					texts.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
					box.Close();
				}
			};
			timer.Start();
			action();
			timer.Stop();
			return texts;
		}

		// VAT area 7 (KARNATAKA), group 3 (SOUTH), and HQ's outlet and annexures for June 2026.
		static void AreaAndAnnexures()
		{
			// One area and one group, so Choose's index 0 picks them, and one vat_forms row for
			// the download to rename.
			Sql("medishopdb", "DELETE FROM vat_area", "INSERT INTO vat_area VALUES (7, 'Karnataka')", "DELETE FROM vat_group", "INSERT INTO vat_group VALUES (3, 'South')",
				"DELETE FROM HQ_VAT_Download_Dtl", "DELETE FROM vat_forms", "INSERT INTO vat_forms (VF_FORM_NAME) VALUES ('FORM VAT 100')", "DELETE FROM vat_register");
			// Only the two June rows of area 7 and group 3 are expected in ANNEXURE_1; the July
			// row and area 8's row should be left out. Column lists and rows use ;$ as separator,
			// as the download expects.
			HqSql("DELETE FROM vat_outlets", "INSERT INTO vat_outlets VALUES (7, 3, 'City Pharmacy', 'MG Road', 'Bangalore', 'KA', '0805551234', '29AAACT1234')",
				"DELETE FROM vat_annexure_columns", "INSERT INTO vat_annexure_columns VALUES ('ANNEXURE_1', 'INVOICE_NO varchar;$AMOUNT varchar'), ('QryTaxRates', 'taxpercentage varchar')",
				"DELETE FROM vat_annexure_rows", "INSERT INTO vat_annexure_rows VALUES (7, 3, 'ANNEXURE_1', '2026-06-05', 'INV1;$1000'), (7, 3, 'ANNEXURE_1', '2026-06-20', 'INV2;$500'), " +
				"(7, 3, 'ANNEXURE_1', '2026-07-02', 'INV3;$9'), (8, 3, 'ANNEXURE_1', '2026-06-05', 'OTHER;$1'), (7, 3, 'QryTaxRates', '2026-06-05', '5'), (7, 3, 'QryTaxRates', '2026-06-06', '12.5')",
				"DELETE FROM vat_requests");
		}

		/// <summary>
		/// Show followed by one DoEvents runs the Load handler, which fills the combos.
		/// </summary>
		static frmMain OpenForm()
		{
			var frm = new frmMain();
			frm.Show();
			Application.DoEvents();
			return frm;
		}

		static void Choose(frmMain frm, string month)
		{
			frm.cmbvatarea.SelectedIndex = 0;
			frm.cmbgroup.SelectedIndex = 0;
			// Setting the month last fires cmbhqMonth_SelectedIndexChanged, which fills both date
			// pairs.
			frm.cmbhqmonth.SelectedItem = month;
		}

		/// <summary>
		/// Expecting the current year holds when today's month is April or later, per the
		/// financial-year rule in cmbhqMonth_SelectedIndexChanged.
		/// </summary>
		[Fact]
		public void Choosing_a_month_sets_both_date_ranges_and_custom_opens_them()
		{
			AreaAndAnnexures();
			using (var frm = OpenForm())
			{
				frm.cmbhqmonth.SelectedItem = "June";
				int year = DateTime.Now.Year;
				Assert.Equal(new DateTime(year, 6, 1), frm.dtphqfrom.Value.Date);
				Assert.Equal(new DateTime(year, 6, 30), frm.dtphqto.Value.Date);
				Assert.Equal(new DateTime(year, 6, 30), frm.dtpTo.Value.Date);
				Assert.False(frm.dtphqfrom.Enabled);

				frm.cmbhqmonth.SelectedItem = "Custom";
				Assert.True(frm.dtphqfrom.Enabled);
				Assert.Equal(DateTime.Now.Date, frm.dtphqto.Value.Date);
			}
		}

		[Fact]
		public void Proceeding_without_an_area_asks_for_one()
		{
			AreaAndAnnexures();
			using (var frm = OpenForm())
			{
				// With no area chosen, the click stops at the first check, before any row is
				// written.
				Assert.Equal(new[] { "Please select the vatarea and Group name to proceed further" }, Messages(frm.cmdproceed.PerformClick));
				Assert.Empty(Rows("medishopdb", "SELECT * FROM HQ_VAT_Download_Dtl"));
			}
		}

		[Fact]
		public void A_download_loads_HQs_annexures_and_switches_to_the_centralised_labels()
		{
			AreaAndAnnexures();
			using (var frm = OpenForm())
			{
				// The combo's items are row views of vat_area, with the name at index 1.
				Assert.Equal(new[] { "Karnataka" }, frm.cmbvatarea.Items.Cast<DataRowView>().Select(r => r[1]));
				Choose(frm, "June");
				// PerformClick runs the whole download synchronously, polling included, so the
				// checks below see its end state.
				frm.cmdproceed.PerformClick();

				Assert.Equal("Centralized Vat Reporter", frm.Label19.Text);
				Assert.Equal("KARNATAKA", frm.lblcountry.Text);
				Assert.Equal("SOUTH", frm.Lblstate.Text);
				Assert.True(frm.PANEL.Visible);
				Assert.False(frm.pnldownload.Visible);
			}
			int year = DateTime.Now.Year;
			// Only HQ's matching rows arrive, loaded into text columns.
			Assert.Equal(new[] { "INV1|1000", "INV2|500" }, Rows("medishopdb", "SELECT INVOICE_NO, AMOUNT FROM ANNEXURE_1"));
			Assert.Equal(new[] { "5", "12.5" }, Rows("medishopdb", "SELECT taxperc FROM vat_register"));
			Assert.Equal(new[] { "KARNATAKA" }, Rows("medishopdb", "SELECT VF_FORM_NAME FROM vat_forms"));
			// The single row left is SUCCESS, with the zip path built from June's first and last
			// days.
			Assert.Equal(new[] { "SUCCESS|" + VatFolder + "\\01Jun" + year + "_30Jun" + year + ".zip" }, Rows("medishopdb", "SELECT HVDD_DOWNLOAD_STATUS, HVDD_File_Path FROM HQ_VAT_Download_Dtl"));
			Assert.Equal("City Pharmacy", CoMMonVariable.strshopname);
			Assert.Equal("29AAACT1234", CoMMonVariable.strVATTIN);
		}

		[Fact]
		public void A_download_that_fails_is_shown_and_can_be_tried_again()
		{
			AreaAndAnnexures();
			string hq = CoMMonVariable.hqurl;
			// An HQ URL whose request fails, so WRequest throws and the catch in cmdproceed_Click
			// runs; the field is shared, so finally restores it.
			CoMMonVariable.hqurl = "127.0.0.1:1";
			try
			{
				using (var frm = OpenForm())
				{
					Choose(frm, "June");
					Assert.Single(Messages(frm.cmdproceed.PerformClick));

					Assert.True(frm.cmdproceed.Enabled);
					Assert.True(frm.cmbvatarea.Enabled && frm.cmbgroup.Enabled && frm.cmbhqmonth.Enabled);
					// The dates stay disabled because June is not Custom.
					Assert.False(frm.dtphqfrom.Enabled);
				}
			}
			finally { CoMMonVariable.hqurl = hq; }
		}

		// The built program, driven from the keyboard: area, group, first month, Proceed; then
		// Enter on the message boxes until it ends.
		static bool RunProgram()
		{
			// ProjectData.EndApp ends the process, so these paths run the built executable as a
			// process of its own.
			var info = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, "VATGenerator.exe") + "\"") { UseShellExecute = false };
			using (var program = Process.Start(info))
			{
				Thread.Sleep(4000);
				// Down picks the first item of each combo in turn, Tab moves on, and space presses
				// Proceed, with keys sent 300 ms apart.
				Process.Start("xdotool", "key --delay 300 Down Tab Down Tab Down Tab space").WaitForExit();
				// Return is pressed once a second to dismiss boxes, for up to 60 seconds; false
				// means the program had to be killed.
				for (int i = 0; i < 60; i++)
				{
					if (program.WaitForExit(1000)) return true;
					Process.Start("xdotool", "key Return").WaitForExit();
				}
				program.Kill();
				return false;
			}
		}

		[Fact]
		public void HQs_failure_reply_is_logged_and_ends_the_program()
		{
			AreaAndAnnexures();
			// With no outlet, genannexture is expected to answer FAILURE, whose message is logged
			// before the program ends; the row stays Pending as it was inserted.
			HqSql("DELETE FROM vat_outlets");
			File.Delete(Path.Combine(Bin, "ErrorLog.txt"));

			Assert.True(RunProgram());
			Assert.Contains("Error Msg :No outlet of this VAT area and group is registered at HQ", File.ReadAllText(Path.Combine(Bin, "ErrorLog.txt")));
			Assert.Equal(new[] { "Pending" }, Rows("medishopdb", "SELECT HVDD_DOWNLOAD_STATUS FROM HQ_VAT_Download_Dtl"));
		}

		[Fact]
		public void A_Failed_annexure_is_reported_and_ends_the_program()
		{
			AreaAndAnnexures();
			// With no annexure rows, polling is expected to end in Failed, which marks the row
			// Download Failed.
			HqSql("DELETE FROM vat_annexure_rows");

			Assert.True(RunProgram());
			Assert.Equal(new[] { "Download Failed" }, Rows("medishopdb", "SELECT HVDD_DOWNLOAD_STATUS FROM HQ_VAT_Download_Dtl"));
		}

		// Purchases of June 2026 at 5% and 12.5%: local, CST and URD; one billed in July.
		static void Purchases()
		{
			Sql("medishopdb", "DELETE FROM vat_values", "DELETE FROM VAT_PURCHASE_DTL",
				"INSERT INTO VAT_PURCHASE_DTL VALUES ('2026-06-02', '2026-06-01', 1050, 5, 50, 2, 1, 10, 'LOCAL PURCHASE', '1', 'P', 'PUR', 'P')",
				"INSERT INTO VAT_PURCHASE_DTL VALUES ('2026-06-03', '2026-06-02', 2100, 5, 100, 0, 0, 0, 'CST PURCHASE', '1', 'P', 'MRP', 'P')",
				"INSERT INTO VAT_PURCHASE_DTL VALUES ('2026-06-04', '2026-06-03', 630, 5, 30, 0, 0, 0, 'URD PURCHASE', '1', 'P', 'PUR', 'P')",
				"INSERT INTO VAT_PURCHASE_DTL VALUES ('2026-06-05', '2026-06-04', 1125, 12.5, 125, 5, 0, 0, 'LOCAL PURCHASE', '1', 'P', 'MRP', 'P')",
				"INSERT INTO VAT_PURCHASE_DTL VALUES ('2026-06-06', '2026-06-05', 1125, 12.5, 125, 5, 0, 0, 'LOCAL PURCHASE', '1', 'P', 'PUR', 'C')",
				"INSERT INTO VAT_PURCHASE_DTL VALUES ('2026-06-30', '2026-07-01', 1200, 5, 200, 0, 0, 0, 'LOCAL PURCHASE', '1', 'P', 'PUR', 'P')");
		}

		/// <summary>
		/// Asks Functions for June's purchase tax of one category, optionally on MRP.
		/// </summary>
		static double Tax(int category, bool mrp = false) =>
			new Functions().GetTotalPurchaseTax(new DateTime(2026, 6, 1), new DateTime(2026, 6, 30), category, mrp);

		[Fact]
		public void Purchase_tax_per_rate_leaves_out_CST_and_URD_tax()
		{
			Purchases();
			// iPurRepGenOn is shared by all tests, so it is set explicitly before the call.
			CoMMonVariable.iPurRepGenOn = 0;

			Assert.Equal(383d, Tax((int)CommonFunctions.ItemCategory.MedicalItems));
			// One vat_values row per tax rate, with its fields joined by |.
			Assert.Equal(new[] { "5|4598|381|P|10|2000|100|600|30|2", "12.5|995|125|P|0|0|0|0|0|5" },
				Rows("medishopdb", "SELECT vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_Discamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt, vv_Suramt FROM vat_values ORDER BY vv_tax_perc"));
		}

		[Fact]
		public void Purchase_tax_by_bill_date_and_for_non_medical_items()
		{
			Purchases();
			// Restored in finally so later tests see 0.
			CoMMonVariable.iPurRepGenOn = 1;
			try
			{
				Assert.Equal(183d, Tax((int)CommonFunctions.ItemCategory.NonMedicalItems));
			}
			finally { CoMMonVariable.iPurRepGenOn = 0; }
			Assert.Equal(new[] { "5|181", "12.5|125" }, Rows("medishopdb", "SELECT vv_tax_perc, vv_taxamt FROM vat_values ORDER BY vv_tax_perc"));
			double neither = -1;
			// A category that is neither medical nor non-medical shows a message and yields 0.
			Assert.NotEmpty(Messages(() => neither = Tax(0)));
			Assert.Equal(0d, neither);
		}

		[Fact]
		public void Purchase_tax_on_MRP_counts_only_MRP_purchases()
		{
			Purchases();

			// Only MRP purchases count, giving one row per rate tagged PMRP.
			Assert.Equal(130d, Tax((int)CommonFunctions.ItemCategory.MedicalItems, true));
			Assert.Equal(new[] { "5|100|PMRP", "12.5|125|PMRP" }, Rows("medishopdb", "SELECT vv_tax_perc, vv_taxamt, vv_tag FROM vat_values ORDER BY vv_tax_perc"));
		}

		[Fact]
		public void Product_5_rebuilds_the_purchase_view_from_its_receipts()
		{
			Sql("medishop5", "DELETE FROM vat_values", "DELETE FROM MED_MRC_HDR", "DELETE FROM MED_MRC_DTL", "DELETE FROM med_item_hdr", "DELETE FROM MED_DISTRIBUTOR_MAST", "DELETE FROM med_mrc_ded_dtl",
				"INSERT INTO MED_MRC_HDR VALUES (1, '2026-06-10', 'P', '2026-06-09', 40, 'P', 1, 0)",
				"INSERT INTO MED_MRC_DTL VALUES (1, 1, 500, 1000, 1000, 4, '1', 'N', 1050, 0)",
				"INSERT INTO med_item_hdr VALUES (500, 'M', 0)", "INSERT INTO MED_DISTRIBUTOR_MAST VALUES (40, 1, 0)",
				"INSERT INTO med_mrc_ded_dtl VALUES (1, 1, 500, 'TAX', 50, 5, '+', 0, 0, 0)",
				"INSERT INTO med_mrc_ded_dtl VALUES (1, 1, 500, 'adnl.tax', 2, 0.2, '+', 0, 0, 0)",
				"INSERT INTO med_mrc_ded_dtl VALUES (1, 1, 500, 'DEDUCTIONS', 10, 1, '-', 0, 0, 0)",
				"INSERT INTO med_mrc_ded_dtl VALUES (1, 1, 500, 'CESS', 0, 0, '+', 0, 0, 0)");
			// The connection, database name and product code are static and shared, so they are
			// swapped to the product-5 catalog here and restored afterwards.
			var catalog = CoMMonVariable.SQLCONN;
			CoMMonVariable.SQLCONN = new WhatNew.classConnection("medishop5");
			CoMMonVariable.dbname = "medishop5";
			CoMMonVariable.PRODUCTCODE = "5";
			try
			{
				Assert.Equal(56d, Tax((int)CommonFunctions.ItemCategory.MedicalItems));
			}
			finally
			{
				CoMMonVariable.SQLCONN = catalog;
				CoMMonVariable.dbname = "medishopdb";
				CoMMonVariable.PRODUCTCODE = "0";
			}
			Assert.Equal(new[] { "5|998|54|P|10|2" }, Rows("medishop5", "SELECT vv_tax_perc, vv_transamt, vv_taxamt, vv_tag, vv_Discamt, vv_Suramt FROM vat_values"));
		}

		[Fact]
		public void VAT_value_lookups_format_sum_and_fall_back()
		{
			// vv_taxamt is typed object so that one cell can hold non-numeric text.
			var values = new DataTable();
			values.Columns.Add("vv_tag");
			values.Columns.Add("vv_taxamt", typeof(object));
			values.Rows.Add("P", 12.5);
			values.Rows.Add("P", 10.25);
			values.Rows.Add("S", "n/a");
			CoMMonVariable.DT_vat_value = values;
			var functions = new Functions();

			// The first matching value comes back with two decimals; no match gives null.
			Assert.Equal("12.50", functions.GETVAT_VALUES("vv_tag = 'P'", "vv_taxamt"));
			Assert.Null(functions.GETVAT_VALUES("vv_tag = 'X'", "vv_taxamt"));
			// Sums every match, 12.5 + 10.25 = 22.75; no match gives 0, and a non-numeric value
			// shows one message and gives 0.
			Assert.Equal(22.75, functions.GET_Sum_VAT_VALUES("vv_tag = 'P'", "vv_taxamt"));
			Assert.Equal(0d, functions.GET_Sum_VAT_VALUES("vv_tag = 'X'", "vv_taxamt"));
			double sum = -1;
			Assert.Single(Messages(() => sum = functions.GET_Sum_VAT_VALUES("vv_tag = 'S'", "vv_taxamt")));
			Assert.Equal(0d, sum);
		}
	}
}
