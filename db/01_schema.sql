-- Schema of the accounting tables that the carry-over pages read and write (SQL Server types;
-- the SQL Server stand-in runs it on SQLite). Codes and flags are text, keys and years integers,
-- money numeric.

-- documents (動支) and their lines, on three levels
CREATE TABLE actMain (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL,
  acmWordNum TEXT, acmTopWordNum TEXT, acmSourWordNum TEXT, acmBgtKind TEXT, acmBgtYear INT, acmBgtAcmNo INT,
  acmBgtUnitNo TEXT, acmWorkUnitNo TEXT, acmWorkUserNo TEXT, acmMarkDate DATETIME, acmMemo TEXT, acmFinalKind TEXT,
  acmPassFlag TEXT, acmKidNum TEXT, acmPayName TEXT, acmProdCaseSDate DATETIME, acmProdCaseEDate DATETIME, PRIMARY KEY (acmYear, acmNo));
CREATE TABLE actMain1 (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acmNo1 INT NOT NULL,
  acmBgtUnitNo TEXT, acmWorkUnitNo TEXT, acmWorkUserNo TEXT, acmMarkDate DATETIME, acmMemo TEXT, acmFinalKind TEXT,
  acmPassFlag TEXT, acmPayName TEXT, acmProdCaseSDate DATETIME, acmProdCaseEDate DATETIME, PRIMARY KEY (acmYear, acmNo, acmNo1));
CREATE TABLE actMain2 (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acmNo1 INT NOT NULL, acmNo2 INT NOT NULL,
  acmBgtUnitNo TEXT, acmWorkUnitNo TEXT, acmWorkUserNo TEXT, acmMarkDate DATETIME, acmMemo TEXT, acmFinalKind TEXT,
  acmPassFlag TEXT, acmPayName TEXT, acmProdCaseSDate DATETIME, acmProdCaseEDate DATETIME, PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2));
CREATE TABLE actMainProd (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acmNo1 INT NOT NULL DEFAULT 0,
  acmProdCaseSDate DATETIME, acmProdCaseEDate DATETIME);
CREATE TABLE actVisa (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acvNo INT NOT NULL,
  acvPlanCode TEXT, acvOutlayYear INT, acvOutlayCode TEXT, acvBgtSourceCode TEXT, acvAccKind TEXT, acvBizCode TEXT,
  acvPrePayFlag TEXT, acvMoney NUMERIC, acvMemo TEXT, inspect TEXT, acvPassAdjustMoney NUMERIC, acvNextYearFlag TEXT,
  acvPassMoney NUMERIC, acvBgtKind TEXT, acvBgtKindSet TEXT, acvBgtDepCode TEXT, acvPlanCateCode TEXT, acvCostKind TEXT,
  acvBgtYear INT, acvBgtMonth INT, acmNoPrv INT, PRIMARY KEY (acmYear, acmNo, acvNo));
CREATE TABLE actVisa1 (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acvNo INT NOT NULL, acmNo1 INT NOT NULL, acvNo1 INT NOT NULL,
  acvPlanCode TEXT, acvOutlayYear INT, acvOutlayCode TEXT, acvBgtSourceCode TEXT, acvAccKind TEXT, acvBizCode TEXT,
  acvPrePayFlag TEXT, acvMoney NUMERIC, acvMemo TEXT, inspect TEXT, acvPassAdjustMoney NUMERIC, acvNextYearFlag TEXT,
  acvPassMoney NUMERIC, acvBgtKind TEXT, acvBgtKindSet TEXT, acvBgtDepCode TEXT, acvPlanCateCode TEXT, acvCostKind TEXT,
  acvBgtYear INT, acvBgtMonth INT, acmNoPrv INT, PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1));
CREATE TABLE actVisa2 (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acvNo INT NOT NULL, acmNo1 INT NOT NULL, acvNo1 INT NOT NULL,
  acmNo2 INT NOT NULL, acvNo2 INT NOT NULL,
  acvPlanCode TEXT, acvOutlayYear INT, acvOutlayCode TEXT, acvBgtSourceCode TEXT, acvAccKind TEXT, acvBizCode TEXT,
  acvPrePayFlag TEXT, acvMoney NUMERIC, acvMemo TEXT, inspect TEXT, acvPassAdjustMoney NUMERIC, acvNextYearFlag TEXT,
  acvPassMoney NUMERIC, acvBgtKind TEXT, acvBgtKindSet TEXT, acvBgtDepCode TEXT, acvPlanCateCode TEXT, acvCostKind TEXT,
  acvBgtYear INT, acvBgtMonth INT, acmNoPrv INT, PRIMARY KEY (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2));

-- payments (付款) and their lines; acpPayKind '2' marks a carry-over record
CREATE TABLE actPay (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acmNo1 INT DEFAULT 0, acpPayYear SMALLINT NOT NULL,
  acpPayNo INT NOT NULL, acpPayMonth INT, acpPayDay INT, acpPayKind TEXT, acpBgtUnitNo TEXT, acpMarkDate DATETIME, acpTeaCode TEXT,
  acpMarkUnitNo TEXT, acpMarkUnitSubNo TEXT, acpMarkUserNo TEXT, acpMoney NUMERIC, acpMemo TEXT, acpPayCnt INT,
  acpProdVisaKind TEXT, acpGroupNo TEXT, acpCreateDTime DATETIME, acpCreateUser TEXT, acpModifyDTime DATETIME,
  acpModifyUser TEXT, acpPassFlag TEXT, acpPassDate DATETIME, acpPassDTime DATETIME, acpPassUser TEXT, acpPayName TEXT, PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo));
CREATE TABLE actPay1 (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acmNo1 INT DEFAULT 0, acpPayYear SMALLINT NOT NULL,
  acpPayNo INT NOT NULL, acpPayNo1 INT NOT NULL, acpPayMonth INT, acpPayDay INT, acpPayKind TEXT, acpBgtUnitNo TEXT, acpMarkDate DATETIME, acpTeaCode TEXT,
  acpMarkUnitNo TEXT, acpMarkUnitSubNo TEXT, acpMarkUserNo TEXT, acpMoney NUMERIC, acpMemo TEXT, acpPayCnt INT,
  acpProdVisaKind TEXT, acpGroupNo TEXT, acpCreateDTime DATETIME, acpCreateUser TEXT, acpModifyDTime DATETIME,
  acpModifyUser TEXT, acpPassFlag TEXT, acpPassDate DATETIME, acpPassDTime DATETIME, acpPassUser TEXT, acpPayName TEXT, PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo, acpPayNo1));
CREATE TABLE actPayVisa (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acpPayYear SMALLINT NOT NULL, acpPayNo INT NOT NULL,
  acvNo INT NOT NULL, acmNo1 INT NOT NULL DEFAULT 0, acvNo1 INT NOT NULL DEFAULT 0, acmNo2 INT NOT NULL DEFAULT 0,
  acvNo2 INT NOT NULL DEFAULT 0, acvSubNo INT NOT NULL, acmNoPrv INT, acvPlanCode TEXT, acvOutlayYear INT, acvOutlayCode TEXT, acvBgtSourceCode TEXT, acvAccKind TEXT,
  acvBizCode TEXT, acvPrePayFlag TEXT, acvVisaMoney NUMERIC, acvMoney NUMERIC, acvDateMemo TEXT, acvMemo TEXT,
  acvFinalKind TEXT, acvFinalDate DATETIME, acvAdjustMoney NUMERIC, acvTranID TEXT, acvTranBNo TEXT, acvTranDTime DATETIME,
  acvTranUser TEXT, acvExchNo TEXT, acvPassMoney NUMERIC, acvPassAdjustMoney NUMERIC, inspect TEXT, FK_VisaNo INT,
  FK_DetailNo INT, acvBgtDepCode TEXT, acvAccPayFlag TEXT, acvAccPayDate DATETIME, acvPlanCateCode TEXT, acvCostKind TEXT,
  acvWTranID TEXT, acvWTranBNo TEXT, acvWTranDTime DATETIME, acvWTranUser TEXT, acvWExchNo TEXT, acvBgtKindSet TEXT,
  acvBgtKindMoney NUMERIC);
CREATE TABLE actPayVisa1 (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acpPayYear SMALLINT NOT NULL, acpPayNo INT NOT NULL,
  acpPayNo1 INT NOT NULL, acvNo INT NOT NULL, acmNo1 INT NOT NULL DEFAULT 0, acvNo1 INT NOT NULL DEFAULT 0,
  acmNo2 INT NOT NULL DEFAULT 0, acvNo2 INT NOT NULL DEFAULT 0, acvSubNo INT NOT NULL DEFAULT 0,
  acvSubNo1 INT NOT NULL DEFAULT 0, acmNoPrv INT, acvPlanCode TEXT, acvOutlayYear INT, acvOutlayCode TEXT, acvBgtSourceCode TEXT, acvAccKind TEXT,
  acvBizCode TEXT, acvPrePayFlag TEXT, acvVisaMoney NUMERIC, acvMoney NUMERIC, acvDateMemo TEXT, acvMemo TEXT,
  acvFinalKind TEXT, acvFinalDate DATETIME, acvAdjustMoney NUMERIC, acvTranID TEXT, acvTranBNo TEXT, acvTranDTime DATETIME,
  acvTranUser TEXT, acvExchNo TEXT, acvPassMoney NUMERIC, acvPassAdjustMoney NUMERIC, inspect TEXT, FK_VisaNo INT,
  FK_DetailNo INT, acvBgtDepCode TEXT, acvAccPayFlag TEXT, acvAccPayDate DATETIME, acvPlanCateCode TEXT, acvCostKind TEXT,
  acvWTranID TEXT, acvWTranBNo TEXT, acvWTranDTime DATETIME, acvWTranUser TEXT, acvWExchNo TEXT, acvBgtKindSet TEXT,
  acvBgtKindMoney NUMERIC);

-- carry-over reasons
CREATE TABLE actExtraDtl (acmYear SMALLINT NOT NULL, acmNo INT NOT NULL, acmNo1 INT DEFAULT 0, acvNo INT DEFAULT 0,
  acvNo1 INT DEFAULT 0, acmNo2 INT DEFAULT 0, acvNo2 INT DEFAULT 0, acpPayYear SMALLINT DEFAULT 0, acpPayNo INT DEFAULT 0,
  acvSubNo INT DEFAULT 0, acpPayNo1 INT DEFAULT 0, acvSubNo1 INT DEFAULT 0, acmWordNum NVARCHAR(30), acmReason NVARCHAR(255));

-- code tables
CREATE TABLE codDepartName (dptCode VARCHAR(10) NOT NULL PRIMARY KEY, dptName NVARCHAR(50));
CREATE TABLE codAccKindName (accKind VARCHAR(10) NOT NULL PRIMARY KEY, accKindName NVARCHAR(50));
CREATE TABLE codPlanCode (codCodeVer SMALLINT NOT NULL, plnPlanCode VARCHAR(20) NOT NULL, plnPlanName NVARCHAR(100),
  plnLevel INT, plnBeginDate DATETIME, plnEndDate DATETIME, PRIMARY KEY (codCodeVer, plnPlanCode));
CREATE TABLE codOutlayCode (codCodeVer SMALLINT NOT NULL, oulOutlayCode VARCHAR(20) NOT NULL, oulOutlayName NVARCHAR(100),
  oulLevel INT, oulLevelEnd INT, PRIMARY KEY (codCodeVer, oulOutlayCode));
CREATE TABLE basBaseData (sysOrgName NVARCHAR(100));
CREATE TABLE sysMenu (PK_MnuNo INT NOT NULL PRIMARY KEY, mnuName NVARCHAR(50), mnuUrl VARCHAR(100), mnuMode VARCHAR(200));

CREATE INDEX ixActPayVisa ON actPayVisa (acmYear, acmNo, acvNo);
CREATE INDEX ixActPayVisa1 ON actPayVisa1 (acmYear, acmNo, acvNo);
