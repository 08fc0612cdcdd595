/*
 * Builds the main window in code and holds the helpers that the download handlers rely on. Three
 * panels share one spot: pnldownload shows first, PANEL replaces it after a download, and
 * pnlhqlogin stays hidden. frmMain_Load fills the choices, and Timer1 ends each wait in the
 * polling loop. WRequest talks to HQ, unzip unpacks its result, and OpenChoices undoes the
 * disabling after a failure.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Text;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

namespace VATGenerator
{
	/// <summary>
	/// The VAT reporter's main window: choosing the VAT area, group and period, downloading HQ's
	/// annexures (frmMain.Download.cs holds the handlers), then the report panel.
	/// </summary>
	public partial class frmMain : Form
	{
		internal ComboBox cmbvatarea, cmbgroup, cmbhqmonth, cmbMonth;
		internal DateTimePicker dtphqfrom, dtphqto, dtpFrom, dtpTo;
		internal Button cmdproceed, cmdVatSettings;
		internal Panel pnldownload, pnlhqlogin, PANEL;
		internal Label lblprogress, lblcountry, Lblstate, Label1, Label2, Label3, Label4, Label6, Label19, Lable5;
		internal Timer Timer1;
		/// <summary>
		/// Set by Timer1_Tick and polled by the wait loop in cmdproceed_Click.
		/// </summary>
		internal bool exitFlag;

		/// <summary>Month name to month number; 0 is the custom period.</summary>
		internal Dictionary<string, int> dictionary = new Dictionary<string, int> {
			{ "April", 4 }, { "May", 5 }, { "June", 6 }, { "July", 7 }, { "August", 8 }, { "September", 9 },
			{ "October", 10 }, { "November", 11 }, { "December", 12 }, { "January", 1 }, { "February", 2 }, { "March", 3 },
			{ "Custom", 0 }
		};

		public frmMain()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Creates an auto-sized label at the given point and adds it to the parent's controls.
		/// </summary>
		private Label NewLabel(Control parent, string text, int x, int y)
		{
			var label = new Label { Text = text, Location = new Point(x, y), AutoSize = true };
			parent.Controls.Add(label);
			return label;
		}

		private void InitializeComponent()
		{
			Text = "Vat Reporter";
			ClientSize = new Size(620, 330);
			StartPosition = FormStartPosition.CenterScreen;
			pnlhqlogin = new Panel { Location = new Point(10, 10), Size = new Size(600, 10), Visible = false };
			pnldownload = new Panel { Location = new Point(10, 10), Size = new Size(600, 310) };
			PANEL = new Panel { Location = new Point(10, 10), Size = new Size(600, 310), Visible = false };
			NewLabel(pnldownload, "Vat Area", 10, 15);
			cmbvatarea = new ComboBox { Location = new Point(130, 12), Width = 250, DropDownStyle = ComboBoxStyle.DropDownList };
			NewLabel(pnldownload, "Group", 10, 50);
			cmbgroup = new ComboBox { Location = new Point(130, 47), Width = 250, DropDownStyle = ComboBoxStyle.DropDownList };
			NewLabel(pnldownload, "Month", 10, 85);
			cmbhqmonth = new ComboBox { Location = new Point(130, 82), Width = 150, DropDownStyle = ComboBoxStyle.DropDownList };
			NewLabel(pnldownload, "From", 10, 120);
			dtphqfrom = new DateTimePicker { Location = new Point(130, 117), Width = 150, Enabled = false };
			NewLabel(pnldownload, "To", 300, 120);
			dtphqto = new DateTimePicker { Location = new Point(340, 117), Width = 150, Enabled = false };
			cmdproceed = new Button { Text = "Proceed", Location = new Point(130, 160), Width = 100 };
			lblprogress = new Label { Location = new Point(10, 200), Size = new Size(580, 40) };
			pnldownload.Controls.AddRange(new Control[] { cmbvatarea, cmbgroup, cmbhqmonth, dtphqfrom, dtphqto, cmdproceed, lblprogress });

			Label19 = NewLabel(PANEL, "Vat Reporter", 10, 10);
			Label4 = NewLabel(PANEL, "Country :", 10, 45);
			lblcountry = NewLabel(PANEL, "", 130, 45);
			Label2 = NewLabel(PANEL, "State :", 10, 75);
			Lblstate = NewLabel(PANEL, "", 130, 75);
			Label1 = NewLabel(PANEL, "Month", 10, 110);
			cmbMonth = new ComboBox { Location = new Point(130, 107), Width = 150, DropDownStyle = ComboBoxStyle.DropDownList };
			Label3 = NewLabel(PANEL, "Period", 10, 145);
			Lable5 = NewLabel(PANEL, "From", 130, 145);
			dtpFrom = new DateTimePicker { Location = new Point(180, 142), Width = 150 };
			Label6 = NewLabel(PANEL, "To", 340, 145);
			dtpTo = new DateTimePicker { Location = new Point(370, 142), Width = 150 };
			cmdVatSettings = new Button { Text = "Vat Settings", Location = new Point(10, 190), Width = 120 };
			PANEL.Controls.AddRange(new Control[] { cmbMonth, dtpFrom, dtpTo, cmdVatSettings });
			Controls.AddRange(new Control[] { pnlhqlogin, pnldownload, PANEL });

			Timer1 = new Timer();
			Timer1.Tick += Timer1_Tick;
			cmdproceed.Click += cmdproceed_Click;
			cmbhqmonth.SelectedIndexChanged += cmbhqMonth_SelectedIndexChanged;
			Load += frmMain_Load;
		}

		/// <summary>Fills the VAT areas and groups (items: [0] code, [1] name) and the months.</summary>
		private void frmMain_Load(object sender, EventArgs e)
		{
			try {
				// DisplayMember shows the name while each row view keeps the code at index 0 for
				// cmdproceed_Click.
				cmbvatarea.DisplayMember = "va_name";
				cmbvatarea.DataSource = CoMMonVariable.SQLCONN.GetDataTable("select va_code, va_name from vat_area order by va_name", null);
				cmbgroup.DisplayMember = "vg_name";
				cmbgroup.DataSource = CoMMonVariable.SQLCONN.GetDataTable("select vg_code, vg_name from vat_group order by vg_name", null);
				// Both combos start with nothing selected, so Proceed asks for a choice until the
				// user makes one.
				cmbvatarea.SelectedIndex = -1;
				cmbgroup.SelectedIndex = -1;
				// Both month combos list the dictionary's keys, with Custom last.
				foreach (string month in dictionary.Keys) {
					cmbhqmonth.Items.Add(month);
					cmbMonth.Items.Add(month);
				}
			} catch (Exception ex) {
				ErrorHandler.WriteErrorLog(ex.Message, true, "frmmain", "frmMain_Load", false);
			}
		}

		/// <summary>
		/// Stops after one tick so each wait lasts a single interval.
		/// </summary>
		private void Timer1_Tick(object sender, EventArgs e)
		{
			Timer1.Stop();
			exitFlag = true;
		}

		/// <summary>
		/// DateTime.DaysInMonth, e.g. February of a leap year gives 29; a month outside 1 to 12
		/// throws.
		/// </summary>
		public int NDays(int month, int year)
		{
			return DateTime.DaysInMonth(year, month);
		}

		/// <summary>The period asked from HQ is the report's period.</summary>
		private void getinterval()
		{
			dtpFrom.Value = dtphqfrom.Value;
			dtpTo.Value = dtphqto.Value;
		}

		/// <summary>After a failed try: the choices and Proceed open again as before it (the dates only
		/// for Custom), with the arrow cursor.</summary>
		private void OpenChoices()
		{
			cmbvatarea.Enabled = cmbgroup.Enabled = cmbhqmonth.Enabled = cmdproceed.Enabled = true;
			// The dates reopen only when Custom is selected; ContainsKey covers an empty or
			// unknown month text.
			dtphqfrom.Enabled = dtphqto.Enabled = dictionary.ContainsKey(cmbhqmonth.Text) && dictionary[cmbhqmonth.Text] == 0;
			Cursor = Cursors.Arrow;
		}

		/// <summary>Sends an HTTP request with its body (JSON for POST) and returns the reply text.</summary>
		public string WRequest(string URL, string data, string method)
		{
			var request = (HttpWebRequest)WebRequest.Create(URL);
			request.Method = method;
			// Only POST sends a body; a GET goes out with none. An HTTP error status makes
			// GetResponse throw WebException, which the caller's catch handles.
			if (method == "POST") {
				byte[] body = Encoding.UTF8.GetBytes(data);
				request.ContentType = "application/json";
				request.ContentLength = body.Length;
				using (Stream stream = request.GetRequestStream())
					stream.Write(body, 0, body.Length);
			}
			using (WebResponse response = request.GetResponse())
			using (var reader = new StreamReader(response.GetResponseStream()))
				return reader.ReadToEnd();
		}

		/// <summary>Extracts the zip into the folder (made anew); false when that fails.</summary>
		public bool unzip(string zipfile, string folder)
		{
			try {
				// Any earlier extraction is removed first, because ExtractToDirectory throws when
				// a target file already exists.
				if (Directory.Exists(folder))
					Directory.Delete(folder, true);
				ZipFile.ExtractToDirectory(zipfile, folder);
				return true;
			} catch (Exception ex) {
				ErrorHandler.WriteErrorLog(ex.Message, false, "frmmain", "unzip", false);
				return false;
			}
		}

		/// <summary>Shows the VAT form (state) that the download set.</summary>
		private void LoadState()
		{
			Text = "Vat Reporter - " + CoMMonVariable.sState;
		}
	}
}
