-- STAND-IN SCHEMA, not part of the product: the system and business tables of the ERP client's
-- database that the code reads and writes, for the data API stand-in on MariaDB (sql_mode MSSQL).
-- Each company is one database, created from this file on its first connection.
-- Statements end with ";" at the end of a line.

-- Company information: one row.
CREATE TABLE CINF (CompnyName VARCHAR(100), CompnyAddr VARCHAR(254), Country VARCHAR(3), MainCurncy VARCHAR(3),
  SysCurrncy VARCHAR(3), InstallNo VARCHAR(32), Version INT);
INSERT INTO CINF VALUES ('Stand-in Company', '', 'FR', 'EUR', 'EUR', '0000000000', 1000000);

-- Users of the client.
CREATE TABLE OUSR (USERID INT NOT NULL PRIMARY KEY, USER_CODE VARCHAR(25) NOT NULL UNIQUE, U_NAME VARCHAR(155),
  SUPERUSER CHAR(1) NOT NULL DEFAULT 'N', E_Mail VARCHAR(100), Locked CHAR(1) NOT NULL DEFAULT 'N',
  Branch INT NOT NULL DEFAULT -2, Department INT NOT NULL DEFAULT -2);
INSERT INTO OUSR (USERID, USER_CODE, U_NAME, SUPERUSER) VALUES (1, 'manager', 'manager', 'Y');
