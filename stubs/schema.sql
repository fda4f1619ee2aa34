-- Stand-in for the Warehouse Pro database (SQL Server) on MariaDB: the tables of the CREATE TABLE scripts in
-- WarehouseProOptimizationMSSQLDB/src/DBsettings.CreateOptimizedDB.vb (IDENTITY -> AUTO_INCREMENT primary key, nvarchar -> VARCHAR
-- utf8mb4, smalldatetime -> DATETIME, float -> DOUBLE), then the plainest seed rows the jobs need.
-- Loaded by stubs/db.sh into the database warehousepro (lower_case_table_names=1).

CREATE TABLE `VATGroups` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL,
  `VATValue` DOUBLE NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `UsersSecurity` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `UserID` INT NULL,
  `ControlName` VARCHAR(100) NULL,
  `State` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `UsersGroups` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Users` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL,
  `Name2` VARCHAR(255) NULL,
  `IsVeryUsed` INT NULL,
  `GroupID` INT NULL,
  `Password` VARCHAR(50) NULL,
  `UserLevel` INT NULL,
  `Deleted` INT NULL,
  `CardNumber` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Transformations` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `RootOperType` INT NOT NULL,
  `RootAcct` INT NOT NULL,
  `FromOperType` INT NOT NULL,
  `FromAcct` INT NOT NULL,
  `ToOperType` INT NOT NULL,
  `ToAcct` INT NOT NULL,
  `UserID` INT NOT NULL,
  `UserRealTime` DATETIME NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `System` (
  `Version` VARCHAR(20) NOT NULL,
  `ProductID` SMALLINT NULL,
  `LastBackup` DATETIME NULL,
  PRIMARY KEY (`Version`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Store` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `ObjectID` INT NULL,
  `GoodID` INT NULL,
  `Qtty` DOUBLE NULL,
  `Price` DOUBLE NULL,
  `Lot` VARCHAR(250) NULL,
  `LotID` INT NULL,
  `LotOrder` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Registration` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Company` VARCHAR(255) NULL,
  `MOL` VARCHAR(255) NULL,
  `City` VARCHAR(255) NULL,
  `Address` VARCHAR(255) NULL,
  `Phone` VARCHAR(255) NULL,
  `Fax` VARCHAR(255) NULL,
  `eMail` VARCHAR(255) NULL,
  `TaxNo` VARCHAR(255) NULL,
  `Bulstat` VARCHAR(255) NULL,
  `BankName` VARCHAR(255) NULL,
  `BankCode` VARCHAR(255) NULL,
  `BankAcct` VARCHAR(255) NULL,
  `BankVATAcct` VARCHAR(255) NULL,
  `UserID` INT NULL,
  `UserRealTime` DATETIME NULL,
  `IsDefault` INT NULL,
  `Note1` VARCHAR(255) NULL,
  `Note2` VARCHAR(255) NULL,
  `Deleted` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PriceRules` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Name` VARCHAR(255) NULL,
  `Formula` VARCHAR(1000) NULL,
  `Enabled` INT NULL,
  `Priority` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PaymentTypes` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Name` VARCHAR(255) NULL,
  `PaymentMethod` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Payments` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Acct` INT NULL,
  `OperType` INT NULL,
  `PartnerID` INT NULL,
  `Qtty` DOUBLE NULL,
  `Mode` INT NULL,
  `Sign` INT NULL,
  `Date` DATETIME NULL,
  `UserID` INT NULL,
  `ObjectID` INT NULL,
  `UserRealTime` DATETIME NULL,
  `Type` INT NULL,
  `TransactionNumber` VARCHAR(255) NULL,
  `EndDate` DATETIME NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `PartnersGroups` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Partners` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Company` VARCHAR(255) NULL,
  `Company2` VARCHAR(255) NULL,
  `MOL` VARCHAR(255) NULL,
  `MOL2` VARCHAR(255) NULL,
  `City` VARCHAR(255) NULL,
  `City2` VARCHAR(255) NULL,
  `Address` VARCHAR(255) NULL,
  `Address2` VARCHAR(255) NULL,
  `Phone` VARCHAR(255) NULL,
  `Phone2` VARCHAR(255) NULL,
  `Fax` VARCHAR(255) NULL,
  `eMail` VARCHAR(255) NULL,
  `TaxNo` VARCHAR(255) NULL,
  `Bulstat` VARCHAR(255) NULL,
  `BankName` VARCHAR(255) NULL,
  `BankCode` VARCHAR(255) NULL,
  `BankAcct` VARCHAR(255) NULL,
  `BankVATName` VARCHAR(255) NULL,
  `BankVATCode` VARCHAR(255) NULL,
  `BankVATAcct` VARCHAR(255) NULL,
  `PriceGroup` INT NULL,
  `Discount` DOUBLE NULL,
  `Type` SMALLINT NULL,
  `IsVeryUsed` SMALLINT NULL,
  `UserID` INT NULL,
  `GroupID` INT NULL,
  `UserRealTime` DATETIME NULL,
  `Deleted` INT NULL,
  `CardNumber` VARCHAR(255) NULL,
  `Note1` VARCHAR(255) NULL,
  `Note2` VARCHAR(255) NULL,
  `PaymentDays` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `OperationType` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `BG` VARCHAR(255) NULL,
  `EN` VARCHAR(255) NULL,
  `DE` VARCHAR(255) NULL,
  `RU` VARCHAR(255) NULL,
  `TR` VARCHAR(255) NULL,
  `SQ` VARCHAR(255) NULL,
  `SR` VARCHAR(255) NULL,
  `RO` VARCHAR(255) NULL,
  `GR` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Operations` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `OperType` INT NULL,
  `Acct` INT NULL,
  `GoodID` INT NULL,
  `PartnerID` INT NULL,
  `ObjectID` INT NULL,
  `OperatorID` INT NULL,
  `Qtty` DOUBLE NULL,
  `Sign` INT NULL,
  `PriceIn` DOUBLE NULL,
  `PriceOut` DOUBLE NULL,
  `VATIn` DOUBLE NULL,
  `VATOut` DOUBLE NULL,
  `Discount` DOUBLE NULL,
  `CurrencyID` INT NULL,
  `CurrencyRate` DOUBLE NULL,
  `Date` DATETIME NULL,
  `Lot` VARCHAR(50) NULL,
  `LotID` INT NULL,
  `Note` VARCHAR(255) NULL,
  `SrcDocID` INT NULL,
  `UserID` INT NULL,
  `UserRealTime` DATETIME NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ObjectsGroups` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Objects` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL,
  `Name2` VARCHAR(255) NULL,
  `PriceGroup` INT NULL,
  `IsVeryUsed` INT NULL,
  `GroupID` INT NULL,
  `Deleted` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `NextAcct` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `NextAcct` VARCHAR(50) NOT NULL,
  PRIMARY KEY (`ID`),
  UNIQUE KEY (`NextAcct`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Network` (
  `Num` INT NOT NULL,
  `Counter` INT NOT NULL,
  PRIMARY KEY (`Num`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Lots` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `SerialNo` VARCHAR(255) NULL,
  `EndDate` DATETIME NULL,
  `ProductionDate` DATETIME NULL,
  `Location` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `InternalLog` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Message` VARCHAR(3000) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `GoodsGroups` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Name` VARCHAR(255) NULL,
  `Code` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Goods` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Code` VARCHAR(255) NULL,
  `BarCode1` VARCHAR(255) NULL,
  `BarCode2` VARCHAR(255) NULL,
  `BarCode3` VARCHAR(255) NULL,
  `Catalog1` VARCHAR(255) NULL,
  `Catalog2` VARCHAR(255) NULL,
  `Catalog3` VARCHAR(255) NULL,
  `Name` VARCHAR(255) NULL,
  `Name2` VARCHAR(255) NULL,
  `Measure1` VARCHAR(255) NULL,
  `Measure2` VARCHAR(255) NULL,
  `Ratio` DOUBLE NULL,
  `PriceIn` DOUBLE NULL,
  `PriceOut1` DOUBLE NULL,
  `PriceOut2` DOUBLE NULL,
  `PriceOut3` DOUBLE NULL,
  `PriceOut4` DOUBLE NULL,
  `PriceOut5` DOUBLE NULL,
  `PriceOut6` DOUBLE NULL,
  `PriceOut7` DOUBLE NULL,
  `PriceOut8` DOUBLE NULL,
  `PriceOut9` DOUBLE NULL,
  `PriceOut10` DOUBLE NULL,
  `MinQtty` DOUBLE NULL,
  `NormalQtty` DOUBLE NULL,
  `Description` VARCHAR(255) NULL,
  `Type` INT NULL,
  `IsRecipe` INT NULL,
  `TaxGroup` INT NULL,
  `IsVeryUsed` INT NULL,
  `GroupID` INT NULL,
  `Deleted` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ECRReceipts` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `OperType` INT NOT NULL,
  `Acct` INT NOT NULL,
  `ReceiptID` INT NOT NULL,
  `ReceiptDate` DATETIME NULL,
  `ReceiptType` INT NOT NULL,
  `ECRID` VARCHAR(255) NULL,
  `Description` VARCHAR(255) NULL,
  `Total` DOUBLE NULL,
  `UserID` INT NOT NULL,
  `UserRealTime` DATETIME NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Documents` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Acct` INT NULL,
  `InvoiceNumber` VARCHAR(255) NULL,
  `OperType` SMALLINT NULL,
  `InvoiceDate` DATETIME NULL,
  `DocumentType` SMALLINT NULL,
  `ExternalInvoiceDate` DATETIME NULL,
  `ExternalInvoiceNumber` VARCHAR(255) NULL,
  `PaymentType` SMALLINT NULL,
  `Recipient` VARCHAR(255) NULL,
  `EGN` VARCHAR(50) NULL,
  `Provider` VARCHAR(255) NULL,
  `TaxDate` DATETIME NULL,
  `Reason` VARCHAR(255) NULL,
  `Description` VARCHAR(255) NULL,
  `Place` VARCHAR(255) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `CurrenciesHistory` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `CurrencyID` INT NULL,
  `ExchangeRate` DOUBLE NULL,
  `Date` DATETIME NULL,
  `UserID` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Currencies` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Currency` VARCHAR(3) NULL,
  `Description` VARCHAR(255) NULL,
  `ExchangeRate` DOUBLE NULL,
  `Deleted` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `Configuration` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Key` VARCHAR(50) NULL,
  `Value` VARCHAR(50) NULL,
  `UserID` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `CashBook` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Date` DATETIME NULL,
  `Desc` VARCHAR(255) NULL,
  `OperType` INT NULL,
  `Sign` INT NULL,
  `Profit` DOUBLE NULL,
  `UserID` INT NULL,
  `UserRealtime` DATETIME NULL,
  `ObjectID` INT NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE `ApplicationLog` (
  `ID` INT NOT NULL AUTO_INCREMENT,
  `Message` VARCHAR(255) NULL,
  `UserID` INT NULL,
  `UserRealtime` DATETIME NULL,
  `MessageSource` VARCHAR(50) NULL,
  PRIMARY KEY (`ID`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Seed rows. Booleans are -1 / 0; PriceGroup 1 = PriceOut2 (retail).
INSERT INTO `System` (`Version`, `ProductID`, `LastBackup`) VALUES ('3.07', 16, NULL);
INSERT INTO `UsersGroups` (`ID`, `Code`, `Name`) VALUES (1, '1', 'Administrators');
INSERT INTO `Users` (`ID`, `Code`, `Name`, `Name2`, `IsVeryUsed`, `GroupID`, `Password`, `UserLevel`, `Deleted`, `CardNumber`)
  VALUES (1, '1', 'Administrator', 'Administrator', -1, 1, '', 3, 0, '');
INSERT INTO `ObjectsGroups` (`ID`, `Code`, `Name`) VALUES (1, '1', 'Objects');
INSERT INTO `Objects` (`ID`, `Code`, `Name`, `Name2`, `PriceGroup`, `IsVeryUsed`, `GroupID`, `Deleted`)
  VALUES (1, '1', 'Main store', 'Main store', 1, -1, 1, 0);
INSERT INTO `Registration` (`ID`, `Code`, `Company`, `MOL`, `City`, `Address`, `Phone`, `Fax`, `eMail`, `TaxNo`, `Bulstat`,
  `BankName`, `BankCode`, `BankAcct`, `BankVATAcct`, `UserID`, `UserRealTime`, `IsDefault`, `Note1`, `Note2`, `Deleted`)
  VALUES (1, '1', 'Demo Company Ltd', 'John Smith', 'Sofia', '1 Main Street', '+359 2 000 0000', '', 'office@example.com',
  'BG123456789', '123456789', 'Demo Bank', 'DEMOBGSF', 'BG00DEMO00000000000000', '', 1, NOW(), -1, '', '', 0);
INSERT INTO `PartnersGroups` (`ID`, `Code`, `Name`) VALUES (1, '1', 'Partners');
INSERT INTO `Partners` (`ID`, `Code`, `Company`, `Company2`, `MOL`, `MOL2`, `City`, `City2`, `Address`, `Address2`, `Phone`, `Phone2`,
  `Fax`, `eMail`, `TaxNo`, `Bulstat`, `BankName`, `BankCode`, `BankAcct`, `BankVATName`, `BankVATCode`, `BankVATAcct`, `PriceGroup`,
  `Discount`, `Type`, `IsVeryUsed`, `UserID`, `GroupID`, `UserRealTime`, `Deleted`, `CardNumber`, `Note1`, `Note2`, `PaymentDays`)
  VALUES (1, '1', 'Retail customer', 'Retail customer', '', '', 'Sofia', 'Sofia', '', '', '', '', '', '', '', '', '', '', '', '', '', '',
  1, 0, 0, -1, 1, 1, NOW(), 0, '', '', '', 0);
INSERT INTO `GoodsGroups` (`ID`, `Name`, `Code`) VALUES (1, 'Goods', '1');
INSERT INTO `VATGroups` (`ID`, `Code`, `Name`, `VATValue`) VALUES (1, '1', 'VAT 20%', 20);
INSERT INTO `Currencies` (`ID`, `Currency`, `Description`, `ExchangeRate`, `Deleted`) VALUES (1, 'BGN', 'Bulgarian lev', 1, 0);
INSERT INTO `PaymentTypes` (`ID`, `Name`, `PaymentMethod`) VALUES (1, 'Cash', 1), (2, 'Bank transfer', 2), (3, 'Card', 3), (4, 'Other', 4);
INSERT INTO `Configuration` (`Key`, `Value`, `UserID`) VALUES ('configkey20', '1', -1), ('configkey23', '0', -1);
-- The OperType numbers the stand-in's documents write (stubs/Telbebex/Operations.vb).
INSERT INTO `OperationType` (`ID`, `BG`, `EN`) VALUES
  (1, 'Доставка', 'Delivery'), (2, 'Продажба', 'Sale'), (3, 'Брак', 'Waste'), (4, 'Ревизия', 'Revision'),
  (5, 'Производство - материали', 'Production - materials'), (6, 'Производство - продукти', 'Production - products'),
  (7, 'Трансфер - изход', 'Transfer - out'), (8, 'Трансфер - вход', 'Transfer - in'), (9, 'Отписване', 'Write-off'),
  (19, 'Поръчка', 'Order'), (20, 'Рецепта - материали', 'Recipe - materials'), (21, 'Рецепта - продукти', 'Recipe - products'),
  (34, 'Връщане', 'Refund');
INSERT INTO `Goods` (`ID`, `Code`, `BarCode1`, `BarCode2`, `BarCode3`, `Catalog1`, `Catalog2`, `Catalog3`, `Name`, `Name2`, `Measure1`,
  `Measure2`, `Ratio`, `PriceIn`, `PriceOut1`, `PriceOut2`, `PriceOut3`, `PriceOut4`, `PriceOut5`, `PriceOut6`, `PriceOut7`, `PriceOut8`,
  `PriceOut9`, `PriceOut10`, `MinQtty`, `NormalQtty`, `Description`, `Type`, `IsRecipe`, `TaxGroup`, `IsVeryUsed`, `GroupID`, `Deleted`)
  VALUES
  (1, '1001', '3800000000011', '', '', '', '', '', 'Coffee 250 g', 'Coffee 250 g', 'pcs', 'pcs', 1, 4.20, 5.50, 6.00, 0, 0, 0, 0, 0, 0,
   0, 0, 0, 0, '', 0, 0, 1, -1, 1, 0),
  (2, '1002', '3800000000028', '', '', '', '', '', 'Tea 100 g', 'Tea 100 g', 'pcs', 'pcs', 1, 1.10, 1.80, 2.00, 0, 0, 0, 0, 0, 0,
   0, 0, 0, 0, '', 0, 0, 1, -1, 1, 0);
INSERT INTO `Store` (`ObjectID`, `GoodID`, `Qtty`, `Price`, `Lot`, `LotID`, `LotOrder`) VALUES (1, 1, 100, 4.20, ' ', 1, 1), (1, 2, 100, 1.10, ' ', 1, 1);
-- 035 (alcohol declarations): the outlets table its StartWorking creates on SQL Server when missing.
CREATE TABLE `ObjectsAlko` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `ObjectID` INT NOT NULL,
  `Address` VARCHAR(511) NOT NULL,
  `KPP` VARCHAR(255) NOT NULL
);
