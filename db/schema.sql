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
-- Case kinds' code tables: base items (基本項目, value "kind:code"), visa kinds (簽證種類), procurement methods (採購方式).
CREATE TABLE codBaseItems (baiKindCode varchar(10) NOT NULL, baiCode varchar(10) NOT NULL, baiName nvarchar(50) NOT NULL, PRIMARY KEY (baiKindCode, baiCode))
GO
CREATE TABLE codVisaKind (vskCode varchar(10) NOT NULL PRIMARY KEY, vskName nvarchar(50) NOT NULL)
GO
CREATE TABLE codProdMethod (pcmCode varchar(10) NOT NULL PRIMARY KEY, pcmName nvarchar(50) NOT NULL)
GO
-- Cases (簽案): acmNo is the case's serial within the ROC year, acmWordNum its 動支編號. Flags are "1"/"0".
-- acmMonth is the accounting month of the mark date; acmBgtUnitNo is set only when the budget unit differs from acmWorkUnitNo.
CREATE TABLE actMain (acmYear int NOT NULL, acmNo int NOT NULL, acmKidNum varchar(10) NULL, acmMonth int NULL, acmAccountDate datetime NULL,
  acmWordNum varchar(20) NULL, acmWordNumSubNo int NULL, acmSourWordNum varchar(20) NULL, acmTopWordNum varchar(20) NULL, acmMarkDate datetime NULL,
  acmTeaCode varchar(10) NULL, acmLoginUnitNo varchar(10) NULL, acmLoginUserNo varchar(10) NULL, acmWorkUnitNo varchar(10) NULL,
  acmBgtUnitNo varchar(10) NULL, acmWorkUserNo nvarchar(20) NULL, acmEmpNo varchar(10) NULL, acmBgtKind varchar(2) NULL,
  acmMoney money NULL, acmMemo nvarchar(200) NULL, acmSubMemo nvarchar(200) NULL, acmPayName nvarchar(50) NULL,
  acmProdLevelKind varchar(1) NULL, acmProdVisaKind varchar(1) NULL, acmProdKind varchar(1) NULL,
  acmPassFlag varchar(1) NULL, acmPassDate datetime NULL, acmPassUser nvarchar(30) NULL, acmPassMemo nvarchar(200) NULL,
  acmUnitPassFlag varchar(1) NULL, acmUnitPassDate datetime NULL, acmUnitPassUser nvarchar(30) NULL,
  acmEtcPayment varchar(1) NULL, acmAutoPrePayFlag varchar(1) NULL, acmAutoBidFlag varchar(1) NULL, acmSelfProdFlag varchar(1) NULL,
  acmBaseItemsKindCode varchar(10) NULL, acmProdDepCode varchar(10) NULL, acmVisaKindCode varchar(10) NULL, acmProdMethodCode varchar(10) NULL,
  acpPayHour int NULL, acpReturnDate varchar(20) NULL, acpPrePayDate varchar(20) NULL,
  acmRequireDepCode varchar(10) NULL, acmRequireUserName nvarchar(30) NULL, acmRequireDate datetime NULL, acmCateGrpFlag varchar(1) NULL,
  acmCreateDate datetime NULL, acmCreateUser nvarchar(30) NULL, acmModifyDate datetime NULL, acmModifyUser nvarchar(30) NULL,
  PRIMARY KEY (acmYear, acmNo))
GO
-- Budget-visa lines (簽證) of a case: budget unit, plan, outlay (code version + code), memo, money; acmNoPrv the prior (補) case.
CREATE TABLE actVisa (acmYear int NOT NULL, acmNo int NOT NULL, acvNo int NOT NULL, acvBgtDepCode varchar(10) NULL, acvPlanCode varchar(20) NULL,
  codCodeVer int NULL, oulOutlayCode varchar(10) NULL, acvMemo nvarchar(200) NULL, acvMoney money NULL, acmNoPrv int NULL,
  PRIMARY KEY (acmYear, acmNo, acvNo))
GO
-- Ready flag of a case once the accounting office has approved it.
CREATE TABLE actMainStage (acmYear int NOT NULL, acmNo int NOT NULL, amsReadyFlag varchar(1) NULL, amsReadyDate datetime NULL,
  PRIMARY KEY (acmYear, acmNo))
GO
-- Procurement and quotation data of a case (acmNo1 = 0) or of its re-signs; acmProdAss* is the secretary's confirmation.
CREATE TABLE actMainProd (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmProdBgtMoney money NULL,
  acmQuotDate datetime NULL, acmQuotMoney money NULL, acmProdFac1 nvarchar(50) NULL, acmProdFac2 nvarchar(50) NULL,
  acmProdFac3 nvarchar(50) NULL, acmProdFac nvarchar(50) NULL, acmProdAssFlag varchar(1) NULL, acmProdAssDate datetime NULL,
  acmProdAssUser nvarchar(30) NULL, acmProdAssMemo nvarchar(200) NULL, PRIMARY KEY (acmYear, acmNo, acmNo1))
GO
-- Product lines (請購品項) of a case.
CREATE TABLE actMainProdDtl (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, apdNo int NOT NULL, apdName nvarchar(100) NULL,
  apdQty numeric(12,2) NULL, apdPrice money NULL, apdMoney money NULL, PRIMARY KEY (acmYear, acmNo, acmNo1, apdNo))
GO
-- Bid awards (決標) under a case (acmNo1 = 0) or a re-sign, numbered acmNo2; acmAutoBidFlag marks the one the case wrote itself.
CREATE TABLE actMain2 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL, acmWordNum varchar(20) NULL,
  acmMarkDate datetime NULL, acmMoney money NULL, acmMemo nvarchar(200) NULL, acmWorkUnitNo varchar(10) NULL, acmBgtUnitNo varchar(10) NULL,
  acmAutoBidFlag varchar(1) NULL, acmPassFlag varchar(1) NULL, acmPassDate datetime NULL, acmPassUser nvarchar(30) NULL,
  acmPassMemo nvarchar(200) NULL, acmUnitPassFlag varchar(1) NULL, acmUnitPassDate datetime NULL, acmUnitPassUser nvarchar(30) NULL,
  acmReadyFlag varchar(1) NULL, PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2))
GO
CREATE TABLE actVisa2 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL, acvNo int NOT NULL,
  acvBgtDepCode varchar(10) NULL, acvPlanCode varchar(20) NULL, codCodeVer int NULL, oulOutlayCode varchar(10) NULL,
  acvMemo nvarchar(200) NULL, acvMoney money NULL, acmNoPrv int NULL, PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo))
GO
-- Payments (報支) under a case, numbered by pay year and pay no; acpAutoFlag marks the temporary payment the case wrote itself.
CREATE TABLE actPay (acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acmNo1 int NULL,
  acpMoney money NULL, acpMemo nvarchar(200) NULL, acpAutoFlag varchar(1) NULL,
  acpUnitPassFlag varchar(1) NULL, acpUnitPassDate datetime NULL, acpUnitPassUser nvarchar(30) NULL,
  acpPassFlag varchar(1) NULL, acpPassDate datetime NULL, acpPassUser nvarchar(30) NULL, acpPassMemo nvarchar(200) NULL,
  acpReadyFlag varchar(1) NULL, PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo))
GO
CREATE TABLE actPayVisa (acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvNo int NOT NULL,
  acvBgtDepCode varchar(10) NULL, acvPlanCode varchar(20) NULL, codCodeVer int NULL, oulOutlayCode varchar(10) NULL,
  acvMemo nvarchar(200) NULL, acvMoney money NULL, acmNoPrv int NULL, PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acvNo))
GO
-- Transfer records another subsystem hands over (acmTrlNo); acmNo links the case made from one.
CREATE TABLE actMainTrl (acmYear int NOT NULL, acmTrlNo int NOT NULL, acmTrlMemo nvarchar(200) NULL, acmTrlMoney money NULL, acmNo int NULL,
  PRIMARY KEY (acmYear, acmTrlNo))
GO
-- Attachment kinds (附件組) by menu name, their items, and the items ticked for a case's payment.
CREATE TABLE attKind (atkCode varchar(10) NOT NULL PRIMARY KEY, atkName nvarchar(50) NOT NULL, atkMenuName nvarchar(50) NULL)
GO
CREATE TABLE attItem (atkCode varchar(10) NOT NULL, atiNo int NOT NULL, atiName nvarchar(50) NOT NULL, PRIMARY KEY (atkCode, atiNo))
GO
CREATE TABLE actPayGrpItem (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL,
  acpPayNo1 int NOT NULL, atkCode varchar(10) NOT NULL, atiNo int NOT NULL,
  PRIMARY KEY (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, atkCode, atiNo))
GO
-- Payment cases (FrmCaseOther): a case of a kind (actKind) with its own payment, pay no 1 of the case's year in actPay,
-- whose lines (actPayVisa) use the budget. acmFinal* mark the case finished once its payment is approved.
ALTER TABLE actMain ADD acmFinalFlag varchar(1) NULL
GO
ALTER TABLE actMain ADD acmFinalDate datetime NULL
GO
CREATE TABLE actKind (kidNum varchar(10) NOT NULL PRIMARY KEY, kidName nvarchar(50) NOT NULL)
GO
-- Payees of a payment, and its ready flag ("1" once the accounting office has approved it).
CREATE TABLE actPayName (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, apnNo int NOT NULL,
  payKind char(1) NULL, payCode varchar(10) NULL, payName nvarchar(50) NULL, apnMoney money NULL,
  PRIMARY KEY (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, apnNo))
GO
CREATE TABLE actPayStage (acmYear int NOT NULL, acmNo int NOT NULL, acpPayYear int NOT NULL, acpPayNo int NOT NULL, apsReadyFlag varchar(1) NULL,
  apsReadyDate datetime NULL, PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo))
GO
-- Records other subsystems hand over to be paid: duty pay (值班費, actPayExtra) and short travel (短差費, actPayExtraTrl) with
-- their amounts, their detail rows (actPayDtlExtra, actPayDtlExtraTrl) and travel rows (actPayDtlTrl); a detail row
-- carries the payment that pays it (acmNo .. acpPayNo, NULL while unpaid).
CREATE TABLE actPayExtra (acmYear int NOT NULL, acpExtNo varchar(20) NOT NULL, acpExtMemo nvarchar(100) NULL, acpExtMoney money NULL,
  PRIMARY KEY (acmYear, acpExtNo))
GO
CREATE TABLE actPayExtraTrl (acmYear int NOT NULL, acpExtNo varchar(20) NOT NULL, acpExtMemo nvarchar(100) NULL, acpExtMoney money NULL,
  PRIMARY KEY (acmYear, acpExtNo))
GO
CREATE TABLE actPayDtlExtra (acmYear int NOT NULL, acpExtNo varchar(20) NOT NULL, apdNo int NOT NULL, apdName nvarchar(50) NULL, apdMoney money NULL,
  acmNo int NULL, acmNo1 int NULL, acpPayYear int NULL, acpPayNo int NULL, PRIMARY KEY (acmYear, acpExtNo, apdNo))
GO
CREATE TABLE actPayDtlExtraTrl (acmYear int NOT NULL, acpExtNo varchar(20) NOT NULL, apdNo int NOT NULL, apdName nvarchar(50) NULL, apdMoney money NULL,
  acmNo int NULL, acmNo1 int NULL, acpPayYear int NULL, acpPayNo int NULL, PRIMARY KEY (acmYear, acpExtNo, apdNo))
GO
CREATE TABLE actPayDtlTrl (acmYear int NOT NULL, acpExtNo varchar(20) NOT NULL, apdNo int NOT NULL, apdName nvarchar(50) NULL, apdMoney money NULL,
  acmNo int NULL, acvNo int NULL, acmNo1 int NULL, acvNo1 int NULL, acpPayYear int NULL, acpPayNo int NULL, acvSubNo int NULL,
  PRIMARY KEY (acmYear, acpExtNo, apdNo))
GO
-- The old accounting system (SentVisaDataToAccSys=1): one disbursement order (撥款單) a month, and the approved payments'
-- lines sent under it; that system notes its voucher number (accVoucherNo) or that petty cash paid a line (accCashFlag "1").
CREATE TABLE accExch (accYear int NOT NULL, accExchNo int NOT NULL, accMonth int NOT NULL, accExchDate datetime NULL, PRIMARY KEY (accYear, accExchNo))
GO
CREATE TABLE accExchVisa (accYear int NOT NULL, accExchNo int NOT NULL, acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL,
  acpPayYear int NOT NULL, acpPayNo int NOT NULL, acvNo int NOT NULL, acvBgtDepCode varchar(10) NULL, acvPlanCode varchar(20) NULL,
  codCodeVer int NULL, oulOutlayCode varchar(10) NULL, acvMemo nvarchar(200) NULL, acvMoney money NULL, accVoucherNo varchar(20) NULL,
  accCashFlag varchar(1) NULL, PRIMARY KEY (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acvNo))
GO
-- The budget units (funding units) each user has power over, by power set (usePowerNo, 1 by default).
CREATE TABLE sysUserDepPower (usrSysNo int NOT NULL, usePowerNo int NOT NULL, dptCode varchar(10) NOT NULL, PRIMARY KEY (usrSysNo, usePowerNo, dptCode))
GO
-- Re-signs (再簽) of a case, numbered acmNo1 from 1 under (acmYear, acmNo); acmWordNum and acmBgtUnitNo are the case's.
-- The Doc/Separate/Allowance/EtcPayment/AutoBid/AutoPrePay flags are the re-sign's options, "1"/"0".
CREATE TABLE actMain1 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmWordNum varchar(20) NULL, acmMonth int NULL,
  acmMarkDate datetime NULL, acmWorkUnitNo varchar(10) NULL, acmBgtUnitNo varchar(10) NULL, acmWorkUserNo nvarchar(20) NULL,
  acmMoney money NULL, acmMemo nvarchar(200) NULL, acmDocFlag varchar(1) NULL, acmSeparateFlag varchar(1) NULL, acmAllowanceFlag varchar(1) NULL,
  acmEtcPayment varchar(1) NULL, acmAutoBidFlag varchar(1) NULL, acmAutoPrePayFlag varchar(1) NULL,
  acmPassFlag varchar(1) NULL, acmPassDate datetime NULL, acmPassUser nvarchar(30) NULL, acmPassMemo nvarchar(200) NULL,
  acmUnitPassFlag varchar(1) NULL, acmUnitPassDate datetime NULL, acmUnitPassUser nvarchar(30) NULL,
  acmCreateDate datetime NULL, acmCreateUser nvarchar(30) NULL, PRIMARY KEY (acmYear, acmNo, acmNo1))
GO
-- Budget-visa lines of a re-sign: acvNo is the case's line (actVisa) the money is added to, with its unit, plan and outlay;
-- acmNoPrv the case (acmNo) the re-sign hangs under.
CREATE TABLE actVisa1 (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acvNo int NOT NULL, acvBgtDepCode varchar(10) NULL,
  acvPlanCode varchar(20) NULL, codCodeVer int NULL, oulOutlayCode varchar(10) NULL, acvMemo nvarchar(200) NULL, acvMoney money NULL,
  acmNoPrv int NULL, PRIMARY KEY (acmYear, acmNo, acmNo1, acvNo))
GO
-- Ready flag of a re-sign once the accounting office has approved it.
CREATE TABLE actMain1Stage (acmYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, amsReadyFlag varchar(1) NULL, amsReadyDate datetime NULL,
  PRIMARY KEY (acmYear, acmNo, acmNo1))
GO
-- A payment's lines carry the re-sign they pay (0 = the case itself).
ALTER TABLE actPayVisa ADD acmNo1 int NOT NULL DEFAULT 0
GO
-- A bid award's line (FrmCaseBid) covers one line of its case (actVisa) or re-sign (actVisa1), acvNo: acvBgtMoney is the
-- approved money it covers (NULL: as much as it awards, as the automatic bid), acvMoney the awarded money.
ALTER TABLE actVisa2 ADD acvBgtMoney money NULL
GO
-- Budget given back: the leftover (approved less awarded) of each line of a closed bid award (acmNo, acmNo1, acmNo2, acvNo),
-- on the line's budget line in the case's (or re-sign's) accounting month. The budget check counts it as budget.
CREATE TABLE gbgtBudget (bgtYear int NOT NULL, acmNo int NOT NULL, acmNo1 int NOT NULL, acmNo2 int NOT NULL, acvNo int NOT NULL,
  bgtDepCode varchar(10) NULL, plnCode varchar(20) NULL, codCodeVer int NULL, oulOutlayCode varchar(10) NULL, bgtMonth int NOT NULL,
  gbgMoney money NOT NULL, PRIMARY KEY (bgtYear, acmNo, acmNo1, acmNo2, acvNo))
GO
