-- 003_EPTRegLib: print profiles, their fields and the regional captions saved for them.
-- Plain SQL for both a SQLite file and the SQL Server stand-in.
CREATE TABLE ppt_profile_mast (profileid int, profile_name varchar(100));
CREATE TABLE ppt_profile_field (profileid int, fieldautoid int, field_caption varchar(100));
CREATE TABLE ppt_unicode_caption (profileid int, fieldautoid int, unicode_col_name nvarchar(200), unicode_8format nvarchar(200), hexa_code varchar(1000), unicode_lang_name varchar(100));
