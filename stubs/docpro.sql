-- Document Pro destination database for the SQL Server stand-in (see README.md):
-- sqlite3 <Server folder>/<Database Name>.db < stubs/docpro.sql
-- Only the tables and columns DalsaRa reads and writes. Dates are TEXT, kept as the code writes them.
CREATE TABLE Options (OptionKey TEXT PRIMARY KEY, OptionValue TEXT);
CREATE TABLE Departments (DeptID INTEGER PRIMARY KEY, DeptName TEXT);
CREATE TABLE Instruments (InstrumentID INTEGER PRIMARY KEY, Name TEXT, Code TEXT, IsDocumentType INTEGER, Active INTEGER, CanRelease INTEGER);
CREATE TABLE Documents (DocID INTEGER PRIMARY KEY, DocNumber TEXT, DepartmentID INTEGER, Pages INTEGER, RecordDateTime TEXT, FileNumber TEXT, Notes TEXT, CreateDateTime TEXT);
CREATE TABLE DocInstruments (DocInstrumentID INTEGER PRIMARY KEY, DocID INTEGER, InstrumentID INTEGER, Book TEXT, Page TEXT, IsPrimary INTEGER);
CREATE TABLE DeptInstruments (DeptInstrumentID INTEGER PRIMARY KEY, DeptID INTEGER, InstrumentID INTEGER);
CREATE TABLE EventLog (EventID INTEGER PRIMARY KEY, Title TEXT, UserID INTEGER, EventDateTime TEXT, Details TEXT, ItemType INTEGER, ItemID INTEGER, Workstation TEXT);
CREATE TABLE Images (ImageID INTEGER PRIMARY KEY, DocID INTEGER, RelativePath TEXT, FileName TEXT, PageNumber INTEGER);
CREATE TABLE Cities (CityID INTEGER PRIMARY KEY, CityName TEXT);
CREATE TABLE Subdivisions (SubdivisionID INTEGER PRIMARY KEY, CityID INTEGER, SubdivisionName TEXT);
CREATE TABLE Legals (LegalID INTEGER PRIMARY KEY, DocID INTEGER, CityID INTEGER, SubdivisionID INTEGER, Block TEXT, Lot TEXT, Twp TEXT, Rge TEXT, Sec TEXT, Notes TEXT, Sort INTEGER);
CREATE TABLE Parties (PartyID INTEGER PRIMARY KEY, DocID INTEGER, PartyName TEXT, PartyType INTEGER, SortOrder INTEGER);
CREATE TABLE AssessorNumbers (AssessorNumberID INTEGER PRIMARY KEY, DocID INTEGER, AssessorNumber TEXT, FromReceipt INTEGER);
