-- 005_bravibex: the RPOS6 message list, in the RPOS6 catalog.
USE medishopdb
GO
CREATE TABLE MED_MESSAGE_LIST (MML_ID int IDENTITY(1,1), MML_MESSAGE nvarchar(500))
GO
