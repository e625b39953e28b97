-- The accounting tables the yearly aggregation (FrmCopyData) reads, the attachment list of the report-6 rows,
-- the report notes, and dbo.GetActEntrustFilesMemoV1. Runs on PostgreSQL after db/schema.sql.

-- Cases (動支): one row a case; acmBgtUnitNo empty means the work unit is the budget unit.
-- acmSubsidyCode names the subsidy recipient of a subsidy case (codSubsidyCode).
CREATE TABLE actMain (acmYear smallint, acmNo int, acmWordNum varchar(50), acmMemo varchar(2000), acmPayName varchar(200),
  acmBgtYear smallint, acmBgtUnitNo varchar(10), acmWorkUnitNo varchar(10), acmWorkUserNo varchar(20),
  acmProdCaseVDate timestamp, acmProdCaseEDate timestamp, acmSubsidyCode varchar(20),
  PRIMARY KEY (acmYear, acmNo));

-- Visa lines of a case (sub-application acmNo1, award acmNo2): budget coding, the visa (award) amount and its adjustment.
CREATE TABLE actVisa (acmYear smallint, acmNo int, acmNo1 int, acmNo2 int,
  acvOutlayYear smallint, acvOutlayCode varchar(20), acvPlanCode varchar(30), acvMoney numeric(15,0), acvAdjustMoney numeric(15,0),
  PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2));

-- Payments and year-end entries of a visa line: the accounting rows of the reports, dated by acpMarkDate.
-- acpPayNo1 is the offset (沖銷) number of the payment, 0 when none.
CREATE TABLE actPay (acmYear smallint, acmNo int, acmNo1 int, acmNo2 int, acpPayNo int, acpPayNo1 int DEFAULT 0,
  acpMarkDate timestamp, acpRealPayMoney numeric(15,0), acpPayableMoney numeric(15,0), acpKeepMoney numeric(15,0),
  acpTempPayMoney numeric(15,0), acpReturnMoney numeric(15,0), acpReturnDate timestamp,
  PRIMARY KEY (acmYear, acmNo, acmNo1, acmNo2, acpPayNo));

-- Subsidy recipients: name and category.
CREATE TABLE codSubsidyCode (subCode varchar(20) PRIMARY KEY, subName varchar(200), subCatName varchar(100));

-- Attachments of the report-6 rows (fileSourKeys = prjYear:prjCaseNo; filePath holds fileDetail.fidDNo).
CREATE TABLE ficEntrustFiles (fileYear smallint, fileNo int, filePath varchar(500), fileName varchar(300), fileAliasNo int,
  fileSourKeys varchar(30), PRIMARY KEY (fileYear, fileNo));

-- The memo notes the year's working rows of a report (rptFlag 6 or 7) cite.
CREATE TABLE codReportMemo (rptYear smallint, rptFlag varchar(1), memoNo int, memoKeys varchar(30), memoContent varchar(2000),
  PRIMARY KEY (rptYear, rptFlag, memoNo));

-- The attached file names of one report-6 row, in file order; NULL when it has none.
CREATE OR REPLACE FUNCTION dbo.GetActEntrustFilesMemoV1(keys varchar) RETURNS varchar
  LANGUAGE sql STABLE AS $$
  SELECT string_agg(fileName, '、' ORDER BY fileNo) FROM ficEntrustFiles WHERE fileSourKeys = keys
$$;
