-- Schema of the budget application (T-SQL; loaded by the SQL Server stand-in at each start).
-- Column names are written in the exact case the code uses.

-- ===== system / reference tables =====
CREATE TABLE sysMenu (
  PK_MnuNo varchar(20) NOT NULL,
  mnuName nvarchar(50) NULL,
  mnuUrl varchar(200) NULL,
  mnuMode varchar(200) NULL,
  CONSTRAINT PK_sysMenu PRIMARY KEY (PK_MnuNo)
)
GO
CREATE TABLE sysUser (
  usrNo varchar(10) NOT NULL,
  usrName nvarchar(20) NULL,
  usrUnitNo varchar(10) NULL,
  usrLevel varchar(2) NULL,
  CONSTRAINT PK_sysUser PRIMARY KEY (usrNo)
)
GO
CREATE TABLE codDepartName (
  dptCode varchar(10) NOT NULL,
  dptName nvarchar(50) NULL,
  dptRankNo varchar(5) NULL,
  dptTeamNo varchar(5) NULL,
  dptStopDate datetime NULL,
  CONSTRAINT PK_codDepartName PRIMARY KEY (dptCode)
)
GO
CREATE TABLE codBgtSource (
  bgtSourceCode varchar(5) NOT NULL,
  orgName nvarchar(50) NULL,
  CONSTRAINT PK_codBgtSource PRIMARY KEY (bgtSourceCode)
)
GO
CREATE TABLE codAccKind (
  accKind varchar(2) NOT NULL,
  accKindName nvarchar(20) NULL,
  CONSTRAINT PK_codAccKind PRIMARY KEY (accKind)
)
GO
-- work items of a department per code year
CREATE TABLE codBizCode (
  codCodeVer smallint NOT NULL,
  bizCode varchar(10) NOT NULL,
  bizName nvarchar(50) NULL,
  dptCode varchar(10) NULL,
  CONSTRAINT PK_codBizCode PRIMARY KEY (codCodeVer, bizCode)
)
GO
-- plan codes, hierarchical by prefix ('51' level 1, '5101' level 2); plnStopFlag 'Y' = stopped
CREATE TABLE codPlanCode (
  codCodeVer smallint NOT NULL,
  plnPlanCode varchar(20) NOT NULL,
  plnPlanName nvarchar(100) NULL,
  plnLevel smallint NULL,
  plnCreateDate datetime NULL,
  plnStopFlag char(1) NULL,
  plnStopDate datetime NULL,
  plnCategory varchar(5) NULL,
  CONSTRAINT PK_codPlanCode PRIMARY KEY (codCodeVer, plnPlanCode)
)
GO
-- plans a department may budget
CREATE TABLE codDepPlan (
  codCodeVer smallint NOT NULL,
  dptCode varchar(10) NOT NULL,
  plnPlanCode varchar(20) NOT NULL,
  CONSTRAINT PK_codDepPlan PRIMARY KEY (codCodeVer, dptCode, plnPlanCode)
)
GO
-- outlay codes: level 1 '01' 人事費, '02' 業務費, '03' 設備及投資, '04' 獎補助費; level 2 '0201' ...
CREATE TABLE codOutlayCode (
  codCodeVer smallint NOT NULL,
  oulOutlayCode varchar(10) NOT NULL,
  oulOutlayName nvarchar(50) NULL,
  oulLevel smallint NULL,
  oulCategory varchar(5) NULL,
  CONSTRAINT PK_codOutlayCode PRIMARY KEY (codCodeVer, oulOutlayCode)
)
GO

-- ===== budget =====
-- bgtKind: '0' original budget, '1' personal budget, '2' provisional, '3' unit budget,
-- '4' transfer in/out (流入流出, lines of a bgtBudgetSet)
CREATE TABLE bgtBudget (
  bgtYear smallint NOT NULL,
  bgtNo int NOT NULL,
  bgsNo int NULL,
  bgtTeaCode varchar(5) NULL,
  bgtMarkUnitNo varchar(10) NULL,
  bgtMarkUserNo varchar(10) NULL,
  bgtDepCode varchar(10) NULL,
  bgtWorkUnitNo varchar(10) NULL,
  bgtOutlayYear smallint NULL,
  bgtPlanCode varchar(20) NULL,
  bgtOutlayCode varchar(10) NULL,
  bgtBgtSourceCode varchar(5) NULL,
  bgtAccKind varchar(2) NULL,
  bgtBizCode varchar(10) NULL,
  bgtKind varchar(2) NULL,
  bgtIndepFlag varchar(2) NULL,
  bgtMoney money NULL,
  bgtDate datetime NULL,
  bgtMemo nvarchar(200) NULL,
  PassFlag varchar(2) NULL,
  PassDTime datetime NULL,
  PassUser nvarchar(20) NULL,
  CreateDTime datetime NULL,
  CreateUser nvarchar(20) NULL,
  ModifyDTime datetime NULL,
  ModifyUser nvarchar(20) NULL,
  bgtSubKind varchar(2) NULL,
  bgtKindSet varchar(2) NULL,
  bgtPlanCateCode varchar(5) NULL,
  bgtBgtSourCnt decimal(18,4) NULL
)
GO
CREATE TABLE bgtMonth (
  bgtYear smallint NOT NULL,
  bgtNo int NOT NULL,
  bgtmMonth smallint NULL,
  bgtmMoney money NULL
)
GO
-- budget-adjustment sets (bgsKind '4' = 流入流出)
CREATE TABLE bgtBudgetSet (
  bgsYear smallint NOT NULL,
  bgsNo int NOT NULL,
  bgsDate datetime NULL,
  bgsTeaCode varchar(5) NULL,
  bgsMarkUnitNo varchar(10) NULL,
  bgsMarkUserNo varchar(10) NULL,
  bgsBgtSourceCode varchar(5) NULL,
  bgsKind varchar(2) NULL,
  bgsTotal money NULL,
  bgsMemo nvarchar(200) NULL,
  bgsEditName nvarchar(20) NULL,
  bgsEditDtime datetime NULL,
  bgsSubKind varchar(2) NULL,
  CONSTRAINT PK_bgtBudgetSet PRIMARY KEY (bgsYear, bgsNo)
)
GO

-- ===== commitments (accounting) =====
-- Years here are int (not smallint): the carry-over queries call IsNull on two year columns, and
-- with PostgreSQL shim overloads isnull(int,int)/isnull(bigint,bigint)/isnull(numeric,numeric)
-- a (smallint, smallint) call is ambiguous.
-- Only actMain has acmWordNum among the tables the carry-over queries join (they use it unqualified).
-- acmPassFlag '1' = approved; acmFinalKind NULL/'0' = open; acmBgtKind '1' = carried from acmBgtYear/acmBgtAcmNo
CREATE TABLE actMain (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmWordNum varchar(20) NULL,
  acmTopWordNum varchar(20) NULL,
  acmSourWordNum varchar(20) NULL,
  acmMarkDate datetime NULL,
  acmWorkUserNo varchar(10) NULL,
  acmWorkUnitNo varchar(10) NULL,
  acmBgtUnitNo varchar(10) NULL,
  acmMemo nvarchar(200) NULL,
  acmFinalKind varchar(2) NULL,
  acmPassFlag varchar(2) NULL,
  acmBgtKind varchar(2) NULL,
  acmBgtYear int NULL,
  acmBgtAcmNo int NULL,
  CONSTRAINT PK_actMain PRIMARY KEY (acmYear, acmNo)
)
GO
CREATE TABLE actMain1 (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL,
  acmMarkDate datetime NULL,
  acmWorkUserNo varchar(10) NULL,
  acmWorkUnitNo varchar(10) NULL,
  acmBgtUnitNo varchar(10) NULL,
  acmMemo nvarchar(200) NULL,
  acmFinalKind varchar(2) NULL,
  acmPassFlag varchar(2) NULL,
  CONSTRAINT PK_actMain1 PRIMARY KEY (acmYear, acmNo, acmNo1)
)
GO
CREATE TABLE actMain2 (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL,
  acmNo2 int NOT NULL,
  acmMemo nvarchar(200) NULL,
  CONSTRAINT PK_actMain2 PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2)
)
GO
-- acvBgtKindSet: '1' 應付歲出款, '2' 保留數準備
CREATE TABLE actVisa (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acvNo int NOT NULL,
  acvMoney money NULL,
  acvMemo nvarchar(200) NULL,
  acvPlanCode varchar(20) NULL,
  acvOutlayCode varchar(10) NULL,
  acvOutlayYear int NULL,
  acvBgtSourceCode varchar(5) NULL,
  acvBizCode varchar(10) NULL,
  acvAccKind varchar(2) NULL,
  acvBgtKindSet varchar(2) NULL,
  CONSTRAINT PK_actVisa PRIMARY KEY (acmYear, acmNo, acvNo)
)
GO
CREATE TABLE actVisa1 (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL,
  acmNoPrv int NULL,
  acvNo int NOT NULL,
  acvNo1 int NOT NULL,
  acvMoney money NULL,
  acvMemo nvarchar(200) NULL,
  acvPlanCode varchar(20) NULL,
  acvOutlayCode varchar(10) NULL,
  acvOutlayYear int NULL,
  acvBgtSourceCode varchar(5) NULL,
  acvBizCode varchar(10) NULL,
  acvAccKind varchar(2) NULL,
  acvBgtKindSet varchar(2) NULL,
  CONSTRAINT PK_actVisa1 PRIMARY KEY (acmYear, acmNo, acmNo1, acvNo, acvNo1)
)
GO
CREATE TABLE actVisa2 (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL,
  acmNo2 int NOT NULL,
  acmNoPrv int NULL,
  acvNo int NOT NULL,
  acvNo1 int NOT NULL,
  acvNo2 int NOT NULL,
  acvMoney money NULL,
  acvMemo nvarchar(200) NULL,
  acvPlanCode varchar(20) NULL,
  acvOutlayCode varchar(10) NULL,
  acvOutlayYear int NULL,
  acvBgtSourceCode varchar(5) NULL,
  acvBizCode varchar(10) NULL,
  acvAccKind varchar(2) NULL,
  acvBgtKindSet varchar(2) NULL,
  CONSTRAINT PK_actVisa2 PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2)
)
GO
-- "More" visa tables (additional amounts on a visa line); same columns, no key
CREATE TABLE actVisaMore (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acvNo int NOT NULL,
  acvMoney money NULL,
  acvMemo nvarchar(200) NULL,
  acvPlanCode varchar(20) NULL,
  acvOutlayCode varchar(10) NULL,
  acvOutlayYear int NULL,
  acvBgtSourceCode varchar(5) NULL,
  acvBizCode varchar(10) NULL,
  acvAccKind varchar(2) NULL,
  acvBgtKindSet varchar(2) NULL
)
GO
CREATE TABLE actVisa1More (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL,
  acmNoPrv int NULL,
  acvNo int NOT NULL,
  acvNo1 int NOT NULL,
  acvMoney money NULL,
  acvMemo nvarchar(200) NULL,
  acvPlanCode varchar(20) NULL,
  acvOutlayCode varchar(10) NULL,
  acvOutlayYear int NULL,
  acvBgtSourceCode varchar(5) NULL,
  acvBizCode varchar(10) NULL,
  acvAccKind varchar(2) NULL,
  acvBgtKindSet varchar(2) NULL
)
GO
CREATE TABLE actVisa2More (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL,
  acmNo2 int NOT NULL,
  acmNoPrv int NULL,
  acvNo int NOT NULL,
  acvNo1 int NOT NULL,
  acvNo2 int NOT NULL,
  acvMoney money NULL,
  acvMemo nvarchar(200) NULL,
  acvPlanCode varchar(20) NULL,
  acvOutlayCode varchar(10) NULL,
  acvOutlayYear int NULL,
  acvBgtSourceCode varchar(5) NULL,
  acvBizCode varchar(10) NULL,
  acvAccKind varchar(2) NULL,
  acvBgtKindSet varchar(2) NULL
)
GO
-- payments; acpPayKind '1' payment, '2' reserve pay (結轉保留)
CREATE TABLE actPay (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL DEFAULT 0,
  acpPayYear int NOT NULL,
  acpPayNo int NOT NULL,
  acpPayKind varchar(2) NULL,
  acpPayDate datetime NULL,
  acpWorkUnitNo varchar(10) NULL,
  acpTeaCode varchar(5) NULL,
  acpMarkUnitNo varchar(10) NULL,
  acpMarkUserNo varchar(10) NULL,
  acpMoney money NULL,
  acpMemo nvarchar(200) NULL,
  acpPassFlag varchar(2) NULL,
  CreateDTime datetime NULL,
  CreateUser nvarchar(20) NULL,
  CONSTRAINT PK_actPay PRIMARY KEY (acmYear, acmNo, acpPayYear, acpPayNo)
)
GO
-- payment lines; acvPrePayFlag '0'/NULL true payment, '1' temporary payment (暫付);
-- acvSubNo 1 = normal, 2 = reserve line of a kind-2 pay
CREATE TABLE actPayVisa (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL DEFAULT 0,
  acmNo2 int NOT NULL DEFAULT 0,
  acmNoPrv int NULL,
  acvNo int NOT NULL,
  acvNo1 int NOT NULL DEFAULT 0,
  acvNo2 int NOT NULL DEFAULT 0,
  acpPayYear int NOT NULL,
  acpPayNo int NOT NULL,
  acvSubNo int NOT NULL DEFAULT 1,
  acvMoney money NULL,
  acvAdjustMoney money NULL,
  acvPrePayFlag varchar(2) NULL,
  acvPlanCode varchar(20) NULL,
  acvOutlayYear int NULL,
  acvOutlayCode varchar(10) NULL,
  acvBgtSourceCode varchar(5) NULL,
  acvAccKind varchar(2) NULL,
  acvBizCode varchar(10) NULL,
  acvMemo nvarchar(200) NULL,
  CONSTRAINT PK_actPayVisa PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvNo1, acvNo2, acpPayYear, acpPayNo, acvSubNo)
)
GO
-- offsets of temporary payments (keys point at the actPayVisa line that is offset)
CREATE TABLE actPayVisa1 (
  acmYear int NOT NULL,
  acmNo int NOT NULL,
  acmNo1 int NOT NULL DEFAULT 0,
  acmNo2 int NOT NULL DEFAULT 0,
  acvNo int NOT NULL,
  acvNo1 int NOT NULL DEFAULT 0,
  acvNo2 int NOT NULL DEFAULT 0,
  acpPayYear int NOT NULL,
  acpPayNo int NOT NULL,
  acvSubNo int NOT NULL DEFAULT 1,
  acvMoney money NULL,
  acvAdjustMoney money NULL
)
GO
-- carry-over reasons (only these five columns: the carry-over queries use other names unqualified)
CREATE TABLE actExtraDtl (
  acmYear int NULL,
  acmNo int NULL,
  acmNo1 int NULL,
  acmWordNum varchar(20) NULL,
  acmReason nvarchar(200) NULL
)
GO
