-- 004_VATGenerator: VAT areas and groups, the HQ download log, the VAT forms and registers, and
-- the purchases GetTotalPurchaseTax reads: in the product's catalog the view qryVATPurchaseDtl
-- over the purchase table; for product code 5 (catalog medishop5) the receipt tables the
-- program rebuilds that view from.
USE medishopdb
GO
CREATE TABLE vat_area (va_code int, va_name varchar(100));
CREATE TABLE vat_group (vg_code int, vg_name varchar(100));
CREATE TABLE HQ_VAT_Download_Dtl (HVDD_ID int IDENTITY(1,1), HVDD_FROM_DT datetime, HVDD_TO_DT datetime, HVDD_GROUP_ID int, HVDD_VATAREA_ID int, HVDD_PROCESS_DT datetime, HVDD_DOWNLOAD_STATUS varchar(30), HVDD_REQ_ID int, HVDD_AUTH_TOKEN varchar(200), HVDD_File_Path varchar(500));
CREATE TABLE vat_forms (VF_AUTOID int IDENTITY(1,1), VF_FORM_NAME varchar(100));
CREATE TABLE vat_register (taxperc varchar(20));
CREATE TABLE vat_values (vv_tax_perc float, vv_transamt float, vv_taxamt float, vv_tag varchar(10), vv_Discamt float, vv_CSTAmt float, vv_CSTTaxAmt float, vv_WOAmt float, vv_WOTaxAmt float, vv_Suramt float);
CREATE TABLE QryTaxRates (taxpercentage varchar(20));
CREATE TABLE VAT_PURCHASE_DTL (Pdate datetime, BILLDATE datetime, PurchaseAmt float, PrhsTaxPerc float, PrhsTaxAmt float, Surcharge float, FQtyTaxAmt float, DiscAmt float, PurcType varchar(30), CompId varchar(10), PrhsTag varchar(10), TAXON varchar(10), Status varchar(1));
CREATE VIEW qryVATPurchaseDtl AS SELECT * FROM VAT_PURCHASE_DTL;
GO
USE medishop5
GO
CREATE TABLE vat_values (vv_tax_perc float, vv_transamt float, vv_taxamt float, vv_tag varchar(10), vv_Discamt float, vv_CSTAmt float, vv_CSTTaxAmt float, vv_WOAmt float, vv_WOTaxAmt float, vv_Suramt float);
CREATE TABLE MED_MRC_HDR (MMH_NO int, MMH_MRC_DT datetime, MMH_PAID_FLAG varchar(1), MMH_DIST_BILL_DT datetime, MMH_DIST_CODE int, MMh_mrc_type varchar(10), MMH_InvType int, RETAIL_OUTLET_ID int);
CREATE TABLE MED_MRC_DTL (MMD_NO int, MMD_MRC_SL_NO int, MMD_ITEM_CODE int, mmd_basic_amt float, mmd_amt_beforevat float, MMD_FQTY_TAX_AMT float, MMD_COMPID varchar(10), mmd_taxonmrp_tag varchar(1), MMd_pur_amount float, Retail_Outlet_Id int);
CREATE TABLE med_item_hdr (MIH_ITEM_CODE int, MIH_mITEM_TYPE varchar(10), Retail_Outlet_Id int);
CREATE TABLE MED_DISTRIBUTOR_MAST (MDM_DIST_CODE int, mdm_loc_code int, Retail_Outlet_Id int);
CREATE TABLE med_mrc_ded_dtl (MMdd_mrc_no int, MMdd_mrc_sl_no int, MMdd_item_code int, MMdd_desc varchar(50), MMdd_valuecalculate float, MMdd_valueenter float, MMdd_addsub varchar(1), MMdd_partofrate bit, MMdd_landingcost int, Retail_Outlet_Id int);
GO
