/*
 * Computes purchase-side VAT totals for a date range and reads figures back from an in-memory VAT
 * values table. GetTotalPurchaseTax can rebuild the QryVatPurchaseDtl view from the receipt
 * tables. It then lists the distinct tax rates in the range, totals each rate by purchase type,
 * inserts one vat_values row per rate under a tag, and returns the net tax. GETVAT_VALUES and
 * GET_Sum_VAT_VALUES filter CoMMonVariable.DT_vat_value with a row filter expression and keep the
 * matches in the shared CoMMonVariable.TMPROW, so each call replaces the rows left by the one
 * before. All three methods log exceptions through ErrorHandler and return a default value instead
 * of throwing.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Drawing.Printing;
using System.Linq;
using Newtonsoft.Json;

namespace VATGenerator
{
	public partial class Functions
	{

		/// <summary>
		/// Returns the summed purchase tax plus surcharge, less CST and URD tax, over every tax
		/// rate found between dtpFrom and dtpTo, and writes one vat_values row per rate as a side
		/// effect. bMrpPur limits the rows to those taxed on MRP and tags the inserted rows "PMRP"
		/// instead of "P". If an exception is thrown before the totals are assigned, the method
		/// returns 0.
		/// </summary>
		public double GetTotalPurchaseTax(DateTime dtpFrom, DateTime dtpTo, int iIncludeMedicalItems, bool bMrpPur=false)
		{

			// One row per distinct tax rate, with nine columns: 0 rate, 1 tax amount, 2 purchase
			// amount, 3 discount, 4 surcharge, 5 CST amount, 6 CST tax, 7 URD amount, 8 URD tax.
			double[,] da = null;
		    double totPurchaseAmt, totPurchaseAmtCST, totDisc, totSurcharge, totPTaxAmt, totPTaxAmtCST;
			DataTable dt = new DataTable();
			DataTable dt1;
		    double totPurchaseAmtURD = 0d, totPTaxAmtURD = 0d;
			double totTax = 0d, totalPurchaseTax = 0d;
			int index;
			
			string sQuery;
			sQuery = "";
			
			string sAddCond;
			string sperc;
			string suppcond = "";

			string suffix, innerQry;
			object oResult;
       
			try
			{
				
				// When iSalWOCT is 1, rows whose PRHSTAG (MMh_mrc_type) is 'CA' are left out of
				// every query below; the condition ends in "and" so it can sit before the date
				// filter.
				if (CoMMonVariable.iSalWOCT == 1) { sAddCond = " PrhsTag <> 'CA' and "; } else { sAddCond = ""; }
				if (bMrpPur)
				{
					sperc = " And TAXON = 'MRP' ";
					suffix = "PMRP";
				}
				else
				{
					sperc = "";
					suffix = "P";
				}

				// Rows whose Status (MMH_PAID_FLAG) is 'C' are excluded from both the rate list
				// and the per-rate totals.
				innerQry = " AND Status <> 'C' ";

        // For product code 5 the view is rebuilt before it is read, so the queries below see its
        // current definition.
        if (Conversions.ToDouble(CoMMonVariable.PRODUCTCODE) == 5) {
          oResult = null;
          // The view is dropped first because CREATE VIEW fails when a view with that name already
          // exists.
          CoMMonVariable.SQLCONN.ExecuteQry(
            "IF EXISTS(SELECT name FROM [" + CoMMonVariable.dbname
            + "]..sysobjects WHERE name = 'QryVatPurchaseDtl' AND xtype='V') "
            + "\tDROP view QryVatPurchaseDtl", true, ref oResult, 30);
          oResult = null;
          // Asks the crosstab_view procedure to pivot the deduction detail on MMdd_desc into
          // VMrcDedDtlVat, one signed value per description per receipt line. Rows marked '-' in
          // MMdd_addsub count negative, and rows with MMdd_landingcost = 1 are skipped. The
          // doubled quotes are SQL escapes for single quotes inside the string argument.
          CoMMonVariable.SQLCONN.ExecuteQry(
            "EXECUTE crosstab_view 'SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code,sum(MMdd_valuecalculate * "
            + "case when MMdd_addsub=''-'' then -1 else 1 end) as Total "
            + Interaction.IIf(CoMMonVariable.iCenServ == 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "")
            + ",max(convert(int, mmdd_partofrate)) mmdd_partofrate "
            + "FROM med_mrc_ded_dtl WHERE MMdd_landingcost <> 1  "
            + "GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code"
            + Interaction.IIf(CoMMonVariable.iCenServ == 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "")
            + "', 'sum(MMdd_valuecalculate * case when MMdd_addsub=''-'' then -1 else 1 end)',"
            + "'MMdd_desc','med_mrc_ded_dtl','VMrcDedDtlVat' ", true, ref oResult, 30);
          oResult = null;
          // Builds VMrcDedDtlVatPerc the same way, but from MMdd_valueenter, so its TAX column
          // holds the entered rate and not the calculated amount.
          CoMMonVariable.SQLCONN.ExecuteQry(
            "EXECUTE crosstab_view 'SELECT MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code,sum(MMdd_valueenter * "
            + "case when MMdd_addsub=''-'' then -1 else 1 end) as Total "
            + Interaction.IIf(CoMMonVariable.iCenServ == 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "")
            + " FROM med_mrc_ded_dtl where MMdd_landingcost <> 1  "
            + "GROUP BY MMdd_mrc_no,MMdd_mrc_sl_no,MMdd_item_code "
            + Interaction.IIf(CoMMonVariable.iCenServ == 1, ",med_mrc_ded_dtl.Retail_Outlet_Id", "")
            + "','sum(MMdd_valueenter)','MMdd_desc','med_mrc_ded_dtl','VMrcDedDtlVatPerc'", true, ref oResult, 30);
          oResult = null;
			    // Joins receipt header, detail, item, distributor and both pivots into
			    // QryVatPurchaseDtl, which must run after the two crosstabs it references.
			    // PurchaseAmt is mmd_amt_beforevat plus the pivoted TAX. PurcType maps
			    // mdm_loc_code 1 to 4 to a purchase-type label. Only MMH_InvType 1 with a positive
			    // purchase amount is kept. With iCenServ = 1, every join also matches
			    // Retail_Outlet_Id.
			    CoMMonVariable.SQLCONN.ExecuteQry(
            "create view QryVatPurchaseDtl as "
            + "SELECT MED_MRC_HDR.MMH_MRC_DT AS Pdate, "
            + "(case VMrcDedDtlVat.mmdd_partofrate when 1 then "
            + "(med_mrc_dtl.mmd_basic_amt + isnull(VMrcDedDtlVat.DEDUCTIONS,0)  ) "
            + "else (med_mrc_dtl.mmd_basic_amt + isnull(VMrcDedDtlVat.DEDUCTIONS,0)"
            + "+ isnull(VMrcDedDtlVat.[adnl.tax],0)+ isnull(VMrcDedDtlVat.Tax,0)) end) AS oldPurchaseAmt,"
            + "(mmd_amt_beforevat + VMrcDedDtlVat.TAX) Purchaseamt,VMrcDedDtlVatPerc.TAX AS PrhsTaxPerc, "
            + "VMrcDedDtlVat.TAX AS PrhsTaxAmt, med_item_hdr.MIH_mITEM_TYPE AS Type, MED_MRC_HDR.MMH_PAID_FLAG AS Status, "
            + "isnull(abs(VMrcDedDtlVat.[DEDUCTIONS]),0) AS DiscAmt, MED_MRC_DTL.MMD_FQTY_TAX_AMT AS FQtyTaxAmt, "
            + "CASE mdm_loc_code WHEN 1 THEN 'LOCAL PURCHASE' when 2 then 'CST PURCHASE' when 3 then 'IMPORT' "
            + "when 4 then 'URD PURCHASE' END AS PurcType, MED_MRC_DTL.MMD_COMPID As CompId, "
            + "MED_MRC_HDR.MMH_DIST_BILL_DT AS BILLDATE,isnull(VMrcDedDtlVat.[adnl.tax],0) AS Surcharge,"
            + "case when mmd_taxonmrp_tag='Y' then 'MRP' else 'PUR' end AS TAXON "
            + Interaction.IIf(CoMMonVariable.iCenServ == 1, ",MED_MRC_HDR.RETAIL_OUTLET_ID AS OutletId", "")
            + ",VMrcDedDtlVat.CESS as CESS,MMh_mrc_type as PRHSTAG ,'N' as FreeTax  FROM MED_MRC_HDR, "
            + "MED_MRC_DTL, med_item_hdr, VMrcDedDtlVat,VMrcDedDtlVatPerc, MED_DISTRIBUTOR_MAST "
            + "WHERE (((MED_MRC_HDR.MMH_NO)=[MED_MRC_DTL].[MMD_NO]) "
            + "AND ((MED_MRC_DTL.MMD_ITEM_CODE)=[med_item_hdr].[MIH_ITEM_CODE]) AND "
            + "(([MED_MRC_HDR].[MMH_DIST_CODE])=[MED_DISTRIBUTOR_MAST].[MDM_DIST_CODE]))"
            + " and VMrcDedDtlVat.MMdd_mrc_no = Med_Mrc_dtl.MMD_NO "
            + "and VMrcDedDtlVat.MMdd_mrc_sl_no = MED_MRC_DTL.MMD_MRC_SL_NO "
            + "and VMrcDedDtlVatPerc.MMdd_mrc_no = Med_Mrc_dtl.MMD_NO "
            + "and VMrcDedDtlVatPerc.MMdd_mrc_sl_no=Med_Mrc_dtl.MMD_MRC_SL_NO "
            + "and MMH_InvType=1 and Med_Mrc_dtl.MMd_pur_amount > 0"
            + Interaction.IIf(CoMMonVariable.iCenServ == 1,
              " and MED_MRC_HDR.Retail_Outlet_Id = MED_MRC_DTL.Retail_Outlet_Id  " +
              " and MED_MRC_DTL.Retail_Outlet_Id = MED_ITEM_HDR.Retail_Outlet_Id and " +
              "MED_MRC_HDR.Retail_Outlet_Id = MED_DISTRIBUTOR_MAST.Retail_Outlet_Id and " +
              "MED_MRC_DTL.Retail_Outlet_Id = VMrcDedDtlVat.Retail_Outlet_Id and " +
              "MED_MRC_DTL.Retail_Outlet_Id = VMrcDedDtlVatPerc.Retail_Outlet_Id", "") + "", true, ref oResult, 30);
				}
				
				// Both item categories build the same rate query here; any other value leaves
				// sQuery empty.
				if (iIncludeMedicalItems == (int)CommonFunctions.ItemCategory.MedicalItems) {
					
					// iPurRepGenOn chooses the date that the range applies to: 0 filters on the
					// receipt date Pdate, any other value on the distributor bill date BILLDATE.
					if (CoMMonVariable.iPurRepGenOn == 0)
					{
						sQuery = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " +
						           suppcond + sAddCond + " Pdate >= " + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
						           CoMMonVariable.sDateSpliter +
						           " AND Pdate <=" + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sperc +
						           innerQry;
					}
					else
					{
						sQuery = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " +
						           suppcond + sAddCond + " BILLDATE >=" + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
						           CoMMonVariable.sDateSpliter +
						           " AND BILLDATE <= " + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sperc +
						           innerQry;
					}
				} else if (iIncludeMedicalItems == (int)CommonFunctions.ItemCategory.NonMedicalItems) {
					if (CoMMonVariable.iPurRepGenOn == 0)
					{
						sQuery = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " + sAddCond +
						           " Pdate >= " + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
						           CoMMonVariable.sDateSpliter +
						           " AND Pdate <= " + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sperc +
						           innerQry;
					}
					else
					{
						sQuery = "Select Distinct PrhsTaxPerc From qryVATPurchaseDtl WHERE " + sAddCond +
						           " BILLDATE >= " + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
						           CoMMonVariable.sDateSpliter +
						           " AND BILLDATE <= " + CoMMonVariable.sDateSpliter +
						           Strings.Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sperc +
						           innerQry;
					}
				}

				// Each distinct PrhsTaxPerc in the range becomes one iteration of the loop below
				// and one row of da.
				dt1 = CoMMonVariable.SQLCONN.GetDataTable(sQuery);

				// The array is sized one row larger than the rate count. The insert loop stops
				// below UBound, which equals the rate count, so only the filled rows are written.
				da = new double[dt1.Rows.Count + 1, 9];
				int i = 0;
				int iRow = 0;
				for (index = i; index < dt1.Rows.Count; index++)
				{
					da[iRow, 0] = Conversions.ToDouble(dt1.Rows[index]["PrhsTaxPerc"]);
					// Each rate's totals start from zero, while totTax carries across all rates.
					totSurcharge = 0;
					totDisc = 0;
					totPTaxAmt = 0;
					totPurchaseAmt = 0;
					totPurchaseAmtCST = 0;
					totPTaxAmtCST = 0;
            totPurchaseAmtURD = 0;
            totPTaxAmtURD = 0;
					// Totals for one rate, grouped by PurcType so that CST and URD amounts can be
					// split out below. TotPurAmt removes tax and surcharge from PurchaseAmt, and
					// TotPTaxamt adds the free-quantity tax to the line tax. The rate is appended
					// unquoted, as read from dt1.
					if (iIncludeMedicalItems == (int)CommonFunctions.ItemCategory.MedicalItems) {
						
						if (CoMMonVariable.iPurRepGenOn == 0)
						{
							dt = CoMMonVariable.SQLCONN.GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) " +
							                                         "as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, " +
							                                         "sum(DiscAmt)as TotDiscamt, sum(Surcharge) " +
							                                         "as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " +
							                                         " COMPID = '" + Conversions.ToString(CoMMonVariable.iglbCompCode) +
							                                         "' and " + suppcond + sAddCond + " Pdate >= " +
							                                         CoMMonVariable.sDateSpliter +
							                                         Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
							                                         CoMMonVariable.sDateSpliter +
							                                         " and Pdate <= " + CoMMonVariable.sDateSpliter +
							                                         Strings.Format(dtpTo, CoMMonVariable.dteFormat) +
							                                         CoMMonVariable.sDateSpliter + sperc + innerQry +
							                                         " AND PrhsTaxPerc = " + dt1.Rows[index]["PrhsTaxPerc"] +
							                                         " Group By PurcType");
						}
						else
						{
							dt = CoMMonVariable.SQLCONN.GetDataTable("select sum(PurchaseAmt)-  sum(PrhsTaxAmt) - sum(Surcharge) " +
							                                         "as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, " +
							                                         "sum(DiscAmt)as TotDiscamt, sum(Surcharge) " +
							                                         "as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " +
							                                         " COMPID = '" + Conversions.ToString(CoMMonVariable.iglbCompCode) +
							                                         "' and " + suppcond + sAddCond + " BILLDATE >= " +
							                                         CoMMonVariable.sDateSpliter +
							                                         Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
							                                         CoMMonVariable.sDateSpliter +
							                                         " and BILLDATE <= " + CoMMonVariable.sDateSpliter +
							                                         Strings.Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter +
							                                         sperc +
							                                         innerQry +
							                                         " AND PrhsTaxPerc = " + dt1.Rows[index]["PrhsTaxPerc"] +
							                                         " Group By PurcType");
						}
					}
					else if (CoMMonVariable.iPurRepGenOn == 0)
					{
						dt = CoMMonVariable.SQLCONN.GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) " +
						                                         "as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, " +
						                                         "sum(DiscAmt)as TotDiscamt, sum(Surcharge) " +
						                                         "as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " +
						                                         " COMPID = '" + Conversions.ToString(CoMMonVariable.iglbCompCode) +
						                                         "' and " + sAddCond +
						                                         " Pdate >= " + CoMMonVariable.sDateSpliter +
						                                         Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
						                                         CoMMonVariable.sDateSpliter +
						                                         " and Pdate <= " + CoMMonVariable.sDateSpliter +
						                                         Strings.Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sperc + innerQry +
						                                         " AND PrhsTaxPerc = " + dt1.Rows[index]["PrhsTaxPerc"] +
						                                         " Group By PurcType");
					}
					else
					{
						dt = CoMMonVariable.SQLCONN.GetDataTable("select sum(PurchaseAmt)- sum(PrhsTaxAmt) - sum(Surcharge) " +
						                                         "as TotPurAmt, (sum(PrhsTaxAmt)+ sum(FQtyTaxAmt)) as TotPTaxamt, " +
						                                         "sum(DiscAmt)as TotDiscamt, sum(Surcharge) " +
						                                         "as TotSurchargeAmt,PurcType from qryVATPurchaseDtl WHERE " +
						                                         " COMPID = '" + Conversions.ToString(CoMMonVariable.iglbCompCode) +
						                                         "' and " + sAddCond + " BILLDATE >= " +
						                                         CoMMonVariable.sDateSpliter +
						                                         Strings.Format(dtpFrom, CoMMonVariable.dteFormat) +
						                                         CoMMonVariable.sDateSpliter +
						                                         " and BILLDATE <= " + CoMMonVariable.sDateSpliter +
						                                         Strings.Format(dtpTo, CoMMonVariable.dteFormat) + CoMMonVariable.sDateSpliter + sperc + innerQry +
						                                         " AND PrhsTaxPerc = " + dt1.Rows[index]["PrhsTaxPerc"] +
						                                         " Group By PurcType");
					}

					// Each PurcType row adds to the overall totals; CST and URD rows also add to
					// their own totals, so those amounts are counted in both.
					for (i = 0; i < dt.Rows.Count; i++)
					{
						// Putting "0" in front lets Val read a null sum as 0; for example a sum of
						// 250.75 becomes "0250.75", which gives 250.75.
						totPurchaseAmt += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotPurAmt"]));
						totPTaxAmt += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotPTaxAmt"]));
						totDisc += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotDiscAmt"]));
						totSurcharge += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotSurchargeAmt"]));
						// The labels compared here are the upper-case strings that the view's CASE
						// produces for mdm_loc_code 2 and 4.
						if (Strings.UCase(dt.Rows[i]["PurcType"].ToString()) == "CST PURCHASE")
						{
							totPurchaseAmtCST += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotPurAmt"]));
							totPTaxAmtCST += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotPTaxAmt"]));
						}
						if (Strings.UCase(dt.Rows[i]["PurcType"].ToString()) == "URD PURCHASE")
						{
							totPurchaseAmtURD += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotPurAmt"]));
							totPTaxAmtURD += Conversion.Val(Operators.ConcatenateObject("0", dt.Rows[i]["TotPTaxAmt"]));
						}
					}
					da[iRow, 1] = totPTaxAmt;
					da[iRow, 2] = totPurchaseAmt;
					da[iRow, 3] = totDisc;
					da[iRow, 4] = totSurcharge;
					da[iRow, 5] = totPurchaseAmtCST;
					da[iRow, 6] = totPTaxAmtCST;
					da[iRow, 7] = totPurchaseAmtURD;
					da[iRow, 8] = totPTaxAmtURD;
					// Only local and import tax counts toward the result. For example, tax 100,
					// surcharge 10, CST tax 20 and URD tax 5 add 85 to totTax.
					totTax = totTax + totPTaxAmt + totSurcharge - totPTaxAmtCST - totPTaxAmtURD;
					iRow++;
				}
				totalPurchaseTax = totTax;
				// Writes da rows 0 through rate count minus one into vat_values, with the rate in
				// vv_tax_perc, purchase amount in vv_transamt, tax in vv_taxamt and surcharge in
				// vv_Suramt. CST amounts go to vv_CSTAmt and vv_CSTTaxAmt, URD amounts to vv_WOAmt
				// and vv_WOTaxAmt, and the rows are tagged with suffix.
				for (index = 0; index < Information.UBound(da, 1); index++)
				{
					oResult = null;
					CoMMonVariable.SQLCONN.ExecuteQry("insert into vat_values(vv_tax_perc, vv_transamt, vv_taxamt, " +
					                                  "vv_tag, vv_Discamt, vv_CSTAmt, vv_CSTTaxAmt, vv_WOAmt, vv_WOTaxAmt,vv_Suramt) values (" + Conversions.ToString(da[index, 0]) + "," +
					                                  Conversions.ToString(da[index, 2]) + "," +
					                                  Conversions.ToString(da[index, 1]) + ",'" + suffix + "', " +
					                                  Conversions.ToString(da[index, 3]) + "," + Conversions.ToString(da[index, 5]) + "," +
					                                  Conversions.ToString(da[index, 6]) + "," + Conversions.ToString(da[index, 7]) + "," +
					                                  Conversions.ToString(da[index, 8]) + "," + Conversions.ToString(da[index, 4]) + ")", true, ref oResult, 30);
				}
			}
			catch (Exception exc) {
				// Logged and swallowed, so an error during the inserts still returns the total
				// computed before them, while an earlier error returns 0.
				ErrorHandler.WriteErrorLog(exc.Message, true, "Functions", "GetTotalPurchaseTax", false);
			}
			return totalPurchaseTax;
		}
	
        /// <summary>
        /// Returns the named column of the first DT_vat_value row that matches CONDITION, formatted
        /// with two decimals; for example, 12.5 comes back as "12.50". Returns null when no row
        /// matches or an error is logged.
        /// </summary>
        public object GETVAT_VALUES(string CONDITION, string Colname)
        {
            object value = null;
            try
            {
                // The matches are kept in the shared TMPROW, overwriting whatever the previous
                // lookup left there.
                CoMMonVariable.TMPROW = CoMMonVariable.DT_vat_value.Select(CONDITION);
                if (CoMMonVariable.TMPROW.GetLength(0) != 0)
                {
                    // Only the first match is used, so a filter that matches several rows takes
                    // whichever comes first from Select.
                    value = Strings.Format(CoMMonVariable.TMPROW[0][Colname], "0.00");
                }
                return value;
            }
            catch (Exception exception)
            {
                ErrorHandler.WriteErrorLog(exception.Message, true, "Functions", "GETVAT_VALUES", false);
            }
            return value;
        }

        /// <summary>
        /// Adds the named column over every DT_vat_value row matching CONDITION and returns the
        /// total rounded to two decimals. The result is 0 when nothing matches, and also 0 when an
        /// error occurs before the rounding step.
        /// </summary>
        public double GET_Sum_VAT_VALUES(string CONDITION, string Colname)
        {
            double sum = 0;
            double n = 0;
            try
            {
                CoMMonVariable.TMPROW = CoMMonVariable.DT_vat_value.Select(CONDITION);
                if (CoMMonVariable.TMPROW.GetLength(0) != 0)
                {
                    for (int num = 0; num <= CoMMonVariable.TMPROW.GetUpperBound(0); num++)
                    {
                        // AddObject adds late-bound, so the column can hold any numeric or
                        // numeric-string value that the VB runtime can convert.
                        n = Conversions.ToDouble(Operators.AddObject(n, CoMMonVariable.TMPROW[num][Colname]));
                    }
                }
                // Rounds by formatting and parsing back; for example, 10.004 plus 5.333 gives
                // 15.337, which becomes "15.34" and then 15.34.
                sum = Conversions.ToDouble(Strings.Format(n, "0.00"));
                return sum;
            }
            catch (Exception exception)
            {
                ErrorHandler.WriteErrorLog(exception.Message, true, "Functions", "GET_Sum_VAT_VALUES", false);
            }
            return sum;
        }
	}
}
