-- ApplicationXtender source schema for the SQL Server stand-in (see README.md):
-- sqlite3 <Server folder>/<Database Name>.xtender.db < stubs/xtender.sql
-- The file is attached under the schema name "xtender". One document table (ae_dt1) and one page
-- table (ae_dl1) with the columns the conversions read; ae_apps names them for each application.
CREATE TABLE ae_apps (appid INTEGER PRIMARY KEY, appname TEXT, dtname TEXT, dlname TEXT);
CREATE TABLE ae_paths (pathid INTEGER PRIMARY KEY, path TEXT);
CREATE TABLE ae_dt1 (docid INTEGER PRIMARY KEY, field1 TEXT, field2 TEXT, field3 TEXT, field4 TEXT, field5 TEXT, field6 TEXT, field7 TEXT, field8 TEXT, field9 TEXT, numobjects INTEGER);
CREATE TABLE ae_dl1 (docid INTEGER, pagenum INTEGER, objectid INTEGER, annoteid INTEGER);
