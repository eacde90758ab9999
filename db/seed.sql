-- Seed data: the reference data the pages and tests need (code years 114 and 115, session year 115).
-- Dates are written 'yyyymmdd'. Years are ROC years (115 = 2026).

-- ===== departments, users =====
INSERT INTO codDepartName (dptCode, dptName, dptRankNo, dptTeamNo, dptStopDate) VALUES
  ('1000', N'會計室', '1', '1', NULL),
  ('2100', N'教務處', '2', '1', NULL),
  ('2200', N'學務處', '2', '1', NULL),
  ('3100', N'總務處', '2', '1', NULL),
  ('0500', N'研發處', '2', '1', NULL)
GO
INSERT INTO sysUser (usrNo, usrName, usrUnitNo, usrLevel) VALUES
  ('A001', N'王會計', '1000', '1'),
  ('U001', N'李教務', '2100', '2'),
  ('U002', N'陳學務', '2200', '2'),
  ('U003', N'張研發', '0500', '2')
GO
-- ===== menu: one row per page mode; page opened as mnuUrl?MenuID=PK_MnuNo =====
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES
  ('BGTADJ1', N'預算流用(元)', 'FrmBgtAdj.aspx', 'mod=1&UnitDollar=1'),
  ('BGTADJ2', N'預算流用審核(千元)', 'FrmBgtAdj.aspx', 'mod=2&UnitDollar=1000'),
  ('BUDGET0', N'經費總表', 'FrmBudget.aspx', 'mod=1&unitdollar=1&showtype=0&funtype=1&datatype=0'),
  ('BUDGET1', N'個人預算編列', 'FrmBudget.aspx', 'mod=1&unitdollar=1&showtype=1&funtype=1&datatype=1'),
  ('BUDGET2', N'經費暫列數', 'FrmBudget.aspx', 'mod=1&unitdollar=1&showtype=2&funtype=1&datatype=2'),
  ('BUDGET3', N'單位預算分配', 'FrmBudget.aspx', 'mod=1&unitdollar=1&showtype=3&funtype=0&datatype=3'),
  ('BUDGETM2', N'經費總表審核(會計室)', 'FrmBudget.aspx', 'mod=2&unitdollar=1&showtype=0&funtype=1&datatype=0'),
  ('CARRY0', N'保留及結轉', 'frmCarryFun.aspx', 'mod=1&FunFlag=0&CntTmpPayFlag=1'),
  ('CARRY1', N'保留資料存檔', 'frmCarryFun.aspx', 'mod=1&FunFlag=1&CntTmpPayFlag=1'),
  ('CARRY2', N'保留數結轉', 'frmCarryFun.aspx', 'mod=1&FunFlag=2&CntTmpPayFlag=1'),
  ('CARRYOVER', N'預算結轉下年度', 'FrmCarryOver.aspx', NULL)
GO
-- ===== budget sources (codes named by FrmBgtAdj.OverBudget), account kinds =====
INSERT INTO codBgtSource (bgtSourceCode, orgName) VALUES
  ('0', N'教育部'),
  ('3', N'國家科學及技術委員會'),
  ('4', N'經濟部'),
  ('7', N'其他政府機關'),
  ('10', N'自籌收入'),
  ('80', N'推廣教育收入'),
  ('90', N'捐贈收入')
GO
INSERT INTO codAccKind (accKind, accKindName) VALUES
  ('1', N'經常門'),
  ('2', N'資本門')
GO
-- ===== work items: 2 per department per code year =====
INSERT INTO codBizCode (codCodeVer, bizCode, bizName, dptCode) VALUES
  (114, 'B1001', N'會計業務', '1000'),
  (114, 'B1002', N'預算編審', '1000'),
  (114, 'B2101', N'教學業務', '2100'),
  (114, 'B2102', N'課務業務', '2100'),
  (114, 'B2201', N'學生輔導', '2200'),
  (114, 'B2202', N'生活教育', '2200'),
  (114, 'B3101', N'營繕工程', '3100'),
  (114, 'B3102', N'事務管理', '3100'),
  (115, 'B1001', N'會計業務', '1000'),
  (115, 'B1002', N'預算編審', '1000'),
  (115, 'B2101', N'教學業務', '2100'),
  (115, 'B2102', N'課務業務', '2100'),
  (115, 'B2201', N'學生輔導', '2200'),
  (115, 'B2202', N'生活教育', '2200'),
  (115, 'B3101', N'營繕工程', '3100'),
  (115, 'B3102', N'事務管理', '3100')
GO
-- ===== plan codes (level 1 '51','52'; level 2 under each), none stopped, created the year before =====
INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnCreateDate, plnStopFlag, plnStopDate, plnCategory) VALUES
  (114, '51', N'教學研究及訓輔成本', 1, '20240101', 'N', NULL, '1'),
  (114, '5101', N'教學研究', 2, '20240101', 'N', NULL, '1'),
  (114, '5102', N'學生訓輔', 2, '20240101', 'N', NULL, '1'),
  (114, '5103', N'推廣教育', 2, '20240101', 'N', NULL, '1'),
  (114, '52', N'管理及總務費用', 1, '20240101', 'N', NULL, '2'),
  (114, '5201', N'行政管理', 2, '20240101', 'N', NULL, '2'),
  (114, '5202', N'總務維護', 2, '20240101', 'N', NULL, '2'),
  (115, '51', N'教學研究及訓輔成本', 1, '20250101', 'N', NULL, '1'),
  (115, '5101', N'教學研究', 2, '20250101', 'N', NULL, '1'),
  (115, '5102', N'學生訓輔', 2, '20250101', 'N', NULL, '1'),
  (115, '5103', N'推廣教育', 2, '20250101', 'N', NULL, '1'),
  (115, '52', N'管理及總務費用', 1, '20250101', 'N', NULL, '2'),
  (115, '5201', N'行政管理', 2, '20250101', 'N', NULL, '2'),
  (115, '5202', N'總務維護', 2, '20250101', 'N', NULL, '2')
GO
INSERT INTO codDepPlan (codCodeVer, dptCode, plnPlanCode) VALUES
  (114, '1000', '5201'),
  (114, '1000', '5202'),
  (114, '2100', '5101'),
  (114, '2100', '5102'),
  (114, '2100', '5103'),
  (114, '2200', '5102'),
  (114, '2200', '5201'),
  (114, '3100', '5201'),
  (114, '3100', '5202'),
  (115, '1000', '5201'),
  (115, '1000', '5202'),
  (115, '2100', '5101'),
  (115, '2100', '5102'),
  (115, '2100', '5103'),
  (115, '2200', '5102'),
  (115, '2200', '5201'),
  (115, '3100', '5201'),
  (115, '3100', '5202')
GO
-- ===== outlay codes =====
INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulCategory) VALUES
  (114, '01', N'人事費', 1, '1'),
  (114, '0101', N'薪資', 2, '1'),
  (114, '0102', N'加班費', 2, '1'),
  (114, '02', N'業務費', 1, '1'),
  (114, '0201', N'辦公費', 2, '1'),
  (114, '0202', N'差旅費', 2, '1'),
  (114, '03', N'設備及投資', 1, '1'),
  (114, '0301', N'機械設備', 2, '1'),
  (114, '0302', N'資訊設備', 2, '1'),
  (114, '04', N'獎補助費', 1, '1'),
  (114, '0401', N'獎助學金', 2, '1'),
  (114, '0402', N'補助費', 2, '1'),
  (115, '01', N'人事費', 1, '1'),
  (115, '0101', N'薪資', 2, '1'),
  (115, '0102', N'加班費', 2, '1'),
  (115, '02', N'業務費', 1, '1'),
  (115, '0201', N'辦公費', 2, '1'),
  (115, '0202', N'差旅費', 2, '1'),
  (115, '03', N'設備及投資', 1, '1'),
  (115, '0301', N'機械設備', 2, '1'),
  (115, '0302', N'資訊設備', 2, '1'),
  (115, '04', N'獎補助費', 1, '1'),
  (115, '0401', N'獎助學金', 2, '1'),
  (115, '0402', N'補助費', 2, '1')
GO
-- ===== budget lines of year 115 =====
-- bgtKind '0' original budget (source '0', approved), '1' personal, '2' provisional (3 months),
-- '3' unit budget; bgtNo 13 is a budget carried from outlay year 114 (FrmSortBudget lists it).
INSERT INTO bgtBudget (bgtYear, bgtNo, bgsNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo, bgtDepCode, bgtWorkUnitNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag, bgtMoney, bgtDate, bgtMemo, PassFlag, PassDTime, PassUser, CreateDTime, CreateUser, ModifyDTime, ModifyUser, bgtSubKind, bgtKindSet, bgtPlanCateCode, bgtBgtSourCnt) VALUES
  (115, 1, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0101', '0', '1', 'B2101', '0', '0', 2400000, '20260101', N'教學人員薪資', '1', '20260105', N'王會計', '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 2, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0201', '0', '1', 'B2101', '0', '0', 1200000, '20260101', N'教學辦公費', '1', '20260105', N'王會計', '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 3, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0202', '0', '1', 'B2101', '0', '0', 600000, '20260101', N'教學差旅費', '1', '20260105', N'王會計', '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 4, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0301', '0', '2', 'B2102', '0', '0', 840000, '20260101', N'教學設備', '1', '20260105', N'王會計', '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 5, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5102', '0201', '0', '1', 'B2102', '0', '0', 480000, '20260101', N'訓輔辦公費', '1', '20260105', N'王會計', '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 6, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5102', '0401', '0', '1', 'B2102', '0', '0', 960000, '20260101', N'獎助學金', '1', '20260105', N'王會計', '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 7, NULL, '1', '2200', 'U002', '2200', NULL, 115, '5102', '0201', '0', '1', 'B2201', '0', '0', 720000, '20260101', N'學生輔導業務', '1', '20260105', N'王會計', '20260101', N'陳學務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 8, NULL, '1', '2200', 'U002', '2200', NULL, 115, '5201', '0202', '0', '1', 'B2202', '0', '0', 360000, '20260101', N'生活教育差旅', '1', '20260105', N'王會計', '20260101', N'陳學務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 9, NULL, '1', '3100', 'A001', '3100', NULL, 115, '5202', '0201', '0', '1', 'B3102', '0', '0', 1500000, '20260101', N'總務維護業務', '1', '20260105', N'王會計', '20260101', N'王會計', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 10, NULL, '1', '3100', 'A001', '3100', NULL, 115, '5202', '0301', '0', '2', 'B3101', '0', '0', 1200000, '20260101', N'營繕設備', '1', '20260105', N'王會計', '20260101', N'王會計', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 11, NULL, '1', '1000', 'A001', '1000', NULL, 115, '5201', '0101', '0', '1', 'B1001', '0', '0', 1200000, '20260101', N'會計人員薪資', '1', '20260105', N'王會計', '20260101', N'王會計', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 12, NULL, '1', '1000', 'A001', '1000', NULL, 115, '5201', '0201', '0', '1', 'B1002', '0', '0', 960000, '20260101', N'會計辦公費', '1', '20260105', N'王會計', '20260101', N'王會計', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 13, NULL, '1', '2100', 'U001', '2100', NULL, 114, '5101', '0301', '0', '2', 'B2102', '0', '0', 240000, '20260101', N'114年度保留教學設備', '1', '20260105', N'王會計', '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 14, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0201', '0', '1', 'B2101', '1', '0', 120000, '20260101', N'個人預算-教學辦公費', NULL, NULL, NULL, '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 15, NULL, '1', '1000', 'A001', '1000', NULL, 115, '5201', '0201', '0', '1', 'B1002', '1', '0', 60000, '20260101', N'個人預算-會計辦公費', NULL, NULL, NULL, '20260101', N'王會計', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 16, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0201', '0', '1', 'B2101', '2', '0', 300000, '20260101', N'暫列數-教學辦公費', NULL, NULL, NULL, '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 17, NULL, '1', '1000', 'A001', '1000', NULL, 115, '5201', '0201', '0', '1', 'B1002', '2', '0', 150000, '20260101', N'暫列數-會計辦公費', NULL, NULL, NULL, '20260101', N'王會計', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 18, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0201', '0', '1', 'B2101', '3', '0', 1200000, '20260101', N'單位經費-教學辦公費', NULL, NULL, NULL, '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 19, NULL, '1', '1000', 'A001', '1000', NULL, 115, '5201', '0201', '0', '1', 'B1002', '3', '0', 960000, '20260101', N'單位經費-會計辦公費', NULL, NULL, NULL, '20260101', N'王會計', NULL, NULL, NULL, NULL, NULL, NULL)
GO
INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES
  (115, 1, 1, 200000),
  (115, 1, 2, 200000),
  (115, 1, 3, 200000),
  (115, 1, 4, 200000),
  (115, 1, 5, 200000),
  (115, 1, 6, 200000),
  (115, 1, 7, 200000),
  (115, 1, 8, 200000),
  (115, 1, 9, 200000),
  (115, 1, 10, 200000),
  (115, 1, 11, 200000),
  (115, 1, 12, 200000),
  (115, 2, 1, 100000),
  (115, 2, 2, 100000),
  (115, 2, 3, 100000),
  (115, 2, 4, 100000),
  (115, 2, 5, 100000),
  (115, 2, 6, 100000),
  (115, 2, 7, 100000),
  (115, 2, 8, 100000),
  (115, 2, 9, 100000),
  (115, 2, 10, 100000),
  (115, 2, 11, 100000),
  (115, 2, 12, 100000),
  (115, 3, 1, 50000),
  (115, 3, 2, 50000),
  (115, 3, 3, 50000),
  (115, 3, 4, 50000),
  (115, 3, 5, 50000),
  (115, 3, 6, 50000),
  (115, 3, 7, 50000),
  (115, 3, 8, 50000),
  (115, 3, 9, 50000),
  (115, 3, 10, 50000),
  (115, 3, 11, 50000),
  (115, 3, 12, 50000),
  (115, 4, 1, 70000),
  (115, 4, 2, 70000),
  (115, 4, 3, 70000),
  (115, 4, 4, 70000),
  (115, 4, 5, 70000),
  (115, 4, 6, 70000),
  (115, 4, 7, 70000),
  (115, 4, 8, 70000),
  (115, 4, 9, 70000),
  (115, 4, 10, 70000),
  (115, 4, 11, 70000),
  (115, 4, 12, 70000),
  (115, 5, 1, 40000),
  (115, 5, 2, 40000),
  (115, 5, 3, 40000),
  (115, 5, 4, 40000),
  (115, 5, 5, 40000),
  (115, 5, 6, 40000),
  (115, 5, 7, 40000),
  (115, 5, 8, 40000),
  (115, 5, 9, 40000),
  (115, 5, 10, 40000),
  (115, 5, 11, 40000),
  (115, 5, 12, 40000),
  (115, 6, 1, 80000),
  (115, 6, 2, 80000),
  (115, 6, 3, 80000),
  (115, 6, 4, 80000),
  (115, 6, 5, 80000),
  (115, 6, 6, 80000),
  (115, 6, 7, 80000),
  (115, 6, 8, 80000),
  (115, 6, 9, 80000),
  (115, 6, 10, 80000),
  (115, 6, 11, 80000),
  (115, 6, 12, 80000),
  (115, 7, 1, 60000),
  (115, 7, 2, 60000),
  (115, 7, 3, 60000),
  (115, 7, 4, 60000),
  (115, 7, 5, 60000),
  (115, 7, 6, 60000),
  (115, 7, 7, 60000),
  (115, 7, 8, 60000),
  (115, 7, 9, 60000),
  (115, 7, 10, 60000),
  (115, 7, 11, 60000),
  (115, 7, 12, 60000),
  (115, 8, 1, 30000),
  (115, 8, 2, 30000),
  (115, 8, 3, 30000),
  (115, 8, 4, 30000),
  (115, 8, 5, 30000),
  (115, 8, 6, 30000),
  (115, 8, 7, 30000),
  (115, 8, 8, 30000),
  (115, 8, 9, 30000),
  (115, 8, 10, 30000),
  (115, 8, 11, 30000),
  (115, 8, 12, 30000),
  (115, 9, 1, 125000),
  (115, 9, 2, 125000),
  (115, 9, 3, 125000),
  (115, 9, 4, 125000),
  (115, 9, 5, 125000),
  (115, 9, 6, 125000),
  (115, 9, 7, 125000),
  (115, 9, 8, 125000),
  (115, 9, 9, 125000),
  (115, 9, 10, 125000),
  (115, 9, 11, 125000),
  (115, 9, 12, 125000),
  (115, 10, 1, 100000),
  (115, 10, 2, 100000),
  (115, 10, 3, 100000),
  (115, 10, 4, 100000),
  (115, 10, 5, 100000),
  (115, 10, 6, 100000),
  (115, 10, 7, 100000),
  (115, 10, 8, 100000),
  (115, 10, 9, 100000),
  (115, 10, 10, 100000),
  (115, 10, 11, 100000),
  (115, 10, 12, 100000),
  (115, 11, 1, 100000),
  (115, 11, 2, 100000),
  (115, 11, 3, 100000),
  (115, 11, 4, 100000),
  (115, 11, 5, 100000),
  (115, 11, 6, 100000),
  (115, 11, 7, 100000),
  (115, 11, 8, 100000),
  (115, 11, 9, 100000),
  (115, 11, 10, 100000),
  (115, 11, 11, 100000),
  (115, 11, 12, 100000),
  (115, 12, 1, 80000),
  (115, 12, 2, 80000),
  (115, 12, 3, 80000),
  (115, 12, 4, 80000),
  (115, 12, 5, 80000),
  (115, 12, 6, 80000),
  (115, 12, 7, 80000),
  (115, 12, 8, 80000),
  (115, 12, 9, 80000),
  (115, 12, 10, 80000),
  (115, 12, 11, 80000),
  (115, 12, 12, 80000),
  (115, 13, 1, 20000),
  (115, 13, 2, 20000),
  (115, 13, 3, 20000),
  (115, 13, 4, 20000),
  (115, 13, 5, 20000),
  (115, 13, 6, 20000),
  (115, 13, 7, 20000),
  (115, 13, 8, 20000),
  (115, 13, 9, 20000),
  (115, 13, 10, 20000),
  (115, 13, 11, 20000),
  (115, 13, 12, 20000),
  (115, 14, 1, 10000),
  (115, 14, 2, 10000),
  (115, 14, 3, 10000),
  (115, 14, 4, 10000),
  (115, 14, 5, 10000),
  (115, 14, 6, 10000),
  (115, 14, 7, 10000),
  (115, 14, 8, 10000),
  (115, 14, 9, 10000),
  (115, 14, 10, 10000),
  (115, 14, 11, 10000),
  (115, 14, 12, 10000),
  (115, 15, 1, 5000),
  (115, 15, 2, 5000),
  (115, 15, 3, 5000),
  (115, 15, 4, 5000),
  (115, 15, 5, 5000),
  (115, 15, 6, 5000),
  (115, 15, 7, 5000),
  (115, 15, 8, 5000),
  (115, 15, 9, 5000),
  (115, 15, 10, 5000),
  (115, 15, 11, 5000),
  (115, 15, 12, 5000),
  (115, 16, 1, 100000),
  (115, 16, 2, 100000),
  (115, 16, 3, 100000),
  (115, 17, 1, 50000),
  (115, 17, 2, 50000),
  (115, 17, 3, 50000),
  (115, 18, 1, 100000),
  (115, 18, 2, 100000),
  (115, 18, 3, 100000),
  (115, 18, 4, 100000),
  (115, 18, 5, 100000),
  (115, 18, 6, 100000),
  (115, 18, 7, 100000),
  (115, 18, 8, 100000),
  (115, 18, 9, 100000),
  (115, 18, 10, 100000),
  (115, 18, 11, 100000),
  (115, 18, 12, 100000),
  (115, 19, 1, 80000),
  (115, 19, 2, 80000),
  (115, 19, 3, 80000),
  (115, 19, 4, 80000),
  (115, 19, 5, 80000),
  (115, 19, 6, 80000),
  (115, 19, 7, 80000),
  (115, 19, 8, 80000),
  (115, 19, 9, 80000),
  (115, 19, 10, 80000),
  (115, 19, 11, 80000),
  (115, 19, 12, 80000)
GO
-- ===== budget-adjustment sets of year 115 (bgsKind '4' 流入流出; lines bgtKind '4', sum 0) =====
INSERT INTO bgtBudgetSet (bgsYear, bgsNo, bgsDate, bgsTeaCode, bgsMarkUnitNo, bgsMarkUserNo, bgsBgtSourceCode, bgsKind, bgsTotal, bgsMemo, bgsEditName, bgsEditDtime, bgsSubKind) VALUES
  (115, 1, '20260310', '1', '2100', 'U001', '0', '4', 0, N'教學研究辦公費流用至差旅費', NULL, NULL, NULL),
  (115, 2, '20260415', '1', '2100', 'U001', '0', '4', 0, N'學生訓輔辦公費流用至獎助學金', NULL, NULL, NULL)
GO
INSERT INTO bgtBudget (bgtYear, bgtNo, bgsNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo, bgtDepCode, bgtWorkUnitNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag, bgtMoney, bgtDate, bgtMemo, PassFlag, PassDTime, PassUser, CreateDTime, CreateUser, ModifyDTime, ModifyUser, bgtSubKind, bgtKindSet, bgtPlanCateCode, bgtBgtSourCnt) VALUES
  (115, 20, 1, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0201', '0', '1', 'B2101', '4', '0', -60000, '20260310', N'辦公費流出', NULL, NULL, NULL, '20260310', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 21, 1, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0202', '0', '1', 'B2101', '4', '0', 60000, '20260310', N'差旅費流入', NULL, NULL, NULL, '20260310', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 22, 2, '1', '2100', 'U001', '2100', NULL, 115, '5102', '0201', '0', '1', 'B2102', '4', '0', -30000, '20260415', N'辦公費流出', NULL, NULL, NULL, '20260415', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 23, 2, '1', '2100', 'U001', '2100', NULL, 115, '5102', '0401', '0', '1', 'B2102', '4', '0', 30000, '20260415', N'獎助學金流入', NULL, NULL, NULL, '20260415', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL)
GO
INSERT INTO bgtMonth (bgtYear, bgtNo, bgtmMonth, bgtmMoney) VALUES
  (115, 20, 1, 0),
  (115, 20, 2, 0),
  (115, 20, 3, -60000),
  (115, 20, 4, 0),
  (115, 20, 5, 0),
  (115, 20, 6, 0),
  (115, 20, 7, 0),
  (115, 20, 8, 0),
  (115, 20, 9, 0),
  (115, 20, 10, 0),
  (115, 20, 11, 0),
  (115, 20, 12, 0),
  (115, 21, 1, 0),
  (115, 21, 2, 0),
  (115, 21, 3, 60000),
  (115, 21, 4, 0),
  (115, 21, 5, 0),
  (115, 21, 6, 0),
  (115, 21, 7, 0),
  (115, 21, 8, 0),
  (115, 21, 9, 0),
  (115, 21, 10, 0),
  (115, 21, 11, 0),
  (115, 21, 12, 0),
  (115, 22, 1, 0),
  (115, 22, 2, 0),
  (115, 22, 3, 0),
  (115, 22, 4, -30000),
  (115, 22, 5, 0),
  (115, 22, 6, 0),
  (115, 22, 7, 0),
  (115, 22, 8, 0),
  (115, 22, 9, 0),
  (115, 22, 10, 0),
  (115, 22, 11, 0),
  (115, 22, 12, 0),
  (115, 23, 1, 0),
  (115, 23, 2, 0),
  (115, 23, 3, 0),
  (115, 23, 4, 30000),
  (115, 23, 5, 0),
  (115, 23, 6, 0),
  (115, 23, 7, 0),
  (115, 23, 8, 0),
  (115, 23, 9, 0),
  (115, 23, 10, 0),
  (115, 23, 11, 0),
  (115, 23, 12, 0)
GO

-- == carry-over commitments (FrmCarryOver / frmCarryFun) ==
-- Approved (acmPassFlag '1'), open (acmFinalKind NULL) commitments of year 114, main level only
-- (no actMain1/actMain2 rows: the queries report acmNo1/acmNo2/acvNo1/acvNo2 as 0).
--   114/1 '114A0001' 2100 unpaid, two visa lines (200,000 + 100,000)
--   114/2 '114A0002' 2200 partly paid: 150,000, paid 50,000 (acvPrePayFlag '0')
--   114/3 '114A0003' 3100 temporarily paid: 300,000, temporary pay 100,000 (flag '1'), 40,000 offset
--   114/4 '114A0004' 2100 already carried: copied to 115/1 (acmBgtKind '1', acmBgtYear 114,
--          acmBgtAcmNo 4) with its reason in actExtraDtl; DoneFlag > 0 for the 114 row
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmSourWordNum, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, acmFinalKind, acmPassFlag, acmBgtKind, acmBgtYear, acmBgtAcmNo) VALUES
  (114, 1, '114A0001', NULL, NULL, '20251001', 'U001', '2100', '2100', N'教學設備採購', NULL, '1', NULL, NULL, NULL),
  (114, 2, '114A0002', NULL, NULL, '20251015', 'U002', '2200', '2200', N'學生輔導活動', NULL, '1', NULL, NULL, NULL),
  (114, 3, '114A0003', NULL, NULL, '20251101', 'A001', '3100', '3100', N'校舍維護工程', NULL, '1', NULL, NULL, NULL),
  (114, 4, '114A0004', NULL, NULL, '20251120', 'U001', '2100', '2100', N'教學差旅', NULL, '1', NULL, NULL, NULL),
  (115, 1, '114A0004', NULL, NULL, '20260102', 'U001', '2100', '2100', N'教學差旅', NULL, '1', '1', 114, 4)
GO
INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvMemo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvBgtSourceCode, acvBizCode, acvAccKind, acvBgtKindSet) VALUES
  (114, 1, 1, 200000, N'電腦教室設備', '5101', '0302', 114, '0', 'B2102', '2', '2'),
  (114, 1, 2, 100000, N'實驗器材', '5101', '0301', 114, '0', 'B2102', '2', '2'),
  (114, 2, 1, 150000, N'輔導活動費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 3, 1, 300000, N'校舍修繕', '5202', '0201', 114, '0', 'B3102', '1', '1'),
  (114, 4, 1, 80000, N'教師差旅', '5101', '0202', 114, '0', 'B2101', '1', '2'),
  (115, 1, 1, 80000, N'教師差旅', '5101', '0202', 114, '0', 'B2101', '1', '2')
GO
INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpPayDate, acpWorkUnitNo, acpTeaCode, acpMarkUnitNo, acpMarkUserNo, acpMoney, acpMemo, acpPassFlag, CreateDTime, CreateUser) VALUES
  (114, 2, 0, 114, 1, '1', '20251120', '2200', '1', '1000', 'A001', 50000, N'輔導活動第一期款', '1', '20251120', N'王會計'),
  (114, 3, 0, 114, 1, '1', '20251201', '3100', '1', '1000', 'A001', 100000, N'修繕暫付款', '1', '20251201', N'王會計')
GO
INSERT INTO actPayVisa (acmYear, acmNo, acmNo1, acmNo2, acmNoPrv, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvAdjustMoney, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMemo) VALUES
  (114, 2, 0, 0, NULL, 1, 0, 0, 114, 1, 1, 50000, 0, '0', '5102', 114, '0201', '0', '1', 'B2201', N'第一期款'),
  (114, 3, 0, 0, NULL, 1, 0, 0, 114, 1, 1, 100000, 0, '1', '5202', 114, '0201', '0', '1', 'B3102', N'暫付款')
GO
INSERT INTO actPayVisa1 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvAdjustMoney) VALUES
  (114, 3, 0, 0, 1, 0, 0, 114, 1, 1, 40000, 0)
GO
INSERT INTO actExtraDtl (acmYear, acmNo, acmNo1, acmWordNum, acmReason) VALUES
  (114, 4, 0, '114A0004', N'年底前未完成核銷')
GO
-- FrmCarryOver's own rows of year 114 (units 2200 and 3100); acmTopWordNum groups rows so one word-number
-- filter lists them together:
--   'CO-LIST'  114/21 '114CO021' unpaid 120,000; 114/22 '114CO022' 80,000 paid 30,000;
--              114/23 '114CO023' 60,000 temporarily paid 20,000, 5,000 offset;
--              114/24 '114CO024' one visa line split into level-1 rows 24/1 50,000 and 24/2 40,000 (two rows, one word number);
--              114/25 '114CO025' 70,000 already carried to 115/25 (with reason)
--   'CO-CARRY' 114/31 '114CO031' 100,000 plus a "More" line of 5,000; 114/32 '114CO032' 50,000 paid 10,000
--   114/41 '114CO041' 30,000 carried to 115/41 (no payments, with reason)
--   114/51 '114CO051' visa line 1 split into level-1 rows 51/1 15,000 (paid 5,000) and 51/2 5,000, visa line 2 10,000
--   114/61 '114CO061' 40,000 carried to 115/61, which has a payment of 10,000 in 115
--   114/62 '114CO062' lines 30,000 and 20,000 carried to 115/62 (with reason), whose first line is paid in full in 115
--   'CO-FAIL'  114/71 '114CO071' 25,000 plan 5102; 114/72 '114CO072' 35,000 plan 5202; 114/73 '114CO073' 15,000 plan 5201
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmSourWordNum, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, acmFinalKind, acmPassFlag, acmBgtKind, acmBgtYear, acmBgtAcmNo) VALUES
  (114, 21, '114CO021', 'CO-LIST', NULL, '20251002', 'U002', '2200', '2200', N'輔導講座', NULL, '1', NULL, NULL, NULL),
  (114, 22, '114CO022', 'CO-LIST', NULL, '20251003', 'A001', '3100', '3100', N'辦公用品', NULL, '1', NULL, NULL, NULL),
  (114, 23, '114CO023', 'CO-LIST', NULL, '20251004', 'A001', '3100', '3100', N'出差暫付', NULL, '1', NULL, NULL, NULL),
  (114, 24, '114CO024', 'CO-LIST', NULL, '20251005', 'U002', '2200', '2200', N'獎助學金分期', NULL, '1', NULL, NULL, NULL),
  (114, 25, '114CO025', 'CO-LIST', NULL, '20251006', 'U002', '2200', '2200', N'跨年度輔導活動', NULL, '1', NULL, NULL, NULL),
  (114, 31, '114CO031', 'CO-CARRY', NULL, '20251010', 'U002', '2200', '2200', N'社團活動', NULL, '1', NULL, NULL, NULL),
  (114, 32, '114CO032', 'CO-CARRY', NULL, '20251011', 'A001', '3100', '3100', N'環境清潔', NULL, '1', NULL, NULL, NULL),
  (114, 41, '114CO041', NULL, NULL, '20251012', 'U002', '2200', '2200', N'諮商服務', NULL, '1', NULL, NULL, NULL),
  (114, 51, '114CO051', NULL, NULL, '20251013', 'U002', '2200', '2200', N'輔導研習', NULL, '1', NULL, NULL, NULL),
  (114, 61, '114CO061', NULL, NULL, '20251014', 'U002', '2200', '2200', N'心理測驗', NULL, '1', NULL, NULL, NULL),
  (114, 71, '114CO071', 'CO-FAIL', NULL, '20251015', 'U002', '2200', '2200', N'生活教育', NULL, '1', NULL, NULL, NULL),
  (114, 72, '114CO072', 'CO-FAIL', NULL, '20251016', 'A001', '3100', '3100', N'校園維護', NULL, '1', NULL, NULL, NULL),
  (114, 73, '114CO073', 'CO-FAIL', NULL, '20251017', 'A001', '3100', '3100', N'行政事務', NULL, '1', NULL, NULL, NULL),
  (114, 62, '114CO062', NULL, NULL, '20251014', 'U002', '2200', '2200', N'教材設備', NULL, '1', NULL, NULL, NULL),
  (115, 62, '114CO062', NULL, NULL, '20251014', 'U002', '2200', '2200', N'教材設備', NULL, '1', '1', 114, 62),
  (115, 25, '114CO025', 'CO-LIST', NULL, '20251006', 'U002', '2200', '2200', N'跨年度輔導活動', NULL, '1', '1', 114, 25),
  (115, 41, '114CO041', NULL, NULL, '20251012', 'U002', '2200', '2200', N'諮商服務', NULL, '1', '1', 114, 41),
  (115, 61, '114CO061', NULL, NULL, '20251014', 'U002', '2200', '2200', N'心理測驗', NULL, '1', '1', 114, 61)
GO
INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, acmFinalKind, acmPassFlag) VALUES
  (114, 24, 1, '20251005', 'U002', '2200', '2200', N'上學期', NULL, '1'),
  (114, 24, 2, '20251005', 'U002', '2200', '2200', N'下學期', NULL, '1'),
  (114, 51, 1, '20251013', 'U002', '2200', '2200', N'第一梯', NULL, '1'),
  (114, 51, 2, '20251013', 'U002', '2200', '2200', N'第二梯', NULL, '1')
GO
INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvMemo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvBgtSourceCode, acvBizCode, acvAccKind, acvBgtKindSet) VALUES
  (114, 21, 1, 120000, N'講座鐘點費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 22, 1, 80000, N'文具', '5202', '0201', 114, '0', 'B3102', '1', '1'),
  (114, 23, 1, 60000, N'差旅', '5201', '0202', 114, '0', 'B3102', '1', '1'),
  (114, 24, 1, 90000, N'獎助學金', '5102', '0401', 114, '0', 'B2201', '1', '1'),
  (114, 25, 1, 70000, N'輔導活動費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 31, 1, 100000, N'社團活動費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 32, 1, 50000, N'清潔費', '5202', '0201', 114, '0', 'B3102', '1', '1'),
  (114, 41, 1, 30000, N'諮商費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 51, 1, 20000, N'研習差旅', '5102', '0202', 114, '0', 'B2201', '1', '1'),
  (114, 51, 2, 10000, N'研習講義', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 61, 1, 40000, N'測驗費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 71, 1, 25000, N'生活教育費', '5102', '0201', 114, '0', 'B2202', '1', '1'),
  (114, 72, 1, 35000, N'校園維護費', '5202', '0201', 114, '0', 'B3102', '1', '1'),
  (114, 73, 1, 15000, N'行政事務費', '5201', '0201', 114, '0', 'B3102', '1', '1'),
  (114, 62, 1, 30000, N'設備', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (114, 62, 2, 20000, N'教材', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (115, 62, 1, 30000, N'設備', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (115, 62, 2, 20000, N'教材', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (115, 25, 1, 70000, N'輔導活動費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (115, 41, 1, 30000, N'諮商費', '5102', '0201', 114, '0', 'B2201', '1', '1'),
  (115, 61, 1, 40000, N'測驗費', '5102', '0201', 114, '0', 'B2201', '1', '1')
GO
INSERT INTO actVisa1 (acmYear, acmNo, acmNo1, acmNoPrv, acvNo, acvNo1, acvMoney, acvMemo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvBgtSourceCode, acvBizCode, acvAccKind, acvBgtKindSet) VALUES
  (114, 24, 1, NULL, 1, 1, 50000, N'上學期獎助學金', '5102', '0401', 114, '0', 'B2201', '1', '1'),
  (114, 24, 2, NULL, 1, 1, 40000, N'下學期獎助學金', '5102', '0401', 114, '0', 'B2201', '1', '1'),
  (114, 51, 1, NULL, 1, 1, 15000, N'第一梯差旅', '5102', '0202', 114, '0', 'B2201', '1', '1'),
  (114, 51, 2, NULL, 1, 1, 5000, N'第二梯差旅', '5102', '0202', 114, '0', 'B2201', '1', '1')
GO
INSERT INTO actVisaMore (acmYear, acmNo, acvNo, acvMoney, acvMemo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvBgtSourceCode, acvBizCode, acvAccKind, acvBgtKindSet) VALUES
  (114, 31, 1, 5000, N'社團活動追加', '5102', '0201', 114, '0', 'B2201', '1', '1')
GO
INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpPayDate, acpWorkUnitNo, acpTeaCode, acpMarkUnitNo, acpMarkUserNo, acpMoney, acpMemo, acpPassFlag, CreateDTime, CreateUser) VALUES
  (114, 22, 0, 114, 1, '1', '20251110', '3100', '1', '1000', 'A001', 30000, N'文具款', '1', '20251110', N'王會計'),
  (114, 23, 0, 114, 1, '1', '20251111', '3100', '1', '1000', 'A001', 20000, N'差旅暫付款', '1', '20251111', N'王會計'),
  (114, 32, 0, 114, 1, '1', '20251112', '3100', '1', '1000', 'A001', 10000, N'清潔費第一期', '1', '20251112', N'王會計'),
  (114, 51, 1, 114, 1, '1', '20251113', '2200', '1', '1000', 'A001', 5000, N'第一梯差旅款', '1', '20251113', N'王會計'),
  (115, 61, 0, 115, 1, '1', '20260210', '2200', '1', '1000', 'A001', 10000, N'測驗費第一期', '1', '20260210', N'王會計'),
  (115, 62, 0, 115, 1, '1', '20260211', '2200', '1', '1000', 'A001', 30000, N'設備款', '1', '20260211', N'王會計')
GO
INSERT INTO actPayVisa (acmYear, acmNo, acmNo1, acmNo2, acmNoPrv, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvAdjustMoney, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMemo) VALUES
  (114, 22, 0, 0, NULL, 1, 0, 0, 114, 1, 1, 30000, 0, '0', '5202', 114, '0201', '0', '1', 'B3102', N'文具款'),
  (114, 23, 0, 0, NULL, 1, 0, 0, 114, 1, 1, 20000, 0, '1', '5201', 114, '0202', '0', '1', 'B3102', N'差旅暫付'),
  (114, 32, 0, 0, NULL, 1, 0, 0, 114, 1, 1, 10000, 0, '0', '5202', 114, '0201', '0', '1', 'B3102', N'清潔費'),
  (114, 51, 1, 0, NULL, 1, 1, 0, 114, 1, 1, 5000, 0, '0', '5102', 114, '0202', '0', '1', 'B2201', N'第一梯差旅'),
  (115, 61, 0, 0, NULL, 1, 0, 0, 115, 1, 1, 10000, 0, '0', '5102', 114, '0201', '0', '1', 'B2201', N'測驗費'),
  (115, 62, 0, 0, NULL, 1, 0, 0, 115, 1, 1, 30000, 0, '0', '5102', 114, '0201', '0', '1', 'B2201', N'設備款')
GO
INSERT INTO actPayVisa1 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvAdjustMoney) VALUES
  (114, 23, 0, 0, 1, 0, 0, 114, 1, 1, 5000, 0)
GO
INSERT INTO actExtraDtl (acmYear, acmNo, acmNo1, acmWordNum, acmReason) VALUES
  (114, 25, 0, '114CO025', N'活動跨年度舉辦'),
  (114, 41, 0, '114CO041', N'服務期程延長'),
  (114, 61, 0, '114CO061', N'分期付款'),
  (114, 62, 0, '114CO062', N'分批驗收')
GO

-- == frmCarryFun ==
-- Own commitments of year 114 (unit 2100, user U001, but 114CF020) so the frmCarryFun tests do not meet other pages' rows:
--   114/11 '114CF011' 100,000 open (save reserve, then carry); 114/12 '114CF012' 50,000 open (save, then clear)
--   114/13 '114CF013' carried to 115/11 (no payments: can be deleted)
--   114/14 '114CF014' carried to 115/12, which has a payment of 10,000 (cannot be deleted)
--   114/15..17 '114CF015'..'114CF017' 30,000 each (amount checks)
--   'CF-TOP'  114/18 '114CF018' 20,000 and 114/19 '114CF019' 10,000, listed under their top word number
--   114/20 '114CF020' 20,000 of unit 0500 (user U003), a unit code with a leading zero
INSERT INTO actMain (acmYear, acmNo, acmWordNum, acmTopWordNum, acmSourWordNum, acmMarkDate, acmWorkUserNo, acmWorkUnitNo, acmBgtUnitNo, acmMemo, acmFinalKind, acmPassFlag, acmBgtKind, acmBgtYear, acmBgtAcmNo) VALUES
  (114, 11, '114CF011', NULL, NULL, '20251002', 'U001', '2100', '2100', N'圖書採購', NULL, '1', NULL, NULL, NULL),
  (114, 12, '114CF012', NULL, NULL, '20251003', 'U001', '2100', '2100', N'實驗耗材', NULL, '1', NULL, NULL, NULL),
  (114, 13, '114CF013', NULL, NULL, '20251004', 'U001', '2100', '2100', N'教室修繕', NULL, '1', NULL, NULL, NULL),
  (114, 14, '114CF014', NULL, NULL, '20251005', 'U001', '2100', '2100', N'體育器材', NULL, '1', NULL, NULL, NULL),
  (114, 15, '114CF015', NULL, NULL, '20251006', 'U001', '2100', '2100', N'講座鐘點', NULL, '1', NULL, NULL, NULL),
  (114, 16, '114CF016', NULL, NULL, '20251007', 'U001', '2100', '2100', N'印刷費', NULL, '1', NULL, NULL, NULL),
  (114, 17, '114CF017', NULL, NULL, '20251008', 'U001', '2100', '2100', N'郵電費', NULL, '1', NULL, NULL, NULL),
  (114, 18, '114CF018', 'CF-TOP', NULL, '20251009', 'U001', '2100', '2100', N'水電費', NULL, '1', NULL, NULL, NULL),
  (114, 19, '114CF019', 'CF-TOP', NULL, '20251009', 'U001', '2100', '2100', N'電話費', NULL, '1', NULL, NULL, NULL),
  (114, 20, '114CF020', NULL, NULL, '20251010', 'U003', '0500', '0500', N'研究耗材', NULL, '1', NULL, NULL, NULL),
  (115, 11, '114CF013', NULL, NULL, '20260105', 'U001', '2100', '2100', N'教室修繕', NULL, '1', '1', 114, 13),
  (115, 12, '114CF014', NULL, NULL, '20260105', 'U001', '2100', '2100', N'體育器材', NULL, '1', '1', 114, 14)
GO
INSERT INTO actVisa (acmYear, acmNo, acvNo, acvMoney, acvMemo, acvPlanCode, acvOutlayCode, acvOutlayYear, acvBgtSourceCode, acvBizCode, acvAccKind, acvBgtKindSet) VALUES
  (114, 11, 1, 100000, N'圖書', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 12, 1, 50000, N'耗材', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 13, 1, 60000, N'修繕', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 14, 1, 40000, N'器材', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 15, 1, 30000, N'鐘點費', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 16, 1, 30000, N'印刷', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 17, 1, 30000, N'郵電', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 18, 1, 20000, N'水電', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 19, 1, 10000, N'電話', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (114, 20, 1, 20000, N'耗材', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (115, 11, 1, 60000, N'修繕', '5101', '0201', 114, '0', 'B2101', '1', '2'),
  (115, 12, 1, 40000, N'器材', '5101', '0201', 114, '0', 'B2101', '1', '2')
GO
INSERT INTO actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayKind, acpPayDate, acpWorkUnitNo, acpTeaCode, acpMarkUnitNo, acpMarkUserNo, acpMoney, acpMemo, acpPassFlag, CreateDTime, CreateUser) VALUES
  (115, 12, 0, 115, 1, '1', '20260210', '2100', '1', '1000', 'A001', 10000, N'器材第一期款', '1', '20260210', N'王會計')
GO
INSERT INTO actPayVisa (acmYear, acmNo, acmNo1, acmNo2, acmNoPrv, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo, acvMoney, acvAdjustMoney, acvPrePayFlag, acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvMemo) VALUES
  (115, 12, 0, 0, NULL, 1, 0, 0, 115, 1, 1, 10000, 0, '0', '5101', 114, '0201', '0', '1', 'B2101', N'第一期款')
GO

-- == FrmBgtAdj ==
-- More adjustment sets of year 115 (no lines), so the set list runs to a second page.
INSERT INTO bgtBudgetSet (bgsYear, bgsNo, bgsDate, bgsTeaCode, bgsMarkUnitNo, bgsMarkUserNo, bgsBgtSourceCode, bgsKind, bgsTotal, bgsMemo, bgsEditName, bgsEditDtime, bgsSubKind) VALUES
  (115, 3, '20260505', '1', '1000', 'A001', '0', '4', 0, N'會計室流用(待填明細)', NULL, NULL, NULL),
  (115, 4, '20260506', '1', '1000', 'A001', '0', '4', 0, N'總務處流用(待填明細)', NULL, NULL, NULL),
  (115, 5, '20260507', '1', '1000', 'A001', '0', '4', 0, N'學務處流用(待填明細)', NULL, NULL, NULL),
  (115, 6, '20260508', '1', '1000', 'A001', '10', '4', 0, N'自籌收入流用(待填明細)', NULL, NULL, NULL)
GO

-- == FrmBudget ==
-- Unit-budget lines (bgtKind '3') of 2100 without month amounts, for the allocation mode (BUDGET3).
INSERT INTO bgtBudget (bgtYear, bgtNo, bgsNo, bgtTeaCode, bgtMarkUnitNo, bgtMarkUserNo, bgtDepCode, bgtWorkUnitNo, bgtOutlayYear, bgtPlanCode, bgtOutlayCode, bgtBgtSourceCode, bgtAccKind, bgtBizCode, bgtKind, bgtIndepFlag, bgtMoney, bgtDate, bgtMemo, PassFlag, PassDTime, PassUser, CreateDTime, CreateUser, ModifyDTime, ModifyUser, bgtSubKind, bgtKindSet, bgtPlanCateCode, bgtBgtSourCnt) VALUES
  (115, 801, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0202', '0', '1', 'B2101', '3', '0', 1200000, '20260101', N'單位經費-教學差旅費', NULL, NULL, NULL, '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL),
  (115, 802, NULL, '1', '2100', 'U001', '2100', NULL, 115, '5101', '0102', '0', '1', 'B2101', '3', '0', 1200000, '20260101', N'單位經費-教學加班費', NULL, NULL, NULL, '20260101', N'李教務', NULL, NULL, NULL, NULL, NULL, NULL)
GO
