-- Reference rows the pages need: menus for each page and mode, departments, plan and outlay
-- codes for two years, account kinds and the organisation name.
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES
 (101, N'統籌單位結轉作業', 'FrmCarryFun.aspx', 'Mod=1&CntTmpPayFlag=1&FunFlag=1&TFlag=0'),
 (102, N'調整單位結轉作業', 'FrmCarryFun.aspx', 'Mod=1&CntTmpPayFlag=1&FunFlag=0&TFlag=0'),
 (103, N'歲出保留申請表', 'FrmPrint.aspx', 'RptFlag=9'),
 (104, N'歲出保留申請表(付款)', 'FrmPrint09.aspx', 'RptFlag=9');

INSERT INTO codDepartName (dptCode, dptName) VALUES
 ('A01', N'會計室'), ('B01', N'總務處'), ('C01', N'資訊室');

INSERT INTO codAccKindName (accKind, accKindName) VALUES
 ('1', N'經常門'), ('2', N'資本門');

INSERT INTO codPlanCode (codCodeVer, plnPlanCode, plnPlanName, plnLevel, plnBeginDate, plnEndDate) VALUES
 (113, '3201010000', N'一般行政', 3, '2024-01-01 00:00:00', '2024-12-31 00:00:00'),
 (113, '3201020000', N'業務推展', 3, '2024-01-01 00:00:00', '2024-12-31 00:00:00'),
 (114, '3201010000', N'一般行政', 3, '2025-01-01 00:00:00', '2025-12-31 00:00:00'),
 (114, '3201020000', N'業務推展', 3, '2025-01-01 00:00:00', '2025-12-31 00:00:00');

INSERT INTO codOutlayCode (codCodeVer, oulOutlayCode, oulOutlayName, oulLevel, oulLevelEnd) VALUES
 (113, '01', N'人事費', 1, 1), (113, '02', N'業務費', 1, 1), (113, '03', N'設備及投資', 1, 1),
 (114, '01', N'人事費', 1, 1), (114, '02', N'業務費', 1, 1), (114, '03', N'設備及投資', 1, 1);

INSERT INTO basBaseData (sysOrgName) VALUES (N'示範機關');
