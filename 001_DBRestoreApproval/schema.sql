-- 001_DBRestoreApproval: the tables, views and procedures the restore approval touches, in their
-- plainest form. POS catalog RPOS7 (any product: the program's DB argument names it), TRAC
-- catalog TRUEBOOKS, audit catalog RPOS7AUD, and NetTrade. Each catalog keeps the timestamp
-- bookmarks that setPOSMaxTimestamp and Repair_timestamp_bookmarks maintain.
USE RPOS7
GO
CREATE TABLE chain_master (cm_hq_id int, CM_LEDGER_CODE int, cm_type varchar(10), cm_tag varchar(1));
CREATE TABLE acmas (hq_id int, CODE int, Tran_Year varchar(10), mgcode int, compid varchar(1));
CREATE TABLE med_shop_mast (msm_shop_code varchar(20), msm_rad_lic_no varchar(50), msm_default int, MSM_RCVER int);
CREATE TABLE COMPANYMAST (CMPCODE varchar(10));
CREATE TABLE solbenia_product_config (GPC_CRNT_VERID int);
CREATE TABLE MED_DB_RESTORE_HISTORY (PRAH_PK int, RETAIL_OUTLET_ID int, PRAH_DATE datetime, PRAH_STATUS varchar(30), CSDS_TIMESTAMP bigint);
CREATE TABLE MED_DB_RESTORE_HISTORY_DTL (MDRHD_PK int, MDRHD_Product varchar(20), MDRHD_TRANTYPE varchar(50), MDRHD_POS_TRANDT varchar(30), MDRHD_POS_TNO varchar(30), MDRHD_POS_TPK int, MDRHD_csds_TRANDT varchar(30), MDRHD_csds_TNO varchar(30), MDRHD_csds_TPK int);
CREATE TABLE MED_TABLES_CSDS_MAX (MTCM_ID int IDENTITY(1,1), MTCM_RES_PK int, MTCM_PRODUCT_NAME varchar(20), MTCM_TABLE_NAME varchar(100), MTCM_COLUMN_NAME varchar(100), MTCM_CSDS_MAX bigint, MTCM_POS_MAX bigint);
CREATE TABLE MED_HQ_APR_TBL (MHAT_TABLE_NAME varchar(100), MHAT_BASE_PROD varchar(20));
CREATE TABLE MED_REQUEST_PROCESS (MRP_REQUEST_ID int);
CREATE TABLE MED_SEQ_MAST (MSQ_ID int IDENTITY(1,1), MSQ_TRAN_TYPE varchar(50), MSQ_LAST_NO int, MSQ_LAST_DATE datetime);
CREATE VIEW REINS_VU_LAST_TRANSACTIONS AS SELECT MSQ_TRAN_TYPE AS TRANSTYPE, MSQ_LAST_NO AS TRANSNO, MSQ_LAST_DATE AS TRANDATE, MSQ_ID AS TRANPK FROM MED_SEQ_MAST;
CREATE TABLE DB_TIMESTAMP_BOOKMARK (DTB_MAX_TIMESTAMP bigint, DTB_LAST_BOOKMARK bigint);
INSERT INTO DB_TIMESTAMP_BOOKMARK SELECT 0, 0 WHERE NOT EXISTS (SELECT * FROM DB_TIMESTAMP_BOOKMARK)
GO
CREATE PROCEDURE setPOSMaxTimestamp AS UPDATE DB_TIMESTAMP_BOOKMARK SET DTB_MAX_TIMESTAMP = MIN_ACTIVE_ROWVERSION() - 1
GO
CREATE PROCEDURE Repair_timestamp_bookmarks @Last_bookmark bigint AS UPDATE DB_TIMESTAMP_BOOKMARK SET DTB_LAST_BOOKMARK = @Last_bookmark
GO
USE TRUEBOOKS
GO
CREATE TABLE SEQNO (SQ_ID int IDENTITY(1,1), TRANSTYPE varchar(50), TRANSNO int, TRANDATE datetime);
CREATE VIEW REINS_VU_LAST_TRANSACTIONS AS SELECT TRANSTYPE, TRANSNO, TRANDATE FROM SEQNO;
CREATE TABLE DB_TIMESTAMP_BOOKMARK (DTB_MAX_TIMESTAMP bigint, DTB_LAST_BOOKMARK bigint);
INSERT INTO DB_TIMESTAMP_BOOKMARK SELECT 0, 0 WHERE NOT EXISTS (SELECT * FROM DB_TIMESTAMP_BOOKMARK)
GO
CREATE PROCEDURE setPOSMaxTimestamp AS UPDATE DB_TIMESTAMP_BOOKMARK SET DTB_MAX_TIMESTAMP = MIN_ACTIVE_ROWVERSION() - 1
GO
CREATE PROCEDURE Repair_timestamp_bookmarks @Last_bookmark bigint AS UPDATE DB_TIMESTAMP_BOOKMARK SET DTB_LAST_BOOKMARK = @Last_bookmark
GO
USE RPOS7AUD
GO
CREATE TABLE DB_TIMESTAMP_BOOKMARK (DTB_MAX_TIMESTAMP bigint, DTB_LAST_BOOKMARK bigint);
INSERT INTO DB_TIMESTAMP_BOOKMARK SELECT 0, 0 WHERE NOT EXISTS (SELECT * FROM DB_TIMESTAMP_BOOKMARK)
GO
CREATE PROCEDURE setPOSMaxTimestamp AS UPDATE DB_TIMESTAMP_BOOKMARK SET DTB_MAX_TIMESTAMP = MIN_ACTIVE_ROWVERSION() - 1
GO
CREATE PROCEDURE Repair_timestamp_bookmarks @Last_bookmark bigint AS UPDATE DB_TIMESTAMP_BOOKMARK SET DTB_LAST_BOOKMARK = @Last_bookmark
GO
USE NetTrade
GO
CREATE TABLE comm_party_detail (cpd_Contact_id int, ctm_type_id int, cpd_ip_addr varchar(100), cpd_port int, cpd_context_path varchar(100), cpd_ph_number varchar(30), cpd_is_static int, cpgm_process_group_id int);
CREATE TABLE comm_Branch_master (cbm_contact_id int, cbm_branch_type varchar(1));
CREATE TABLE med_shop_mast (msm_rad_lic_no varchar(50));
CREATE TABLE transconfig (url varchar(200), transfer_type varchar(1), is_static int);
CREATE TABLE COMM_OUTBOUND_TRANS (COT_ID int IDENTITY(1,1), COT_CONTACT_ID varchar(20), COT_COMPANY_CODE varchar(20), CTM_TRANS_ID int, CTM_GROUP_SEND int, CPGM_PROCESS_GROUP_ID int, COT_OPERATION varchar(1), COT_DIRNAME varchar(500), COT_FILENAME varchar(500), COT_SUBMITTIME datetime, COT_STATUS varchar(1), CTM_TRANS_TYPE varchar(20), COT_OUTBOUND_GEN_ID varchar(20));
CREATE TABLE NT_CONFIG (NC_TRAN_TYPE varchar(30), NC_TRAN_SLNO int);
CREATE TABLE ftp_settings (ptype varchar(1), company_Code varchar(10));
GO
