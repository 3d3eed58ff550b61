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
  (VALUES ('03', 'P01', '2051', 20000), ('03', 'P01', '2054', 50000), ('03', 'P02', '3030', 300000),
          ('04', 'P01', '2003', 10000)) L(d, p, o, v),
  (VALUES (1), (2), (3), (4), (5), (6), (7), (8), (9), (10), (11), (12)) M(m)
GO
