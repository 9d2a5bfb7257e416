-- STAND-IN SCHEMA, not part of the product: the system and business tables of the ERP client's
-- database that the code reads and writes, for the data API stand-in on MariaDB (sql_mode MSSQL).
-- Each company is one database, created from this file on its first connection.
CREATE TABLE CINF (CompnyName VARCHAR(100), Country VARCHAR(3), MainCurncy VARCHAR(3), Version INT);
