-- Starting set of the SQL Server stand-in: the system database UFSystem, with the tables and
-- columns that the program reads. Plain SQLite SQL; the stand-in makes one year's database
-- (UFDATA.sql) for every account and year in UA_Period.
CREATE TABLE UA_Account (cAcc_Id nvarchar(3) COLLATE NOCASE, cAcc_Name nvarchar(40) COLLATE NOCASE, cAcc_Path nvarchar(255) COLLATE NOCASE, iSysId nvarchar(10) COLLATE NOCASE);
INSERT INTO UA_Account VALUES ('001', '演示账套', 'ZT001', '01'), ('002', '分公司账套', 'ZT002', '02');

CREATE TABLE UA_Period (cAcc_Id nvarchar(3) COLLATE NOCASE, iYear int, iId int, bIsDelete bit);
WITH RECURSIVE m(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM m WHERE i < 12)
INSERT INTO UA_Period SELECT a.cAcc_Id, y.iYear, m.i, 0 FROM UA_Account a, (SELECT 2025 AS iYear UNION ALL SELECT 2026) y, m;

CREATE TABLE UA_User (cUser_Id nvarchar(20) COLLATE NOCASE, cUser_Name nvarchar(40) COLLATE NOCASE, iAdmin int);
INSERT INTO UA_User VALUES ('admin', '系统管理员', 1), ('demo', '演示操作员', 0), ('wang', '王会计', 0);

CREATE TABLE UA_HoldAuth (cAcc_Id nvarchar(3) COLLATE NOCASE, cUser_Id nvarchar(20) COLLATE NOCASE, cAuth_Id nvarchar(50) COLLATE NOCASE);
INSERT INTO UA_HoldAuth VALUES ('001', 'demo', 'GL0101'), ('001', 'demo', 'IA0201'), ('001', 'demo', 'AS01'), ('002', 'wang', 'Admin');

CREATE TABLE UA_Account_sub (cAcc_Id nvarchar(3) COLLATE NOCASE, cSub_Id nvarchar(2) COLLATE NOCASE, iYear int);
INSERT INTO UA_Account_sub VALUES ('001', 'GL', 2025), ('001', 'IA', 2025), ('002', 'GL', 2025);

CREATE TABLE UA_Log (cAcc_Id nvarchar(3) COLLATE NOCASE, cSub_Id nvarchar(2) COLLATE NOCASE, cUser_Id nvarchar(20) COLLATE NOCASE, dLogin datetime);
INSERT INTO UA_Log VALUES ('001', 'GL', 'demo', '2026-01-05 09:00:00.000'), ('001', 'IA', 'demo', '2026-01-05 09:10:00.000');

CREATE TABLE UA_ModuleFacade (cModuleID nvarchar(2) COLLATE NOCASE, bPluginManage bit);
INSERT INTO UA_ModuleFacade VALUES ('GL', 0), ('IA', 1);
