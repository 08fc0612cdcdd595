-- 002_innovitiIntegration: the payment requests and replies, in each catalog the product name picks.
USE RPOS7
GO
CREATE TABLE INNOVITI_INTG_DTL (INID_ID int IDENTITY(1,1), IN_TXN_MODE varchar(10), IN_TXN_TYPE varchar(10), IN_TXN_AMOUNT varchar(20), IN_TXN_ID varchar(50), IN_POS_REF_NO varchar(50), IN_XML_REQUEST nvarchar(max), IN_XML_RESPONSE nvarchar(max))
GO
USE medishopdb
GO
CREATE TABLE INNOVITI_INTG_DTL (INID_ID int IDENTITY(1,1), IN_TXN_MODE varchar(10), IN_TXN_TYPE varchar(10), IN_TXN_AMOUNT varchar(20), IN_TXN_ID varchar(50), IN_POS_REF_NO varchar(50), IN_XML_REQUEST nvarchar(max), IN_XML_RESPONSE nvarchar(max))
GO
USE Alrelin
GO
CREATE TABLE INNOVITI_INTG_DTL (INID_ID int IDENTITY(1,1), IN_TXN_MODE varchar(10), IN_TXN_TYPE varchar(10), IN_TXN_AMOUNT varchar(20), IN_TXN_ID varchar(50), IN_POS_REF_NO varchar(50), IN_XML_REQUEST nvarchar(max), IN_XML_RESPONSE nvarchar(max))
GO
