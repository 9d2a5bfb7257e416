-- STAND-IN SCHEMA, not part of the product: the system and business tables of the ERP client's
-- database that the code reads and writes, for the data API stand-in on MariaDB (sql_mode MSSQL).
-- Each company is one database, created from this file on its first connection.
-- Statements end with ";" at the end of a line.

-- Company: its information (one row) and administration settings (one row).
CREATE TABLE CINF (CompnyName VARCHAR(100), CompnyAddr VARCHAR(254), Country VARCHAR(3), MainCurncy VARCHAR(3),
  SysCurrncy VARCHAR(3), InstallNo VARCHAR(32), Version INT);
INSERT INTO CINF VALUES ('Stand-in Company', '', 'FR', 'EUR', 'EUR', '0000000000', 1000000);
CREATE TABLE OADM (DecSep VARCHAR(1), ThousSep VARCHAR(1), PriceDec INT, SumDec INT, TreePricOn CHAR(1));
INSERT INTO OADM VALUES (',', ' ', 2, 2, 'N');

-- Users of the client (manager is a superuser) and their permissions (F full, R read-only, N none).
CREATE TABLE OUSR (USERID INT NOT NULL PRIMARY KEY, USER_CODE VARCHAR(25) NOT NULL UNIQUE, U_NAME VARCHAR(155),
  SUPERUSER CHAR(1) NOT NULL DEFAULT 'N', E_Mail VARCHAR(100), Locked CHAR(1) NOT NULL DEFAULT 'N');
INSERT INTO OUSR (USERID, USER_CODE, U_NAME, SUPERUSER) VALUES (1, 'manager', 'manager', 'Y');
CREATE TABLE USR3 (UserLink INT NOT NULL, PermId VARCHAR(20) NOT NULL, Permission CHAR(1), PRIMARY KEY (UserLink, PermId));

-- User metadata: tables, fields and their valid values, keys and their columns.
CREATE TABLE OUTB (TableName VARCHAR(50) NOT NULL PRIMARY KEY, Descr VARCHAR(100), TblNum INT NOT NULL,
  ObjectType INT NOT NULL DEFAULT 0, Archivable CHAR(1) DEFAULT 'N');
CREATE TABLE CUFD (TableID VARCHAR(50) NOT NULL, FieldID INT NOT NULL, AliasID VARCHAR(50) NOT NULL, Descr VARCHAR(80),
  TypeID CHAR(1), EditType CHAR(1), SizeID INT, EditSize INT, Dflt VARCHAR(254), NotNull CHAR(1) DEFAULT 'N',
  IndexID CHAR(1) DEFAULT 'N', RTable VARCHAR(50), PRIMARY KEY (TableID, FieldID));
CREATE TABLE UFD1 (TableID VARCHAR(50) NOT NULL, FieldID INT NOT NULL, IndexID INT NOT NULL, FldValue VARCHAR(254),
  Descr VARCHAR(254), PRIMARY KEY (TableID, FieldID, IndexID));
CREATE TABLE OUKD (TableName VARCHAR(50) NOT NULL, KeyID INT NOT NULL, KeyName VARCHAR(50), UniqueKey CHAR(1) DEFAULT 'N',
  PRIMARY KEY (TableName, KeyID));
CREATE TABLE UKD1 (TableName VARCHAR(50) NOT NULL, KeyID INT NOT NULL, SubKeyID INT NOT NULL, ColAlias VARCHAR(50),
  PRIMARY KEY (TableName, KeyID, SubKeyID));

-- Objects of the database as SQL Server's catalogue names them (P procedure, FN function, V view, U table).
CREATE VIEW sysobjects AS
  SELECT ROUTINE_NAME AS name, IF(ROUTINE_TYPE = 'PROCEDURE', 'P', 'FN') AS xtype, IF(ROUTINE_TYPE = 'PROCEDURE', 'P', 'FN') AS type
  FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = DATABASE()
  UNION ALL
  SELECT TABLE_NAME, IF(TABLE_TYPE = 'VIEW', 'V', 'U'), IF(TABLE_TYPE = 'VIEW', 'V', 'U')
  FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE();

-- The client's common database: its services' settings (none here).
CREATE DATABASE IF NOT EXISTS "SBO-COMMON";
CREATE TABLE IF NOT EXISTS "SBO-COMMON".SLSP (CompID INT NOT NULL PRIMARY KEY, CompType VARCHAR(20));
CREATE TABLE IF NOT EXISTS "SBO-COMMON".SLSPP (CompID INT NOT NULL, ParamKey VARCHAR(50) NOT NULL, ParamValue VARCHAR(254),
  PRIMARY KEY (CompID, ParamKey));

-- Permission tree and its forms; query categories, user queries, formatted searches.
CREATE TABLE OUPT (PermId VARCHAR(20) NOT NULL PRIMARY KEY, Name VARCHAR(100), ParentId VARCHAR(20), Options INT);
CREATE TABLE UPT1 (PermId VARCHAR(20) NOT NULL, LineNum INT NOT NULL, FormType VARCHAR(20), PRIMARY KEY (PermId, LineNum));
CREATE TABLE OQCN (CategoryId INT NOT NULL PRIMARY KEY, CatName VARCHAR(100), PermMask VARCHAR(50));
CREATE TABLE OUQR (IntrnalKey INT NOT NULL PRIMARY KEY, QCategory INT NOT NULL, QName VARCHAR(100), QString LONGTEXT);
CREATE TABLE CSHS (IndexID INT NOT NULL PRIMARY KEY, FormID VARCHAR(20), ItemID VARCHAR(50), ColID VARCHAR(50) DEFAULT '-1',
  ActionT INT, QueryId INT, Refresh CHAR(1) DEFAULT 'N', FieldID VARCHAR(50), ByField CHAR(1) DEFAULT 'N');

-- Numbering: the next key of each object and the default series; the series and their next numbers.
CREATE TABLE ONNM (ObjectCode VARCHAR(20) NOT NULL PRIMARY KEY, AutoKey INT NOT NULL, DfltSeries INT);
INSERT INTO ONNM VALUES ('2', 1, 1), ('23', 1, 1), ('176', 1, 1), ('190', 1, 1);
CREATE TABLE NNM1 (ObjectCode VARCHAR(20) NOT NULL, Series INT NOT NULL, SeriesName VARCHAR(20), InitialNum INT,
  NextNumber INT, PRIMARY KEY (ObjectCode, Series));
INSERT INTO NNM1 VALUES ('2', 1, 'Manuel', 1, 1), ('23', 1, 'Primaire', 1, 1), ('176', 1, 'Primaire', 1, 1),
  ('190', 1, 'Primaire', 1, 1);

-- Items: groups, properties, manufacturers, bills of materials, price lists and prices, weight units,
-- warehouses.
CREATE TABLE OITB (ItmsGrpCod INT NOT NULL PRIMARY KEY, ItmsGrpNam VARCHAR(20));
CREATE TABLE OITG (ItmsTypCod INT NOT NULL PRIMARY KEY, ItmsGrpNam VARCHAR(20));
CREATE TABLE OMRC (FirmCode INT NOT NULL PRIMARY KEY, FirmName VARCHAR(30));
CREATE TABLE OITT (Code VARCHAR(50) NOT NULL PRIMARY KEY, HideComp CHAR(1) DEFAULT 'N');
CREATE TABLE OPLN (ListNum INT NOT NULL PRIMARY KEY, ListName VARCHAR(32));
INSERT INTO OPLN VALUES (1, 'Liste de prix 01');
CREATE TABLE ITM1 (ItemCode VARCHAR(50) NOT NULL, PriceList INT NOT NULL, Price DECIMAL(19,6), Currency VARCHAR(3),
  PRIMARY KEY (ItemCode, PriceList));
CREATE TABLE OWGT (UnitCode INT NOT NULL PRIMARY KEY, UnitDisply VARCHAR(10));
CREATE TABLE OWHS (WhsCode VARCHAR(8) NOT NULL PRIMARY KEY, WhsName VARCHAR(100));

-- Business partners, their contacts, addresses, payment methods, bank accounts and discount groups.
CREATE TABLE OCRD (CardCode VARCHAR(50) NOT NULL PRIMARY KEY, CardName VARCHAR(100), CardType CHAR(1) DEFAULT 'C',
  Series INT, CntctPrsn VARCHAR(90), ShipToDef VARCHAR(50), BillToDef VARCHAR(50), PymCode VARCHAR(15),
  PayBlock CHAR(1) DEFAULT 'N', PayBlckRef INT, BankCode VARCHAR(30), DflBranch VARCHAR(50), BankCountr VARCHAR(3),
  DflAccount VARCHAR(50), ListNum INT DEFAULT 1,
  QryGroup1 CHAR(1) DEFAULT 'N', QryGroup2 CHAR(1) DEFAULT 'N', QryGroup3 CHAR(1) DEFAULT 'N', QryGroup4 CHAR(1) DEFAULT 'N',
  QryGroup5 CHAR(1) DEFAULT 'N', QryGroup6 CHAR(1) DEFAULT 'N', QryGroup7 CHAR(1) DEFAULT 'N', QryGroup8 CHAR(1) DEFAULT 'N',
  QryGroup9 CHAR(1) DEFAULT 'N', QryGroup10 CHAR(1) DEFAULT 'N', QryGroup11 CHAR(1) DEFAULT 'N', QryGroup12 CHAR(1) DEFAULT 'N',
  QryGroup13 CHAR(1) DEFAULT 'N', QryGroup14 CHAR(1) DEFAULT 'N', QryGroup15 CHAR(1) DEFAULT 'N', QryGroup16 CHAR(1) DEFAULT 'N',
  QryGroup17 CHAR(1) DEFAULT 'N', QryGroup18 CHAR(1) DEFAULT 'N', QryGroup19 CHAR(1) DEFAULT 'N', QryGroup20 CHAR(1) DEFAULT 'N',
  QryGroup21 CHAR(1) DEFAULT 'N', QryGroup22 CHAR(1) DEFAULT 'N', QryGroup23 CHAR(1) DEFAULT 'N', QryGroup24 CHAR(1) DEFAULT 'N',
  QryGroup25 CHAR(1) DEFAULT 'N', QryGroup26 CHAR(1) DEFAULT 'N', QryGroup27 CHAR(1) DEFAULT 'N', QryGroup28 CHAR(1) DEFAULT 'N',
  QryGroup29 CHAR(1) DEFAULT 'N', QryGroup30 CHAR(1) DEFAULT 'N', QryGroup31 CHAR(1) DEFAULT 'N', QryGroup32 CHAR(1) DEFAULT 'N',
  QryGroup33 CHAR(1) DEFAULT 'N', QryGroup34 CHAR(1) DEFAULT 'N', QryGroup35 CHAR(1) DEFAULT 'N', QryGroup36 CHAR(1) DEFAULT 'N',
  QryGroup37 CHAR(1) DEFAULT 'N', QryGroup38 CHAR(1) DEFAULT 'N', QryGroup39 CHAR(1) DEFAULT 'N', QryGroup40 CHAR(1) DEFAULT 'N',
  QryGroup41 CHAR(1) DEFAULT 'N', QryGroup42 CHAR(1) DEFAULT 'N', QryGroup43 CHAR(1) DEFAULT 'N', QryGroup44 CHAR(1) DEFAULT 'N',
  QryGroup45 CHAR(1) DEFAULT 'N', QryGroup46 CHAR(1) DEFAULT 'N', QryGroup47 CHAR(1) DEFAULT 'N', QryGroup48 CHAR(1) DEFAULT 'N',
  QryGroup49 CHAR(1) DEFAULT 'N', QryGroup50 CHAR(1) DEFAULT 'N', QryGroup51 CHAR(1) DEFAULT 'N', QryGroup52 CHAR(1) DEFAULT 'N',
  QryGroup53 CHAR(1) DEFAULT 'N', QryGroup54 CHAR(1) DEFAULT 'N', QryGroup55 CHAR(1) DEFAULT 'N', QryGroup56 CHAR(1) DEFAULT 'N',
  QryGroup57 CHAR(1) DEFAULT 'N', QryGroup58 CHAR(1) DEFAULT 'N', QryGroup59 CHAR(1) DEFAULT 'N', QryGroup60 CHAR(1) DEFAULT 'N',
  QryGroup61 CHAR(1) DEFAULT 'N', QryGroup62 CHAR(1) DEFAULT 'N', QryGroup63 CHAR(1) DEFAULT 'N', QryGroup64 CHAR(1) DEFAULT 'N');
CREATE TABLE OCPR (CardCode VARCHAR(50) NOT NULL, CntctCode INT NOT NULL, Name VARCHAR(50), PRIMARY KEY (CardCode, CntctCode));
CREATE TABLE CRD1 (CardCode VARCHAR(50) NOT NULL, LineNum INT NOT NULL, Address VARCHAR(50), AdresType CHAR(1),
  Street VARCHAR(100), Block VARCHAR(100), ZipCode VARCHAR(20), City VARCHAR(100), PRIMARY KEY (CardCode, LineNum));
CREATE TABLE CRD2 (CardCode VARCHAR(50) NOT NULL, LineNum INT NOT NULL, PymCode VARCHAR(15), PRIMARY KEY (CardCode, LineNum));
CREATE TABLE OCRB (CardCode VARCHAR(50) NOT NULL, LineNum INT NOT NULL, BankCode VARCHAR(30), Branch VARCHAR(50),
  Country VARCHAR(3), Account VARCHAR(50), PRIMARY KEY (CardCode, LineNum));
CREATE TABLE OSPG (CardCode VARCHAR(50) NOT NULL, LineNum INT NOT NULL, ObjType INT, ObjKey VARCHAR(50),
  PRIMARY KEY (CardCode, LineNum));

-- Customer equipment cards; service contracts and their lines (InsID: the linked equipment card).
CREATE TABLE OINS (insID INT NOT NULL PRIMARY KEY, customer VARCHAR(50), itemCode VARCHAR(50), internalSN VARCHAR(36),
  manufSN VARCHAR(36), instLction VARCHAR(100));
CREATE TABLE OCTR (ContractID INT NOT NULL PRIMARY KEY, Descriptio VARCHAR(254), CntrcType CHAR(1) DEFAULT 'C',
  Status CHAR(1) DEFAULT 'A', SvcType CHAR(1) DEFAULT 'R', StartDate DATETIME, EndDate DATETIME, TermDate DATETIME,
  Renewal CHAR(1) DEFAULT 'N', RemindTime INT, RemindUnit CHAR(1), RespTime INT, RespUnit CHAR(1), ResolTime INT,
  ResolUnit CHAR(1), InclHolid CHAR(1) DEFAULT 'N', InclLabor CHAR(1) DEFAULT 'N', InclParts CHAR(1) DEFAULT 'N',
  InclTravel CHAR(1) DEFAULT 'N', MonEnbl CHAR(1), MonStart DATETIME, MonEnd DATETIME, TueEnbl CHAR(1), TueStart DATETIME,
  TueEnd DATETIME, WedEnbl CHAR(1), WedStart DATETIME, WedEnd DATETIME, ThuEnbl CHAR(1), ThuStart DATETIME, ThuEnd DATETIME,
  FriEnbl CHAR(1), FriStart DATETIME, FriEnd DATETIME, SatEnbl CHAR(1), SatStart DATETIME, SatEnd DATETIME, SunEnbl CHAR(1),
  SunStart DATETIME, SunEnd DATETIME);
CREATE TABLE CTR1 (ContractID INT NOT NULL, Line INT NOT NULL, ItemCode VARCHAR(50), ItemName VARCHAR(100),
  InternalSN VARCHAR(36), ManufSN VARCHAR(36), InsID INT, ItmsGrpCod INT, StartDate DATETIME, EndDate DATETIME,
  TermDate DATETIME, PRIMARY KEY (ContractID, Line));

-- Sales quotations and their lines.
CREATE TABLE OQUT (DocEntry INT NOT NULL PRIMARY KEY, DocNum INT, ObjType VARCHAR(20) DEFAULT '23', Series INT,
  HandWritten CHAR(1) DEFAULT 'N', DocSubType VARCHAR(2) DEFAULT '--', CardCode VARCHAR(50), CardName VARCHAR(100),
  DocDate DATETIME, DocDueDate DATETIME, TaxDate DATETIME, Address VARCHAR(254), Address2 VARCHAR(254),
  ShipToCode VARCHAR(50), PayToCode VARCHAR(50), CntctCode INT, SlpCode INT, PeyMethod VARCHAR(15), Installmnt INT,
  DocStatus CHAR(1) DEFAULT 'O');
CREATE TABLE QUT1 (DocEntry INT NOT NULL, LineNum INT NOT NULL, VisOrder INT, LineStatus CHAR(1) DEFAULT 'O',
  ItemCode VARCHAR(50), Quantity DECIMAL(19,6), PriceBefDi DECIMAL(19,6), DiscPrcnt DECIMAL(19,6), Price DECIMAL(19,6),
  LineTotal DECIMAL(19,6), TreeType CHAR(1) DEFAULT 'N', ShipToCode VARCHAR(50), PRIMARY KEY (DocEntry, LineNum));
