-- 006_WhatNew: the announcements of the "Whats New" window, in the product's catalog.
USE medishopdb
GO
CREATE TABLE MED_WHATS_NEW (MWN_ID int IDENTITY(1,1), MWN_TYPE varchar(10), MWN_URL_PATH nvarchar(500), MWN_DESC nvarchar(200), MWN_DONT_SHOW bit NOT NULL DEFAULT 0)
GO
