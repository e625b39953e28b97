-- Schema of the tables the pages use, for the PostgreSQL behind the SQL Server stand-in.
-- Column types keep SQL Server's meaning of the given SQL: money columns are numeric (IsNull(x,'')=''
-- is true for 0), dates are timestamps, the report marks ('V' or '') and flags are varchar.
CREATE SCHEMA IF NOT EXISTS dbo;

-- Units (budget and work units).
CREATE TABLE codUnit (untUnitNo varchar(10) PRIMARY KEY, untUnitName varchar(100));

-- Menus of the larger system and the menus each account may open.
CREATE TABLE sysMenu (PK_MnuNo int PRIMARY KEY, mnuName varchar(100), mnuUrl varchar(200), mnuMode varchar(200));
CREATE TABLE sysUserMenu (usrAccount varchar(50), PK_MnuNo int, PRIMARY KEY (usrAccount, PK_MnuNo));

-- Plan and outlay codes, by code version (ROC year).
CREATE TABLE codPlanCode (codCodeVer smallint, plnPlanCode varchar(30), plnPlanName varchar(200), plnLevel int,
  plnCreateDate timestamp, plnStopFlag varchar(1), plnStopDate timestamp, PRIMARY KEY (codCodeVer, plnPlanCode));
CREATE TABLE codOutlayCode (codCodeVer smallint, oulOutlayCode varchar(20), oulOutlayName varchar(200), PRIMARY KEY (codCodeVer, oulOutlayCode));

-- Report 6: the working rows of entrusted work.
CREATE TABLE ficEntrustDataFinal (
  prjYear smallint, prjCaseNo int, prjCaseNum int, PayName varchar(200), acmMemo varchar(2000), V2Money numeric(15,0),
  ContractDate timestamp, ContractBDate timestamp, ContractEDate timestamp, ContractEDateMemo varchar(500), PlanName varchar(200),
  AcpPayMoney numeric(15,0), VisaMoney numeric(15,0), ReserveMoney numeric(15,0), TotalMoney numeric(15,0),
  gov_y varchar(10), gov_n varchar(10), auth_a varchar(10), auth_s varchar(10), auth_o varchar(10),
  report_y varchar(10), report_n varchar(10), judge_y varchar(10), judge_n varchar(10),
  proc_s varchar(10), proc_p varchar(10), proc_o varchar(500), check_y varchar(10), check_n varchar(10), memo1 varchar(2000),
  CreateDTime timestamp, CreateUser varchar(50), ModifyDTime timestamp, ModifyUser varchar(50),
  PassFlag varchar(1), PassDate timestamp, PassDTime timestamp, PassUser varchar(50), AutoSaveFlag varchar(1),
  NoV2MoneyFlag varchar(1), NoContractDateFlag varchar(1), NoContractBDateFlag varchar(1), NoContractEDateFlag varchar(1),
  attachFilesCode varchar(50), attachMemo varchar(2000),
  acmWordNum varchar(50), acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20), WorkDepName varchar(100),
  acvOutlayYear smallint, acvOutlayCode varchar(20), acvPlanCode varchar(30), actKeys varchar(100),
  acmBgtYear smallint, acpTempPayMoney numeric(15,0), acmNo1 int, acmNo2 int, acpPayNo int, acmNo int,
  acvAdjustMoney numeric(15,0), acmProdCaseVDate timestamp, acmProdCaseEDate timestamp,
  VisaMoneyLeft numeric(15,0), acmWordNumFull varchar(50), acpMarkDate timestamp,
  PRIMARY KEY (prjYear, prjCaseNo));

-- Report 7: the working rows of subsidies.
CREATE TABLE ficSubsidyDataFinal (
  prjYear smallint, prjCaseNo int, prjCaseNum int, OulName varchar(200), acmMemo varchar(2000), PlanName varchar(200),
  subsidy_y varchar(10), subsidy_n varchar(10), PayMoney numeric(15,0), KeepMoney numeric(15,0), TotalMoney numeric(15,0),
  finish_y varchar(10), finish_n varchar(10), bgt_y varchar(10), bgt_n varchar(10), unfinishmemo varchar(2000),
  ReturnMoney numeric(15,0), markdate timestamp, check_y varchar(10), check_n varchar(10), memo1 varchar(2000), subsidykind varchar(1),
  CreateDTime timestamp, CreateUser varchar(50), ModifyDTime timestamp, ModifyUser varchar(50),
  PassFlag varchar(1), PassDate timestamp, PassUser varchar(50), PassDTime timestamp,
  attachFilesCode varchar(50), attachMemo varchar(2000), AutoSaveFlag varchar(1),
  acmWordNum varchar(50), acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20), WorkDepName varchar(100),
  acvOutlayYear smallint, acvOutlayCode varchar(20), acvPlanCode varchar(30), actKeys varchar(100),
  PayName varchar(200), acmNo int, acmNo1 int, acmNo2 int, acpPayNo int, acpPayNo1 int,
  AcpRealPayMoney numeric(15,0), AcpTempPayMoney numeric(15,0), acmWordNumFull varchar(50),
  acmSubsidyCode varchar(20), ReturnDate timestamp, SubCatName varchar(100),
  PRIMARY KEY (prjYear, prjCaseNo));

-- The memo notes a row may cite, and the notes each row cites (PrjCaseKeys = prjYear:prjCaseNo).
CREATE TABLE ficEntrustMemo (memoYear smallint, memoNo int, memoKeys varchar(30), memoContent varchar(2000), memoShowFlag varchar(1), PRIMARY KEY (memoYear, memoNo));
CREATE TABLE ficSubsidyMemo (memoYear smallint, memoNo int, memoKeys varchar(30), memoContent varchar(2000), memoShowFlag varchar(1), PRIMARY KEY (memoYear, memoNo));
CREATE TABLE RelEntrustMemoFinal (PrjCaseKeys varchar(30), MemoKeys varchar(30));
CREATE TABLE RelSubSidyMemoFinal (PrjCaseKeys varchar(30), MemoKeys varchar(30));
