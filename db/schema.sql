-- Tables of the case (簽案) pages, in SQL Server's dialect. The start loads this file, then seed.sql.

-- Units (單位), valid from dptStartDate to dptStopDate; dptLockDate closes the unit's books up to that date.
CREATE TABLE codDepartName (dptCode varchar(10) NOT NULL PRIMARY KEY, dptName nvarchar(50) NOT NULL,
  dptStartDate datetime NULL, dptStopDate datetime NULL, dptLockDate datetime NULL)
GO
CREATE TABLE codTeam (teaCode varchar(10) NOT NULL PRIMARY KEY, teaName nvarchar(50) NOT NULL)
GO
-- Users of the system: the sign-in puts one of them into the session.
CREATE TABLE sysUser (usrSysNo int NOT NULL PRIMARY KEY, usrNo varchar(10) NOT NULL, usrName nvarchar(20) NOT NULL,
  dptCode varchar(10) NOT NULL, usrRankNo varchar(10) NULL, teaCode varchar(10) NULL, usrLevel varchar(2) NOT NULL)
GO
-- Payees: payKind 1 = staff (payCode = staff no), 2 = firms.
CREATE TABLE basPayName (payKind char(1) NOT NULL, payCode varchar(10) NOT NULL, payName nvarchar(50) NOT NULL,
  dptCode varchar(10) NULL, payTel1 varchar(20) NULL, payTel2 varchar(20) NULL, PRIMARY KEY (payKind, payCode))
GO
-- Menu entries: mnuUrl is the page, mnuMode its "key=value&..." settings.
CREATE TABLE sysMenu (PK_MnuNo int NOT NULL PRIMARY KEY, mnuName nvarchar(50) NOT NULL, mnuAlias nvarchar(50) NULL,
  mnuUrl varchar(100) NOT NULL, mnuMode varchar(200) NULL)
GO
-- Budget account kinds (預算科目種類), budget sources (預算來源), business units (業務單位).
CREATE TABLE codAccKind (ackCode varchar(10) NOT NULL PRIMARY KEY, ackName nvarchar(50) NOT NULL)
GO
CREATE TABLE codBgtSource (bgsYear int NOT NULL, bgsCode varchar(10) NOT NULL, bgsName nvarchar(50) NOT NULL, PRIMARY KEY (bgsYear, bgsCode))
GO
CREATE TABLE codBizName (bizYear int NOT NULL, bizCode varchar(10) NOT NULL, bizName nvarchar(50) NOT NULL, PRIMARY KEY (bizYear, bizCode))
GO
-- Plans (計畫) of a year, each under one account kind, budget source and business unit.
CREATE TABLE codPlan (plnYear int NOT NULL, plnCode varchar(20) NOT NULL, plnName nvarchar(100) NOT NULL,
  ackCode varchar(10) NULL, bgsCode varchar(10) NULL, bizCode varchar(10) NULL, PRIMARY KEY (plnYear, plnCode))
GO
-- Outlay codes (用途別) by code version; a version is in use from oulBeginYear to oulEndYear.
CREATE TABLE codOutlay (codCodeVer int NOT NULL, oulOutlayCode varchar(10) NOT NULL, oulOutlayName nvarchar(50) NOT NULL,
  oulBeginYear int NOT NULL, oulEndYear int NOT NULL, PRIMARY KEY (codCodeVer, oulOutlayCode))
GO
-- Budget lines: the money a unit has for a plan and outlay in a month.
CREATE TABLE bgtBudget (bgtYear int NOT NULL, bgtDepCode varchar(10) NOT NULL, plnCode varchar(20) NOT NULL,
  codCodeVer int NOT NULL, oulOutlayCode varchar(10) NOT NULL, bgtMonth int NOT NULL, bgtMoney money NOT NULL,
  PRIMARY KEY (bgtYear, bgtDepCode, plnCode, codCodeVer, oulOutlayCode, bgtMonth))
GO
