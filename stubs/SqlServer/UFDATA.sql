-- Starting set of the SQL Server stand-in: one account's database for one year (UFDATA_<account>_<year>).
CREATE TABLE accinformation (cSysID nvarchar(2) COLLATE NOCASE, cName nvarchar(50) COLLATE NOCASE, cValue nvarchar(100) COLLATE NOCASE);
INSERT INTO accinformation VALUES ('AA', 'VersionFlag', '10.1');
