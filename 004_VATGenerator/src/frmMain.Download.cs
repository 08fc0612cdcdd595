/*
 * Downloads a VAT area's annexures from HQ and then switches the window to the report panel.
 * cmdproceed_Click records each request in HQ_VAT_Download_Dtl and asks HQ to build the annexures.
 * It then polls HQ until the reply stops reporting progress, unzips the result and loads each CSV
 * into a table named after the file. The month combo fills both the HQ date pickers and the report
 * pickers, and getinterval copies the first pair onto the second before a download. That copy lets
 * the SQL that writes rows (report dates) and the SQL that finds them (HQ dates) refer to the same
 * period.
 */
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace VATGenerator {
	public partial class frmMain : Form
	{
		/// <summary>
		/// Runs one download for the chosen area, group and period. A SUCCESS row covering the
		/// period lets the user skip the download, and an Inprogress row resumes polling with its
		/// stored request id and token. Otherwise a new Pending row is added and HQ is asked to
		/// build the annexures. Exceptions are logged and the choices reopen through OpenChoices.
		/// </summary>
		private void cmdproceed_Click(object sender, EventArgs e)
		{

			try {
				object sqlParams = null;
				// Text is checked rather than SelectedItem: both combos are drop-down lists whose
				// selection starts at -1, so empty text means nothing is chosen.
				if (cmbvatarea.Text == "" || cmbgroup.Text == "") {
					Interaction.MsgBox("Please select the vatarea and Group name to proceed further", MsgBoxStyle.Information);
					return;
				}
				// Must run before any SQL below, because the inserts and updates use the report
				// dates while the lookups use the HQ dates.
				getinterval();
				cmbvatarea.Enabled = false;
				cmbgroup.Enabled = false;
				cmbhqmonth.Enabled = false;
				dtphqfrom.Enabled = false;
				dtphqto.Enabled = false;
				cmdproceed.Enabled = false;
				// Column 0 of each row view is the code and column 1 the name, as frmMain_Load
				// selects them; the names are upper-cased for the labels and for vat_forms.
				CoMMonVariable.vatareacode = Conversions.ToInteger(((DataRowView)cmbvatarea.SelectedItem)[0].ToString());
				CoMMonVariable.groupcode = Conversions.ToInteger(((DataRowView)cmbgroup.SelectedItem)[0].ToString());
				CoMMonVariable.vatareaname = Strings.UCase(((DataRowView)cmbvatarea.SelectedItem)[1].ToString());
				CoMMonVariable.groupareaname = Strings.UCase(((DataRowView)cmbgroup.SelectedItem)[1].ToString());
				// A SUCCESS row whose range contains the requested one counts, e.g. a stored June
				// 1 to 30 row covers a request for June 10 to 20; answering Yes falls through to a
				// fresh download.
				if (Operators.ConditionalCompareObjectNotEqual(CoMMonVariable.SQLCONN.GetValueFromTbl("select count(*) from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" + Strings.Format(dtphqfrom.Value, "yyyy-MM-dd") + "' and   hvdd_to_dt >='" + Strings.Format(dtphqto.Value, "yyyy-MM-dd") + "' and hvdd_group_id=" + CoMMonVariable.groupcode + " and hvdd_vatarea_id=" + CoMMonVariable.vatareacode + " and hvdd_download_status='SUCCESS'", true, ref sqlParams, 30), 0, false)) {
					if (Interaction.MsgBox("The data for same vat area and mentioned period is already available. Do you want to download again? \r\nClick Yes to download data again\r\nClick No to proceed with the existing data available.", MsgBoxStyle.YesNo, "Vat Reporter") == MsgBoxResult.No) {
						// No keeps the tables already loaded: unfinished rows of every area are
						// cleared and the report panel is shown without contacting HQ.
						CoMMonVariable.SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS in('pending','Inprogress')", true, ref sqlParams, 30);
						label_visible();
						pnldownload.Visible = false;
						pnlhqlogin.Visible = false;
						PANEL.Visible = true;
						return;
					}
				}
				// An Inprogress row means HQ already holds a request for this period; its id and
				// token are reused so the polling loop below resumes it instead of starting
				// another.
				if (Operators.ConditionalCompareObjectNotEqual(CoMMonVariable.SQLCONN.GetValueFromTbl("select count(*) from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" + Strings.Format(dtphqfrom.Value, "yyyy-MM-dd") + "' and   hvdd_to_dt >='" + Strings.Format(dtphqto.Value, "yyyy-MM-dd") + "' and hvdd_group_id=" + CoMMonVariable.groupcode + " and hvdd_vatarea_id=" + CoMMonVariable.vatareacode + " and hvdd_download_status='Inprogress'", true, ref sqlParams, 30), 0, false)) {
					CoMMonVariable.loginreqid = Conversions.ToInteger(CoMMonVariable.SQLCONN.GetValueFromTbl("select HVDD_REQ_ID from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" + Strings.Format(dtphqfrom.Value, "yyyy-MM-dd") + "' and   hvdd_to_dt >='" + Strings.Format(dtphqto.Value, "yyyy-MM-dd") + "' and hvdd_group_id=" + CoMMonVariable.groupcode + " and hvdd_vatarea_id=" + CoMMonVariable.vatareacode + " and hvdd_download_status='Inprogress'",
					true, ref sqlParams, 30));
					CoMMonVariable.loginauthtoken = Conversions.ToString(CoMMonVariable.SQLCONN.GetValueFromTbl("select HVDD_AUTH_TOKEN from HQ_VAT_Download_Dtl where hvdd_from_dt<= '" + Strings.Format(dtphqfrom.Value, "yyyy-MM-dd") + "' and   hvdd_to_dt >='" + Strings.Format(dtphqto.Value, "yyyy-MM-dd") + "' and hvdd_group_id=" + CoMMonVariable.groupcode + " and hvdd_vatarea_id=" + CoMMonVariable.vatareacode + " and hvdd_download_status='Inprogress'", 
					true, ref sqlParams, 30));
				} else {
					// Stale Pending rows are dropped so only this request's row is Pending; it is
					// written with the report dates, which equal the HQ dates after getinterval.
					CoMMonVariable.SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS='pending'", true, ref sqlParams, 30);
					CoMMonVariable.SQLCONN.ExecuteQry("insert into HQ_VAT_Download_Dtl(HVDD_FROM_DT,HVDD_TO_DT,HVDD_GROUP_ID,HVDD_VATAREA_ID,HVDD_PROCESS_DT,HVDD_DOWNLOAD_STATUS,HVDD_File_Path) values('" + Strings.Format(dtpFrom.Value, "dd-MMM-yyyy") + "','" + Strings.Format(dtpTo.Value, "dd-MMM-yyyy") + "'," + CoMMonVariable.groupcode + "," + CoMMonVariable.vatareacode + ",getdate(),'Pending','')",
					true, ref sqlParams, 30);
					List<vatarea_details> datafile = new List<vatarea_details>();
					vatarea_details areadet = new vatarea_details();
					areadet.AUTHTOKEN = CoMMonVariable.loginauthtoken;
					areadet.REQUESTID = CoMMonVariable.loginreqid;
					areadet.FROMDATE = Strings.Format(dtphqfrom.Value, "yyyy-MM-dd");
					areadet.TODATE = Strings.Format(dtphqto.Value, "yyyy-MM-dd");
					areadet.VATAREACODE = CoMMonVariable.vatareacode;
					areadet.GROUPCODE = CoMMonVariable.groupcode;
					datafile.Add(areadet);
					// The body is a one-element JSON array carrying the current login token and
					// request id and the HQ dates in yyyy-MM-dd.
					string responsestr = WRequest("http://" + CoMMonVariable.hqurl + "/AlreLin_HQ/rest/vatreport/genannexture",
					Newtonsoft.Json.JsonConvert.SerializeObject(datafile), "POST");
					Newtonsoft.Json.Linq.JObject jResponse = Newtonsoft.Json.Linq.JObject.Parse(responsestr);
					// On SUCCESS the outlet's details fill the shared shop fields, fax and e-mail
					// are set empty, and Inprogress rows are deleted before polling starts.
					if ((string)jResponse["STATUS"] == "SUCCESS") {
	
						CoMMonVariable.strshopname = (string)jResponse["OUTLET_NAME"];
						CoMMonVariable.strshopaddr1 = (string)jResponse["ADDRESS1"];
						CoMMonVariable.strshopaddr2 = (string)jResponse["ADDRESS2"];
						CoMMonVariable.strshopaddr3 = (string)jResponse["ADDRESS3"];
						CoMMonVariable.strshoptel = (string)jResponse["TELEPHONE"];
						CoMMonVariable.strShopFAX = "";
						CoMMonVariable.strshopEmail = "";
						CoMMonVariable.strVATTIN = (string)jResponse["TIN_NUMBER"];
						CoMMonVariable.SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS='Inprogress'", true, ref sqlParams, 30);
					} else {
						// FAILURE logs HQ's message, shows it and ends the program, leaving this
						// request's row Pending; any other status returns at once without a
						// message.
						if ((string)jResponse["STATUS"] == "FAILURE") {
							ErrorHandler.WriteErrorLog((string)jResponse["MESSAGE"], true, "frmmain", "cmdprocess_click", true);
							Interaction.MsgBox(jResponse["MESSAGE"], MsgBoxStyle.Critical);
							ProjectData.EndApp();
						}
						return;
					}
				}
				string commandresponse;
				// Polls HQ until its reply no longer contains PROGRESS in any letter case; that
				// final reply decides the outcome below.
				while (true) {
					string gethqdatahqurl = "http://" + CoMMonVariable.hqurl + "/AlreLin_HQ/rest/vatreport/getannexture?requestid=" + CoMMonVariable.loginreqid + "&token=" + CoMMonVariable.loginauthtoken + "";
					commandresponse = WRequest(gethqdatahqurl, "", "GET");
					Timer1.Stop();
					// Clearing exitFlag before each wait keeps an earlier tick from ending the
					// next wait at once.
					exitFlag = false;
					if (!commandresponse.ToUpper().Contains("PROGRESS"))
						break;
					// While HQ is still working, the row is marked Inprogress with the request id
					// and token, so a later run can resume it through the branch above.
					CoMMonVariable.SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='Inprogress',HVDD_REQ_ID=" + CoMMonVariable.loginreqid + ",HVDD_AUTH_TOKEN='" + Strings.Replace(CoMMonVariable.loginauthtoken, "'", "''") + "' WHERE HVDD_FROM_DT='" + Strings.Format(dtpFrom.Value, "dd-MMM-yyyy") + "' and HVDD_TO_DT='" + Strings.Format(dtpTo.Value, "dd-MMM-yyyy") + "' and HVDD_VATAREA_ID=" + CoMMonVariable.vatareacode + " and HVDD_GROUP_ID=" + CoMMonVariable.groupcode + "", true, ref sqlParams, 30);
					lblprogress.Text = commandresponse;
					this.Refresh();
					this.Cursor = Cursors.WaitCursor;
					// Waits about 100 ms between polls: Timer1_Tick sets exitFlag, and DoEvents
					// keeps the window painting and responding in the meantime.
					Timer1.Interval = 100;
					Timer1.Start();
					while (!(exitFlag == true))
						Application.DoEvents();
				}
				// Only the exact replies Failed and Downloaded are handled; any other final reply
				// leaves the choices disabled and the form unchanged.
				if (commandresponse == "Failed") {
					Interaction.MsgBox("File download Failed, please try again", MsgBoxStyle.Critical);
					CoMMonVariable.SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='Download Failed' WHERE HVDD_FROM_DT='" + Strings.Format(dtpFrom.Value, "dd-MMM-yyyy") + "' and HVDD_TO_DT='" + Strings.Format(dtpTo.Value, "dd-MMM-yyyy") + "' and HVDD_VATAREA_ID=" + CoMMonVariable.vatareacode + " and HVDD_GROUP_ID=" + CoMMonVariable.groupcode + "", true, ref sqlParams, 30);
					ProjectData.EndApp();
				} else if (commandresponse == "Downloaded") {
					// HQ's zip is looked for in VATFolder as ddMMMyyyy_ddMMMyyyy.zip of the From
					// and To dates, and it unzips into a folder with the same name minus .zip.
					string filename = CoMMonVariable.folderpath + "\\" + Strings.Format(dtpFrom.Value, "ddMMMyyyy") + "_" + Strings.Format(dtpTo.Value, "ddMMMyyyy") + ".zip";
					if (unzip(CoMMonVariable.folderpath + "\\" + Strings.Format(dtpFrom.Value, "ddMMMyyyy") + "_" + Strings.Format(dtpTo.Value, "ddMMMyyyy") + ".zip", CoMMonVariable.folderpath + "\\" + Strings.Format(dtpFrom.Value, "ddMMMyyyy") + "_" + Strings.Format(dtpTo.Value, "ddMMMyyyy"))) {
						string filespath = CoMMonVariable.folderpath + "\\" + Strings.Format(dtpFrom.Value, "ddMMMyyyy") + "_" + Strings.Format(dtpTo.Value, "ddMMMyyyy");
						if (Microsoft.VisualBasic.FileIO.FileSystem.DirectoryExists(filespath)) {
							IEnumerable<string> files = Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(filespath);
							string csvname = null;
							string filetable = null;
							string filetablecolumns = null;
							foreach (string filename1 in files) {
								csvname = Path.GetFileName(filename1);
								using (System.IO.StreamReader sr = new System.IO.StreamReader("" + filespath + "\\" + csvname + "")) {
									// The first line of each CSV is its column list, separated by
									// ;$ with bare varchar types, e.g. INVOICE_NO varchar;$AMOUNT
									// varchar becomes INVOICE_NO varchar(500),AMOUNT varchar(500)
									// for CREATE TABLE.
									filetable = sr.ReadLine();
									filetablecolumns = Strings.Replace(Strings.Replace(filetable, ";$", ","), "varchar", "varchar(500)");
								}
								// Each table is dropped first, so a repeated download replaces the
								// old data.
								CoMMonVariable.SQLCONN.ExecuteQry("if exists (select * from sys.objects where name = '" + Strings.Replace(csvname, ".csv", "") + "' and type = 'u') drop table " + Strings.Replace(csvname, ".csv", "") + "", true, ref sqlParams, 30);
								CoMMonVariable.SQLCONN.ExecuteQry("create table " + Strings.Replace(csvname, ".csv", "") + " (" + filetablecolumns + ")", true, ref sqlParams, 30);
								// FIRSTROW = 2 skips the header line and ;$ separates the fields;
								// this statement gets a timeout argument of 0 where the others get
								// 30.
								CoMMonVariable.SQLCONN.ExecuteQry("BULK INSERT " + Strings.Replace(csvname, ".csv", "") + " FROM '" + Strings.Replace(filespath + "\\" + csvname, "'", "''") + "' WITH ( FIRSTROW = 2,FIELDTERMINATOR = ';$', ROWTERMINATOR = '\\n',TABLOCK)", 
								true, ref sqlParams, 0);
							}
						}
						// Every vat_forms row takes the area's upper-cased name; sState then reads
						// the newest row's name, which LoadState shows in the title.
						CoMMonVariable.SQLCONN.ExecuteQry("update vat_forms set vf_form_name='" + Strings.Replace(CoMMonVariable.vatareaname, "'", "''") + "'", true, ref sqlParams, 30);
						CoMMonVariable.sState = Conversions.ToString(CoMMonVariable.SQLCONN.GetValueFromTbl("SELECT TOP 1 VF_FORM_NAME FROM VAT_FORMS ORDER BY VF_AUTOID DESC ", true, ref sqlParams, 30));
						// Only one SUCCESS row is kept: older ones are deleted before this
						// request's row is marked SUCCESS with the zip's path, and leftover
						// Inprogress rows are cleared.
						CoMMonVariable.SQLCONN.ExecuteQry("delete from HQ_VAT_Download_Dtl where HVDD_DOWNLOAD_STATUS='SUCCESS'", true, ref sqlParams, 30);
						CoMMonVariable.SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='SUCCESS',HVDD_File_Path='" + Strings.Replace(filename, "'", "''") + "' WHERE HVDD_FROM_DT='" + Strings.Format(dtpFrom.Value, "dd-MMM-yyyy") + "' and HVDD_TO_DT='" + Strings.Format(dtpTo.Value, "dd-MMM-yyyy") + "' and HVDD_VATAREA_ID=" + CoMMonVariable.vatareacode + " and HVDD_GROUP_ID=" + CoMMonVariable.groupcode + "", true, ref sqlParams, 30);
						CoMMonVariable.SQLCONN.ExecuteQry("delete from hq_vat_download_dtl where HVDD_DOWNLOAD_STATUS='Inprogress'", true, ref sqlParams, 30);
						// QryTaxRates is one of the tables just loaded; each distinct rate in it
						// is added to vat_register.
						CoMMonVariable.SQLCONN.GetDataTable("insert into vat_register (taxperc) select distinct taxpercentage from QryTaxRates", null);
						label_visible();
						Cursor = Cursors.Arrow;
						pnldownload.Visible = false;
						pnlhqlogin.Visible = false;
						LoadState();
						PANEL.Visible = true;
						Refresh();
					} else {
						// When extraction fails, the row is marked and the choices reopen for
						// another try.
						Interaction.MsgBox("Some problem in extracting the zip file which is downloaded from HQ, Please type to download again", MsgBoxStyle.Critical);
						CoMMonVariable.SQLCONN.ExecuteQry("UPDATE HQ_VAT_DOWNLOAD_DTL SET HVDD_DOWNLOAD_STATUS='Extraction Failed' WHERE HVDD_FROM_DT='" + Strings.Format(dtpFrom.Value, "dd-MMM-yyyy") + "' and HVDD_TO_DT='" + Strings.Format(dtpTo.Value, "dd-MMM-yyyy") + "' and HVDD_VATAREA_ID=" + CoMMonVariable.vatareacode + " and HVDD_GROUP_ID=" + CoMMonVariable.groupcode + "", true, ref sqlParams, 30);
						OpenChoices();
						return;
					}
				}
			} catch (Exception ex) {
				// Any exception, such as a failed HQ request in WRequest, is logged and the
				// choices reopen; rows already written stay as they are.
				ErrorHandler.WriteErrorLog(ex.Message, true, "frmmain", "cmdproceed_Click", false);
				OpenChoices();
			}
		}

		/// <summary>
		/// Fills both date pairs from the chosen month. April to December belong to the current
		/// financial year, so when today's month is January to March they take last year: choosing
		/// June in February gives June 1 to 30 of the previous year. January to March always take
		/// the current year. Custom enables the HQ pickers and sets all four pickers to today. A
		/// text missing from dictionary throws KeyNotFoundException, which is logged.
		/// </summary>
		private void cmbhqMonth_SelectedIndexChanged(object sender, EventArgs e)
		{
			try {
				string startdate, enddate;
				if (dictionary[cmbhqmonth.Text] != 0) {
					dtphqfrom.Enabled = false;
					dtphqto.Enabled = false;
					if (dictionary[cmbhqmonth.Text] > 3) {
						if (DateAndTime.Month(DateAndTime.Now.Date) > 3) {
							startdate = cmbhqmonth.Text + " 01, " + DateAndTime.Year(DateAndTime.Now.Date);
							enddate = cmbhqmonth.Text + " " + NDays(dictionary[cmbhqmonth.Text], DateAndTime.Year(DateAndTime.Now.Date)) + ", " + DateAndTime.Year(DateAndTime.Now.Date);
						} else {
							startdate = cmbhqmonth.Text + " 01, " + (DateAndTime.Year(DateAndTime.Now.Date) - 1);
							// NDays gets the current year even here, but only February's length
							// depends on the year and February never reaches this branch.
							enddate = cmbhqmonth.Text + " " + NDays(dictionary[cmbhqmonth.Text], DateAndTime.Year(DateAndTime.Now.Date)) + ", " + (DateAndTime.Year(DateAndTime.Now.Date) - 1);
						}

					} else {
						startdate = cmbhqmonth.Text + " 01, " + DateAndTime.Year(DateAndTime.Now.Date);
						enddate = cmbhqmonth.Text + " " + NDays(dictionary[cmbhqmonth.Text], DateAndTime.Year(DateAndTime.Now.Date)) + ", " + DateAndTime.Year(DateAndTime.Now.Date);
					}
					// The dates are built as text like "June 01, <year>" and parsed by
					// DateTime.Parse under the current culture.
					dtphqfrom.Value = DateTime.Parse(startdate);
					dtphqto.Value = DateTime.Parse(enddate);
					dtpFrom.Value = DateTime.Parse(startdate);
					dtpTo.Value = DateTime.Parse(enddate);
				} else if (dictionary[cmbhqmonth.Text] == 0) {
					dtphqfrom.Refresh();
					dtphqto.Refresh();
					dtphqfrom.Enabled = true;
					dtphqto.Enabled = true;
					dtphqfrom.Value = DateAndTime.Now.Date;
					dtphqto.Value = DateAndTime.Now.Date;
					dtpFrom.Value = DateAndTime.Now.Date;
					dtpTo.Value = DateAndTime.Now.Date;
				}
			} catch (Exception ex) {
				ErrorHandler.WriteErrorLog(ex.Message, true, "frmmain", "cmbhqMonth_SelectedIndexChanged", false);
			}
		}

		/// <summary>
		/// Switches the report panel to its centralised layout: the month and period controls and
		/// the settings button are hidden, the Country and State captions become Vat Area and
		/// Group, and the chosen names are shown at x 190.
		/// </summary>
		private void label_visible()
		{
			try {
				cmbMonth.Visible = false;
				dtpFrom.Visible = false;
				dtpTo.Visible = false;
				Label1.Visible = false;
				Lable5.Visible = false;
				Label6.Visible = false;
				Label3.Visible = false;
				Label19.Visible = true;
				cmdVatSettings.Visible = false;
				Label4.Text = "Vat Area Name :";
				Label2.Text = "Group Name     :";
				Label19.Text = "Centralized Vat Reporter";
				lblcountry.Left = 190;
				Lblstate.Left = 190;
				lblcountry.Text = CoMMonVariable.vatareaname;
				Lblstate.Text = CoMMonVariable.groupareaname;
			} catch (Exception ex) {
				ErrorHandler.WriteErrorLog(ex.Message, true, "frmmain", "label_visible", false);
			}
		}
	}
}
