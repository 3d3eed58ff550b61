-- Code tables, units, staff and menu entries. Years are ROC years: the current one and the next.
INSERT INTO codDepartName (dptCode, dptName, dptStartDate, dptStopDate, dptLockDate) VALUES
 ('01', N'秘書室', '2000/01/01', NULL, '2000/01/01'),
 ('02', N'會計室', '2000/01/01', NULL, '2000/01/01'),
 ('03', N'工務局', '2000/01/01', NULL, '2000/01/01'),
 ('04', N'社會局', '2000/01/01', NULL, '2000/01/01'),
 ('09', N'舊工程處', '1990/01/01', '2005/12/31', NULL)
GO
INSERT INTO codTeam (teaCode, teaName) VALUES ('T1', N'第一股'), ('T2', N'第二股'), ('T3', N'會計股')
GO
INSERT INTO sysUser (usrSysNo, usrNo, usrName, dptCode, usrRankNo, teaCode, usrLevel) VALUES
 (1, 'A001', N'王小明', '03', 'R7', 'T1', '9'),
 (2, 'A002', N'陳大同', '03', 'R7', 'T2', '9'),
 (3, 'A010', N'李主任', '03', 'R9', 'T1', '5'),
 (4, 'C001', N'林秘書', '01', 'R8', 'T1', '3'),
 (5, 'B001', N'張會計', '02', 'R8', 'T3', '2')
GO
INSERT INTO basPayName (payKind, payCode, payName, dptCode, payTel1, payTel2) VALUES
 ('1', 'A001', N'王小明', '03', '2301', NULL),
 ('1', 'A002', N'陳大同', '03', NULL, '0912000222'),
 ('1', 'A010', N'李主任', '03', '2310', NULL),
 ('1', 'C001', N'林秘書', '01', '2101', NULL),
 ('1', 'B001', N'張會計', '02', '2201', NULL),
 ('2', '12345678', N'大成文具行', NULL, '02-23456789', NULL),
 ('2', '87654321', N'永安營造', NULL, '02-87654321', NULL)
GO
INSERT INTO codAccKind (ackCode, ackName) VALUES ('1', N'經常門'), ('2', N'資本門')
GO
INSERT INTO codBgtSource (bgsYear, bgsCode, bgsName)
 SELECT Y.y, S.c, S.n FROM (VALUES (YEAR(GETDATE()) - 1911), (YEAR(GETDATE()) - 1910)) Y(y),
  (VALUES ('1', N'公務預算'), ('2', N'特別預算')) S(c, n)
GO
INSERT INTO codBizName (bizYear, bizCode, bizName)
 SELECT Y.y, S.c, S.n FROM (VALUES (YEAR(GETDATE()) - 1911), (YEAR(GETDATE()) - 1910)) Y(y),
  (VALUES ('01', N'一般行政'), ('02', N'工程管理')) S(c, n)
GO
INSERT INTO codPlan (plnYear, plnCode, plnName, ackCode, bgsCode, bizCode)
 SELECT Y.y, S.c, S.n, S.a, S.b, S.z FROM (VALUES (YEAR(GETDATE()) - 1911), (YEAR(GETDATE()) - 1910)) Y(y),
  (VALUES ('P01', N'一般行政', '1', '1', '01'), ('P02', N'道路養護', '2', '1', '02')) S(c, n, a, b, z)
GO
INSERT INTO codOutlay (codCodeVer, oulOutlayCode, oulOutlayName, oulBeginYear, oulEndYear) VALUES
 (1, '2003', N'水電費', 90, 199), (1, '2051', N'物品', 90, 199), (1, '2054', N'一般事務費', 90, 199),
 (1, '3030', N'機械及設備', 90, 199), (0, '2050', N'舊物品', 60, 89)
GO
INSERT INTO bgtBudget (bgtYear, bgtDepCode, plnCode, codCodeVer, oulOutlayCode, bgtMonth, bgtMoney)
 SELECT YEAR(GETDATE()) - 1911, L.d, L.p, 1, L.o, M.m, L.v FROM
  (VALUES ('03', 'P01', '2051', 100000), ('03', 'P01', '2054', 50000), ('03', 'P02', '3030', 300000),
          ('04', 'P01', '2003', 10000)) L(d, p, o, v),
  (VALUES (1), (2), (3), (4), (5), (6), (7), (8), (9), (10), (11), (12)) M(m)
GO
-- The case page's code tables, its menu entries (clerk, mod=5 unit supervisor, mod=3 secretary, mod=2 accounting),
-- its attachment kind (found by the menu alias) and two transfer records another subsystem has handed over.
INSERT INTO codBaseItems (baiKindCode, baiCode, baiName) VALUES ('01', '01', N'總務科'), ('01', '02', N'資訊科'), ('01', '03', N'工程科')
GO
INSERT INTO codVisaKind (vskCode, vskName) VALUES ('1', N'一般簽證'), ('2', N'預付簽證')
GO
INSERT INTO codProdMethod (pcmCode, pcmName) VALUES ('1', N'公開招標'), ('2', N'限制性招標'), ('3', N'小額採購')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode) VALUES
 (1, N'簽案申請', N'簽案', 'FrmCaseApply.aspx', 'mod=1&AcmKidNum=Case&HisListFlag=0&AllowAdd=1&LoadSortDepFlag=0&NextYearFlag=0&CateGrpFlag=0&EnableWorkUserName=0&EnableMarkDate=1'),
 (2, N'簽案單位主管審核', N'簽案', 'FrmCaseApply.aspx', 'mod=5&AcmKidNum=Case&AllowAdd=1&LoadSortDepFlag=1&EnableMarkDate=1'),
 (3, N'簽案秘書室確認', N'簽案', 'FrmCaseApply.aspx', 'mod=3&AcmKidNum=Case&AllowAdd=0&ShowNotUnitPass=0'),
 (4, N'簽案會計室審核', N'簽案', 'FrmCaseApply.aspx', 'mod=2&AcmKidNum=Case&AllowAdd=1&ShowNotUnitPass=0&CateGrpFlag=0&AutoPassByModify=0&AtkCodeForTmpPay=A1')
GO
INSERT INTO attKind (atkCode, atkName, atkMenuName) VALUES ('A1', N'支出憑證', N'簽案')
GO
INSERT INTO attItem (atkCode, atiNo, atiName) VALUES ('A1', 1, N'發票'), ('A1', 2, N'收據'), ('A1', 3, N'估價單')
GO
INSERT INTO actMainTrl (acmYear, acmTrlNo, acmTrlMemo, acmTrlMoney, acmNo)
 SELECT YEAR(GETDATE()) - 1911, T.n, T.m, T.v, NULL FROM (VALUES (1, N'出差旅費轉入', 3600), (2, N'加班費轉入', 5200)) T(n, m, v)
GO
-- The payment page (FrmCaseOther): case kinds, its menu entries (one per kind for clerks; kind Other also for the
-- unit supervisor mod=5, the secretary mod=3, the accounting office mod=2, and for one's own cases only), its
-- attachment kind, the users' budget units, a budget line its tests use, and duty pay and short travel records to hand over.
INSERT INTO actKind (kidNum, kidName) VALUES ('Case', N'簽案'), ('Other', N'其他報支'), ('Extra', N'值班費'), ('Trl1', N'國內差旅'),
 ('Trl2', N'國外差旅'), ('STrl', N'短差費'), ('ProdEx', N'採購報支')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode) VALUES
 (10, N'其他報支', N'報支', 'FrmCaseOther.aspx', 'mod=1&AcmKidNum=Other&AllowAdd=1&LoadSortDepFlag=0&EnableMarkDate=1&EnableWorkUserName=1&chkPower=1&ShowPassFlag=1'),
 (11, N'其他報支單位主管審核', N'報支', 'FrmCaseOther.aspx', 'mod=5&AcmKidNum=Other&AllowAdd=1&LoadSortDepFlag=1&EnableMarkDate=1'),
 (12, N'其他報支秘書室確認', N'報支', 'FrmCaseOther.aspx', 'mod=3&AcmKidNum=Other&AllowAdd=0&ShowNotUnitPass=0'),
 (13, N'其他報支會計室審核', N'報支', 'FrmCaseOther.aspx', 'mod=2&AcmKidNum=Other&AllowAdd=1&ShowNotUnitPass=0&EnableMarkDate=1&ShowPassFlag=1'),
 (14, N'值班費報支', N'報支', 'FrmCaseOther.aspx', 'mod=1&AcmKidNum=Extra&AllowAdd=1&EnableMarkDate=1'),
 (15, N'國內差旅報支', N'報支', 'FrmCaseOther.aspx', 'mod=1&AcmKidNum=Trl1&AllowAdd=1&EnableMarkDate=1'),
 (16, N'國外差旅報支', N'報支', 'FrmCaseOther.aspx', 'mod=1&AcmKidNum=Trl2&AllowAdd=1&EnableMarkDate=1'),
 (17, N'短差費報支', N'報支', 'FrmCaseOther.aspx', 'mod=1&AcmKidNum=STrl&AllowAdd=1&EnableMarkDate=1'),
 (18, N'採購報支', N'報支', 'FrmCaseOther.aspx', 'mod=1&AcmKidNum=ProdEx&AllowAdd=1&EnableMarkDate=1'),
 (19, N'其他報支(本人)', N'報支', 'FrmCaseOther.aspx', 'mod=1&AcmKidNum=Other&AllowAdd=1&HisListFlag=9&EnableMarkDate=1')
GO
INSERT INTO attKind (atkCode, atkName, atkMenuName) VALUES ('A2', N'報支憑證', N'報支')
GO
INSERT INTO attItem (atkCode, atiNo, atiName) VALUES ('A2', 1, N'發票'), ('A2', 2, N'收據'), ('A2', 3, N'領據')
GO
INSERT INTO sysUserDepPower (usrSysNo, usePowerNo, dptCode) VALUES (1, 1, '03'), (2, 1, '03'), (3, 1, '03'), (4, 1, '01'),
 (5, 1, '01'), (5, 1, '02'), (5, 1, '03'), (5, 1, '04')
GO
INSERT INTO bgtBudget (bgtYear, bgtDepCode, plnCode, codCodeVer, oulOutlayCode, bgtMonth, bgtMoney)
 SELECT YEAR(GETDATE()) - 1911, '03', 'P02', 1, '2054', M.m, 3000 FROM (VALUES (1), (2), (3), (4), (5), (6), (7), (8), (9), (10), (11), (12)) M(m)
GO
INSERT INTO actPayExtra (acmYear, acpExtNo, acpExtMemo, acpExtMoney)
 SELECT YEAR(GETDATE()) - 1911, E.n, E.m, E.v FROM (VALUES ('E001', N'一月值班費', 3000), ('E002', N'二月值班費', 2200)) E(n, m, v)
GO
INSERT INTO actPayDtlExtra (acmYear, acpExtNo, apdNo, apdName, apdMoney)
 SELECT YEAR(GETDATE()) - 1911, D.n, D.i, D.m, D.v FROM (VALUES ('E001', 1, N'王小明', 1800), ('E001', 2, N'陳大同', 1200), ('E002', 1, N'王小明', 2200)) D(n, i, m, v)
GO
INSERT INTO actPayExtraTrl (acmYear, acpExtNo, acpExtMemo, acpExtMoney)
 SELECT YEAR(GETDATE()) - 1911, 'S001', N'市區短差', 800
GO
INSERT INTO actPayDtlExtraTrl (acmYear, acpExtNo, apdNo, apdName, apdMoney)
 SELECT YEAR(GETDATE()) - 1911, 'S001', 1, N'李主任', 800
GO
INSERT INTO actPayDtlTrl (acmYear, acpExtNo, apdNo, apdName, apdMoney)
 SELECT YEAR(GETDATE()) - 1911, D.n, D.i, D.m, D.v FROM (VALUES ('T001', 1, N'王小明', 300), ('T001', 2, N'陳大同', 200)) D(n, i, m, v)
GO
-- The other (代支) payment page (FrmCysalinOther): its kinds Travel and TOther (Extra, STrl and ProdEx are above), its menu
-- entries (one per kind for clerks; kind TOther also for the unit supervisor mod=5, the secretary mod=3 and the accounting
-- office mod=2) and its attachment kind.
INSERT INTO actKind (kidNum, kidName) VALUES ('Travel', N'差旅費'), ('TOther', N'其他代支')
GO
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode) VALUES
 (40, N'其他代支', N'代支', 'FrmCysalinOther.aspx', 'mod=1&AcmKidNum=TOther&AllowAdd=1&LoadSortDepFlag=0&EnableMarkDate=1&EnableWorkUserName=1&chkPower=1&ShowPassFlag=1'),
 (41, N'其他代支單位主管審核', N'代支', 'FrmCysalinOther.aspx', 'mod=5&AcmKidNum=TOther&AllowAdd=1&LoadSortDepFlag=1&EnableMarkDate=1'),
 (42, N'其他代支秘書室確認', N'代支', 'FrmCysalinOther.aspx', 'mod=3&AcmKidNum=TOther&AllowAdd=0&ShowNotUnitPass=0'),
 (43, N'其他代支會計室審核', N'代支', 'FrmCysalinOther.aspx', 'mod=2&AcmKidNum=TOther&AllowAdd=1&ShowNotUnitPass=0&EnableMarkDate=1&ShowPassFlag=1'),
 (44, N'值班費代支', N'代支', 'FrmCysalinOther.aspx', 'mod=1&AcmKidNum=Extra&AllowAdd=1&EnableMarkDate=1'),
 (45, N'差旅費代支', N'代支', 'FrmCysalinOther.aspx', 'mod=1&AcmKidNum=Travel&AllowAdd=1&EnableMarkDate=1'),
 (46, N'短差費代支', N'代支', 'FrmCysalinOther.aspx', 'mod=1&AcmKidNum=STrl&AllowAdd=1&EnableMarkDate=1'),
 (47, N'採購代支', N'代支', 'FrmCysalinOther.aspx', 'mod=1&AcmKidNum=ProdEx&AllowAdd=1&EnableMarkDate=1')
GO
INSERT INTO attKind (atkCode, atkName, atkMenuName) VALUES ('A3', N'代支憑證', N'代支')
GO
INSERT INTO attItem (atkCode, atiNo, atiName) VALUES ('A3', 1, N'發票'), ('A3', 2, N'收據'), ('A3', 3, N'代支清單')
GO
-- The re-sign page's menu entries (applicant, mod=5 unit accountant, mod=3 supervisor, mod=2 accounting office), over the
-- cases of every kind; with the procurement sub-forms (kind Prod) and the case pages' attachment kind (alias 簽案).
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode) VALUES
 (30, N'再簽申請', N'簽案', 'FrmCaseSubApply.aspx', 'mod=1&AcmKidNum=Prod&HisListFlag=9&LoadSortDepFlag=0&EnableMarkDate=1'),
 (31, N'再簽單位會計審核', N'簽案', 'FrmCaseSubApply.aspx', 'mod=5&AcmKidNum=Prod&HisListFlag=0&LoadSortDepFlag=1'),
 (32, N'再簽主管審核', N'簽案', 'FrmCaseSubApply.aspx', 'mod=3&AcmKidNum=Prod&HisListFlag=0'),
 (33, N'再簽會計室審核', N'簽案', 'FrmCaseSubApply.aspx', 'mod=2&AcmKidNum=Prod&HisListFlag=0&ShowNotUnitPass=0')
GO
-- The bid award page's menu entries (FrmCaseBid) over the case page's cases: clerks (with the funding units' power
-- check) and the accounting office (mod=2), which closes awards.
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuAlias, mnuUrl, mnuMode) VALUES
 (60, N'決標登錄', N'決標', 'FrmCaseBid.aspx', 'mod=1&AcmKidNum=Case&LoadSortDepFlag=0&chkPower=1'),
 (61, N'決標會計室結案', N'決標', 'FrmCaseBid.aspx', 'mod=2&AcmKidNum=Case')
GO
