-- The add-on's database objects: its user tables (@C2xxx, and the @B2xxx tables of the stock
-- module that this module reads) and procedure C2_InitcostAccounting. MariaDB.
CREATE OR REPLACE TABLE `@C2010` (Code VARCHAR(50) PRIMARY KEY, Name VARCHAR(100), U_Status VARCHAR(10), U_WipAcct VARCHAR(15),
  U_WipActN VARCHAR(100), U_DstByCC CHAR(1) DEFAULT 'N', U_DimCode VARCHAR(10));
CREATE OR REPLACE TABLE `@C2011` (Code VARCHAR(50), LineId INT, U_OcrCode VARCHAR(8), U_OcrName VARCHAR(100), U_Code VARCHAR(50),
  U_Name VARCHAR(100), U_Unit VARCHAR(20), PRIMARY KEY (Code, LineId));
CREATE OR REPLACE TABLE `@C2012` (Code VARCHAR(50), LineId INT, U_OcrCode VARCHAR(8), U_OcrName VARCHAR(100), U_AcctCode VARCHAR(15),
  U_AcctName VARCHAR(100), U_GetBlMd VARCHAR(10), U_CreateJe CHAR(1), U_TrOcr1 CHAR(1), U_OcrCode1 VARCHAR(8), U_OcrName1 VARCHAR(100),
  U_TrOcr2 CHAR(1), U_OcrCode2 VARCHAR(8), U_OcrName2 VARCHAR(100), U_TrOcr3 CHAR(1), U_OcrCode3 VARCHAR(8), U_OcrName3 VARCHAR(100),
  U_TrOcr4 CHAR(1), U_OcrCode4 VARCHAR(8), U_OcrName4 VARCHAR(100), U_TrOcr5 CHAR(1), U_OcrCode5 VARCHAR(8), U_OcrName5 VARCHAR(100),
  PRIMARY KEY (Code, LineId));
CREATE OR REPLACE TABLE `@C2013` (Code VARCHAR(50), LineId INT, U_OcrCode VARCHAR(8), U_OcrName VARCHAR(100), PRIMARY KEY (Code, LineId));
CREATE OR REPLACE TABLE `@C2020` (Code VARCHAR(50) PRIMARY KEY, Name VARCHAR(100), U_Source VARCHAR(10), U_GetSql TEXT, U_LinkSql TEXT);
CREATE OR REPLACE TABLE `@C2060` (Code VARCHAR(50) PRIMARY KEY, Name VARCHAR(100), U_DistMtd VARCHAR(10), U_DimCode VARCHAR(10), U_IntPrd VARCHAR(10),
  U_IntName VARCHAR(100), U_bginAcct VARCHAR(15), U_bginAcN VARCHAR(100), U_UnOutAct VARCHAR(15), U_SQLTxt TEXT);
CREATE OR REPLACE TABLE `@C2070` (Code VARCHAR(50) PRIMARY KEY, Name VARCHAR(100), U_Factor1 CHAR(1), U_Factor2 CHAR(1), U_Factor3 CHAR(1),
  U_Factor4 CHAR(1), U_Factor5 CHAR(1));
CREATE OR REPLACE TABLE `@C2080` (Code VARCHAR(50) PRIMARY KEY, Name VARCHAR(100), U_Factor1 DECIMAL(19,6), U_Factor2 DECIMAL(19,6),
  U_Factor3 DECIMAL(19,6), U_Factor4 DECIMAL(19,6), U_Factor5 DECIMAL(19,6));
CREATE OR REPLACE TABLE `@C2090` (Code VARCHAR(50) PRIMARY KEY, Name VARCHAR(100));
CREATE OR REPLACE TABLE `@C2091` (Code VARCHAR(50), LineId INT, U_Name VARCHAR(100), U_Active CHAR(1), PRIMARY KEY (Code, LineId));
CREATE OR REPLACE TABLE `@C2120` (DocEntry INT PRIMARY KEY, DocNum INT, Status CHAR(1) DEFAULT 'O', U_IntPrd INT, U_IntName VARCHAR(100),
  U_DocDate DATE, U_UpType VARCHAR(10), U_Confirm CHAR(1) DEFAULT 'N');
-- Opening receipts (@C2121), deliveries (@C2122), adjustments (@C2123) and production issues (@C2124).
CREATE OR REPLACE TABLE `@C2121` (DocEntry INT, LineId INT, U_BsType VARCHAR(20), U_BsEntry INT, U_BsNum INT, U_BsLine INT,
  U_ItemCode VARCHAR(50), U_ItemVer VARCHAR(20), U_ItemName VARCHAR(200), U_WhsCode VARCHAR(8), U_WhsName VARCHAR(100),
  U_CardCode VARCHAR(15), U_CardName VARCHAR(100), U_Memo VARCHAR(254), U_BBSType VARCHAR(20), U_BBEntry INT, U_BBNum INT,
  U_BBLine INT, U_LineTtl DECIMAL(19,6), U_Qty DECIMAL(19,6), U_Price DECIMAL(19,6), U_Unit VARCHAR(20), U_ItemGrp INT,
  U_GLMethod CHAR(1), U_InvAcct VARCHAR(15), U_InvActN VARCHAR(100), U_AcctCode VARCHAR(15), U_AcctName VARCHAR(100),
  U_OcrCode1 VARCHAR(8), U_OcrCode2 VARCHAR(8), U_OcrCode3 VARCHAR(8), U_OcrCode4 VARCHAR(8), U_OcrCode5 VARCHAR(8),
  U_OcrName1 VARCHAR(100), U_OcrName2 VARCHAR(100), U_OcrName3 VARCHAR(100), U_OcrName4 VARCHAR(100), U_OcrName5 VARCHAR(100),
  U_DocDate DATE, PRIMARY KEY (DocEntry, LineId));
CREATE OR REPLACE TABLE `@C2122` LIKE `@C2121`;
CREATE OR REPLACE TABLE `@C2123` LIKE `@C2121`;
CREATE OR REPLACE TABLE `@C2124` LIKE `@C2121`;
ALTER TABLE `@C2124` ADD U_WoEntry INT, ADD U_WoNum INT;
CREATE OR REPLACE TABLE `@C2125` (DocEntry INT, LineId INT, U_WoEntry INT, U_WoNum INT, U_ItemCode VARCHAR(50), U_ItemVer VARCHAR(20),
  U_ItemName VARCHAR(200), U_Memo VARCHAR(254), U_Qty DECIMAL(19,6), U_Unit VARCHAR(20), U_DocDate DATE, U_ClTotal DECIMAL(19,6),
  U_YSTotal DECIMAL(19,6), U_Total DECIMAL(19,6), PRIMARY KEY (DocEntry, LineId));
CREATE OR REPLACE TABLE `@C2126` (DocEntry INT, LineId INT, U_WoEntry INT, U_WoNum INT, U_ItemCode VARCHAR(50), U_ItemName VARCHAR(100),
  U_AcctCode VARCHAR(15), U_AcctName VARCHAR(100), U_InvAcct VARCHAR(15), U_InvActN VARCHAR(100), U_LineTtl DECIMAL(19,6),
  U_Memo VARCHAR(254), PRIMARY KEY (DocEntry, LineId));
-- Stock module tables this module reads: its settings (@B2010), cost group warehouses (@B2021) and the
-- period document (@B2060) with its journal types (@B2061), journal lines (@B2062) and source documents (@B2065).
CREATE OR REPLACE TABLE `@B2010` (Code VARCHAR(50) PRIMARY KEY, Name VARCHAR(100), U_InvtMtd VARCHAR(10), U_APMode VARCHAR(10),
  U_UseShpAt VARCHAR(10), U_ShpByCd VARCHAR(10), U_CostCfg VARCHAR(10));
CREATE OR REPLACE TABLE `@B2021` (Code VARCHAR(50), LineId INT, U_WhsCode VARCHAR(8), PRIMARY KEY (Code, LineId));
CREATE OR REPLACE TABLE `@B2060` (DocEntry INT PRIMARY KEY, DocNum INT, Period INT, Status CHAR(1) DEFAULT 'O');
CREATE OR REPLACE TABLE `@B2061` (DocEntry INT, LineId INT, U_LineType CHAR(1), U_VisOrd INT, U_Name VARCHAR(100), U_Object VARCHAR(20),
  U_Code VARCHAR(20), U_Memo VARCHAR(254), U_LineSts CHAR(1), U_DocDate DATE, PRIMARY KEY (DocEntry, LineId));
CREATE OR REPLACE TABLE `@B2062` (DocEntry INT, LineId INT, U_VisOrd INT, U_Code VARCHAR(20), U_Name VARCHAR(100), U_AcctCode VARCHAR(15),
  U_AcctName VARCHAR(100), U_Debit DECIMAL(19,6), U_Credit DECIMAL(19,6), U_OcrCode1 VARCHAR(8), U_OcrName1 VARCHAR(100),
  U_OcrCode2 VARCHAR(8), U_OcrName2 VARCHAR(100), U_OcrCode3 VARCHAR(8), U_OcrName3 VARCHAR(100), U_OcrCode4 VARCHAR(8),
  U_OcrName4 VARCHAR(100), U_OcrCode5 VARCHAR(8), U_OcrName5 VARCHAR(100), U_LineType CHAR(1), U_Memo VARCHAR(254),
  U_Ref1 VARCHAR(100), U_Ref2 VARCHAR(100), U_Ref3 VARCHAR(100), U_CardCode VARCHAR(15), U_CardName VARCHAR(100),
  PRIMARY KEY (DocEntry, LineId));
CREATE OR REPLACE TABLE `@B2065` (DocEntry INT, LineId INT, U_Code VARCHAR(20), U_TrsType VARCHAR(20), U_BsEntry INT, U_BsNum INT,
  U_DocDate DATE, U_Desc VARCHAR(254), U_LineSts CHAR(1), U_TransId INT, U_Memo VARCHAR(254), U_Ref1 VARCHAR(100),
  U_Ref2 VARCHAR(100), U_Ref3 VARCHAR(100), U_CardCode VARCHAR(15), U_CardName VARCHAR(100), PRIMARY KEY (DocEntry, LineId));
-- Mode 1 rebuilds the opening types' lines of the opening period's @B2060 document (made when there
-- is none) from the opening document (@C2120): per line table one group line and one type line
-- (@B2061), journal lines summed per account and side, each line's U_LineTtl debiting U_InvAcct and
-- crediting U_AcctCode (@B2062), and the source documents (@B2065). Other lines of the document stay.
DELIMITER $$
CREATE OR REPLACE PROCEDURE C2_InitcostAccounting(OUT OutError INT, OUT OutError_message VARCHAR(2000), IN pMode INT)
proc: BEGIN
  DECLARE vPeriod, vDocEntry, vB2060, vLine INT;
  DECLARE vStatus CHAR(1);
  DECLARE vDocDate DATE;
  SET OutError = 1;
  IF IFNULL(pMode, 0) <> 1 THEN SET OutError_message = '不支持的处理模式'; LEAVE proc; END IF;
  SET vPeriod = (SELECT NULLIF(U_IntPrd, '') FROM `@C2060` WHERE Code = 'C2');
  IF vPeriod IS NULL THEN SET OutError_message = '期初期间没有设置'; LEAVE proc; END IF;
  SELECT DocEntry, Status, U_DocDate INTO vDocEntry, vStatus, vDocDate FROM `@C2120` ORDER BY DocEntry LIMIT 1;
  IF vDocEntry IS NULL THEN SET OutError_message = '没有期初单据'; LEAVE proc; END IF;
  IF vStatus = 'C' THEN SET OutError_message = '期初单据已过账'; LEAVE proc; END IF;

  CREATE OR REPLACE TEMPORARY TABLE C2InitLines AS
    SELECT 1 VisOrd, '@C2121' Src, '期初采购收货' Name, U_InvAcct InvAcct, U_AcctCode AcctCode, U_LineTtl LineTtl,
           U_BsType TrsType, U_BsEntry BsEntry, U_BsNum BsNum, U_DocDate DocDate, U_Memo Memo, U_CardCode CardCode, U_CardName CardName FROM `@C2121` WHERE DocEntry = vDocEntry
    UNION ALL SELECT 2, '@C2122', '期初销售交货', U_InvAcct, U_AcctCode, U_LineTtl, U_BsType, U_BsEntry, U_BsNum, U_DocDate, U_Memo, U_CardCode, U_CardName FROM `@C2122` WHERE DocEntry = vDocEntry
    UNION ALL SELECT 3, '@C2123', '期初库存调整', U_InvAcct, U_AcctCode, U_LineTtl, U_BsType, U_BsEntry, U_BsNum, U_DocDate, U_Memo, U_CardCode, U_CardName FROM `@C2123` WHERE DocEntry = vDocEntry
    UNION ALL SELECT 4, '@C2124', '期初生产领料', U_InvAcct, U_AcctCode, U_LineTtl, U_BsType, U_BsEntry, U_BsNum, U_DocDate, U_Memo, U_CardCode, U_CardName FROM `@C2124` WHERE DocEntry = vDocEntry
    UNION ALL SELECT 5, '@C2126', '期初生产费用', U_InvAcct, U_AcctCode, U_LineTtl, '202', U_WoEntry, U_WoNum, vDocDate, U_Memo, NULL, NULL FROM `@C2126` WHERE DocEntry = vDocEntry;

  SET vB2060 = (SELECT DocEntry FROM `@B2060` WHERE Period = vPeriod ORDER BY DocEntry LIMIT 1);
  IF vB2060 IS NULL THEN
    SET vB2060 = (SELECT IFNULL(MAX(DocEntry), 0) + 1 FROM `@B2060`);
    INSERT INTO `@B2060` (DocEntry, DocNum, Period, Status) VALUES (vB2060, vB2060, vPeriod, 'O');
  END IF;
  DELETE FROM `@B2061` WHERE DocEntry = vB2060 AND U_Code IN ('@C2121', '@C2122', '@C2123', '@C2124', '@C2126');
  DELETE FROM `@B2062` WHERE DocEntry = vB2060 AND U_Code IN ('@C2121', '@C2122', '@C2123', '@C2124', '@C2126');
  DELETE FROM `@B2065` WHERE DocEntry = vB2060 AND U_Code IN ('@C2121', '@C2122', '@C2123', '@C2124', '@C2126');

  SET vLine = (SELECT IFNULL(MAX(LineId), 0) FROM `@B2061` WHERE DocEntry = vB2060);
  INSERT INTO `@B2061` (DocEntry, LineId, U_LineType, U_VisOrd, U_Name, U_Object, U_Code)
    SELECT vB2060, vLine + 2 * DENSE_RANK() OVER (ORDER BY VisOrd) - 1, '1', VisOrd, Name, Src, Src FROM (SELECT DISTINCT VisOrd, Name, Src FROM C2InitLines) g;
  INSERT INTO `@B2061` (DocEntry, LineId, U_LineType, U_VisOrd, U_Name, U_Object, U_Code, U_Memo, U_LineSts, U_DocDate)
    SELECT vB2060, vLine + 2 * DENSE_RANK() OVER (ORDER BY VisOrd), '2', VisOrd, Name, Src, Src, Name, 'O', vDocDate FROM (SELECT DISTINCT VisOrd, Name, Src FROM C2InitLines) g;

  SET vLine = (SELECT IFNULL(MAX(LineId), 0) FROM `@B2062` WHERE DocEntry = vB2060);
  INSERT INTO `@B2062` (DocEntry, LineId, U_VisOrd, U_Code, U_Name, U_AcctCode, U_AcctName, U_Debit, U_Credit)
    SELECT vB2060, vLine + ROW_NUMBER() OVER (ORDER BY j.VisOrd, j.InvAcct), j.VisOrd, j.Src, j.Name, j.InvAcct, a.AcctName, j.Amt, 0
    FROM (SELECT VisOrd, Src, Name, InvAcct, SUM(LineTtl) Amt FROM C2InitLines GROUP BY VisOrd, Src, Name, InvAcct) j
    LEFT JOIN OACT a ON a.AcctCode = j.InvAcct;
  SET vLine = (SELECT IFNULL(MAX(LineId), 0) FROM `@B2062` WHERE DocEntry = vB2060);
  INSERT INTO `@B2062` (DocEntry, LineId, U_VisOrd, U_Code, U_Name, U_AcctCode, U_AcctName, U_Debit, U_Credit)
    SELECT vB2060, vLine + ROW_NUMBER() OVER (ORDER BY j.VisOrd, j.AcctCode), j.VisOrd, j.Src, j.Name, j.AcctCode, a.AcctName, 0, j.Amt
    FROM (SELECT VisOrd, Src, Name, AcctCode, SUM(LineTtl) Amt FROM C2InitLines GROUP BY VisOrd, Src, Name, AcctCode) j
    LEFT JOIN OACT a ON a.AcctCode = j.AcctCode;

  SET vLine = (SELECT IFNULL(MAX(LineId), 0) FROM `@B2065` WHERE DocEntry = vB2060);
  INSERT INTO `@B2065` (DocEntry, LineId, U_Code, U_TrsType, U_BsEntry, U_BsNum, U_DocDate, U_Desc, U_LineSts, U_CardCode, U_CardName)
    SELECT vB2060, vLine + ROW_NUMBER() OVER (ORDER BY VisOrd, TrsType, BsEntry), Src, TrsType, BsEntry, BsNum, DocDate, Memo, 'O', CardCode, CardName
    FROM (SELECT VisOrd, Src, TrsType, BsEntry, MAX(BsNum) BsNum, MAX(DocDate) DocDate, MAX(Memo) Memo, MAX(CardCode) CardCode, MAX(CardName) CardName
          FROM C2InitLines GROUP BY VisOrd, Src, TrsType, BsEntry) d;
  DROP TEMPORARY TABLE C2InitLines;
  SET OutError = 0, OutError_message = '';
END$$
DELIMITER ;
