-- Schema of IxraLio.DataManagement (MariaDB, run with lower_case_table_names=1).

-- Master data
CREATE TABLE SapOrder (
  OrderNr INT PRIMARY KEY, ArtNr VARCHAR(40), Amount INT, StorageAmount INT, ConfirmAmount INT,
  DefectAmount INT, HW VARCHAR(40), SW VARCHAR(40), Prio VARCHAR(20), Location VARCHAR(20));
CREATE TABLE Article (ArtNr VARCHAR(40) PRIMARY KEY, Description VARCHAR(255), MaterialType VARCHAR(10));
CREATE TABLE FtArticle (ArtNr VARCHAR(40) PRIMARY KEY);
CREATE TABLE HftArticle (ArtNr VARCHAR(40) PRIMARY KEY);
CREATE TABLE FtRevision (
  ArtNr VARCHAR(40), TimeStamp DATETIME, ChangeDescription VARCHAR(255), EditorId INT,
  MA VARCHAR(40), BA VARCHAR(40), PM VARCHAR(40), INA VARCHAR(40), VP VARCHAR(40), DB VARCHAR(40),
  SL VARCHAR(40), HW VARCHAR(40), SW VARCHAR(40));
CREATE TABLE Constant (Id BIGINT UNSIGNED PRIMARY KEY, GroupName VARCHAR(40), Description VARCHAR(255));
CREATE VIEW Factory AS SELECT GroupName, Description FROM Constant WHERE GroupName = 'STANDORT';
CREATE VIEW BusModuleArticleView AS SELECT ArtNr, Description AS ArtBez FROM Article;
CREATE VIEW Auftrag AS SELECT OrderNr AS AuftragNr, ArtNr FROM SapOrder;

-- Products, MAC ids, tickets
CREATE TABLE Product (
  OrderNr INT, SerialNr VARCHAR(40) PRIMARY KEY, State INT,
  DateOfCreate DATETIME DEFAULT CURRENT_TIMESTAMP, FactoryCode VARCHAR(20));
CREATE TABLE MacId (
  Location VARCHAR(10) PRIMARY KEY, MinValue VARCHAR(8), `MaxValue` VARCHAR(8), LastIssue VARCHAR(8),
  PrefixMacId VARCHAR(8));
CREATE TABLE MacIdPool (Location VARCHAR(10), MacId VARCHAR(17));
CREATE TABLE ServiceTicket (
  TicketId INT AUTO_INCREMENT PRIMARY KEY, OrderNr INT, MaterialType INT, TestCabinetNr INT,
  ErrorDescription VARCHAR(1000), CreatorId INT, CreateDate DATETIME, Status VARCHAR(20),
  OperatorId INT, ServiceBegin DATETIME, ServiceEnd DATETIME, Cause VARCHAR(1000),
  Action VARCHAR(1000), ErrorCode INT, PendingBegin DATETIME, PendingEnd DATETIME,
  Factory VARCHAR(20), ServiceArt INT);
CREATE TABLE TransitTime (OrderNr INT, Station VARCHAR(40), EntryTime DATETIME);
CREATE TABLE RepairProtocol (
  SerialNr VARCHAR(40), CreateDate DATE, Station VARCHAR(40), Description VARCHAR(1000), UserId INT);
CREATE TABLE ErrorCategory (CatId INT PRIMARY KEY, Description VARCHAR(255));
CREATE TABLE ErrorCodes (ErrorId INT PRIMARY KEY, ErrorText VARCHAR(255), CatId INT);
CREATE TABLE TestCabinet (TestCabinetNr INT PRIMARY KEY, Name VARCHAR(40), Factory VARCHAR(20));
CREATE VIEW Pruefschrank AS SELECT TestCabinetNr AS PruefschrankNr FROM TestCabinet;

-- Test protocols
CREATE TABLE TestProtocol (
  TestProtId VARCHAR(40) PRIMARY KEY, OrderNr INT, SerialNr VARCHAR(40), TestCabinetNr INT,
  StartTime DATETIME, StopTime DATETIME, Result INT, CustomSerialNr VARCHAR(40),
  MacId VARCHAR(17), MaterialType INT);
CREATE TABLE TestcaseResult (
  TestProtId VARCHAR(40), TestcaseId VARCHAR(50) PRIMARY KEY, TestcaseDescId VARCHAR(20), Result INT);
CREATE TABLE TeststepResult (
  TestcaseId VARCHAR(50), TeststepDescId VARCHAR(20), ActualValue VARCHAR(40),
  MustValueMin VARCHAR(40), MustValueMax VARCHAR(40), Result INT, UnitId VARCHAR(20), DataType INT);

-- Users and rights
CREATE TABLE User (
  UserId INT AUTO_INCREMENT PRIMARY KEY, UserName VARCHAR(40), UserPassword VARCHAR(41),
  GroupId INT, Email VARCHAR(255), BarCode VARCHAR(40));
CREATE TABLE Department (GroupId INT AUTO_INCREMENT PRIMARY KEY, Token VARCHAR(20), Bez VARCHAR(255));
CREATE TABLE Application (ApplicationId INT PRIMARY KEY, ApplName VARCHAR(40), ApplTask VARCHAR(40));
CREATE TABLE AccessDef (ApplicationId INT, UserId INT, Access VARCHAR(20), PRIMARY KEY (ApplicationId, UserId));
CREATE FUNCTION SelectAccess(pApplicationId INT, pUserId INT) RETURNS VARCHAR(20) READS SQL DATA
  RETURN (SELECT Access FROM AccessDef WHERE ApplicationId = pApplicationId AND UserId = pUserId);

-- Test adapters
CREATE TABLE AdapterOberteil (
  AdapterId INT UNSIGNED PRIMARY KEY, Bezeichnung VARCHAR(255), AdapterNr VARCHAR(20), Anzahl INT);
CREATE TABLE AdapterUnterteil (
  AdapterId INT UNSIGNED PRIMARY KEY, Bezeichnung VARCHAR(255), AdapterNr VARCHAR(20), Anzahl INT, Typ INT);
CREATE TABLE AdapterUnterteilZuord (AdapterId INT UNSIGNED, UnterteilId INT UNSIGNED, MappingId VARCHAR(20));
CREATE TABLE ArtAdapterZuord (ArtNr VARCHAR(40), AdapterId INT UNSIGNED, MappingId VARCHAR(20));
CREATE FUNCTION SelectModulType(pTyp INT) RETURNS VARCHAR(20) DETERMINISTIC
  RETURN CASE pTyp WHEN 0 THEN 'HFT-EINSTUFIG' WHEN 1 THEN 'FT' WHEN 2 THEN 'HFT-ZWEISTUFIG' END;
