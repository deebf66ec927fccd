-- MariaDB schema of the licensing server: only the tables and columns the queries use.
-- Table names as AutoprovConsts.dbTables gives them through HelpersAutoprov.DB.GetTableName.

-- == HelpersAutoprov / Queries2 / AutoprovConsts ==

-- Licence keys (trial and full: IsTestKey). No-date values are 1899-12-31.
CREATE TABLE IF NOT EXISTS `ninja_keys_license_codes` (
  `GUID` VARCHAR(36) NOT NULL PRIMARY KEY,
  `CustomerGUID` VARCHAR(64) NOT NULL DEFAULT '',
  `ShopOrderGUID` VARCHAR(64) NOT NULL DEFAULT '',
  `ShopOrderItemGUID` VARCHAR(64) NOT NULL DEFAULT '',
  `ShopArticleGUID` VARCHAR(64) NOT NULL DEFAULT '',
  `InvoiceNumber` VARCHAR(128) NOT NULL DEFAULT '',
  `CustomerNumber` VARCHAR(128) NOT NULL DEFAULT '',
  `SchemeGUID` VARCHAR(64) NOT NULL DEFAULT '',
  `BrandID` INT NOT NULL DEFAULT 0,
  `LicenseDate` DATETIME NOT NULL DEFAULT '1899-12-31',
  `LicenseKey` VARCHAR(64) NOT NULL,
  `LicenseCounter` INT NOT NULL DEFAULT 0,
  `LicenseCounterOrig` INT NOT NULL DEFAULT 0,
  `Factor` INT NOT NULL DEFAULT 1,
  `IsTestKey` TINYINT(1) NOT NULL DEFAULT 0,
  `RequestedOn` DATETIME NOT NULL DEFAULT '1899-12-31',
  `ValidUntil` DATETIME NOT NULL DEFAULT '1899-12-31',
  `Firstname` VARCHAR(255) NOT NULL DEFAULT '',
  `Lastname` VARCHAR(255) NOT NULL DEFAULT '',
  `Company` VARCHAR(255) NOT NULL DEFAULT '',
  `IsActive` TINYINT(1) NOT NULL DEFAULT 1,
  `Deleted` TINYINT(1) NOT NULL DEFAULT 0,
  `InternRequest` TINYINT(1) NOT NULL DEFAULT 0,
  `DateOfTermination` DATETIME NOT NULL DEFAULT '1899-12-31',
  `CreatedDate` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY `ix_LicenseKey` (`LicenseKey`),
  KEY `ix_SchemeGUID` (`SchemeGUID`)
);

-- The phones registered on a key; PhoneStatus as AutoprovConsts.dbPhoneState (0 = active).
CREATE TABLE IF NOT EXISTS `ninja_keys_license_codes_phoneids` (
  `GUID` VARCHAR(36) NOT NULL PRIMARY KEY,
  `LicenseKey` VARCHAR(64) NOT NULL,
  `PhoneId` VARCHAR(255) NOT NULL,
  `PhoneStatus` INT NOT NULL DEFAULT 0,
  `CreatedDate` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY `ix_LicenseKey` (`LicenseKey`),
  KEY `ix_PhoneId` (`PhoneId`)
);

CREATE TABLE IF NOT EXISTS `ninja_keys_license_log` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `LicenseKey` VARCHAR(64) NOT NULL DEFAULT '',
  `PhoneId` VARCHAR(255) NOT NULL DEFAULT '',
  `SoftwareVersion` VARCHAR(64) NOT NULL DEFAULT '',
  `PhoneStatus` INT NOT NULL DEFAULT 0,
  `RegUnregReason` INT NOT NULL DEFAULT 0,
  `Details` TEXT,
  `CreatedDate` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE IF NOT EXISTS `ninja_keys_license_error_log` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `ResponseStatus` INT NOT NULL,
  `SchemeGUID` VARCHAR(64) NOT NULL DEFAULT '',
  `CustomerNumber` VARCHAR(128) NOT NULL DEFAULT '',
  `LicenseKey` VARCHAR(64) NOT NULL DEFAULT '',
  `PhoneId` VARCHAR(255) NOT NULL DEFAULT '',
  `BrandID` INT NOT NULL DEFAULT 0,
  `CreatedDate` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Polls the provisioning part records; Global archives past days into <name>_bkp_yyyy_MM_dd.
CREATE TABLE IF NOT EXISTS `terzbautoprov_poll_incoming` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `PathAndQuery` TEXT,
  `RemoteAddress` VARCHAR(64) NOT NULL DEFAULT '',
  `CreatedDate` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY `ix_CreatedDate` (`CreatedDate`)
);

CREATE TABLE IF NOT EXISTS `terzbautoprov_agents` (
  `GUID` VARCHAR(64) NOT NULL PRIMARY KEY,
  `CreatedDate` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Schemes (profiles) and their parameters: ParamType 0 = AprParam, 1 = SDK library parameter.
CREATE TABLE IF NOT EXISTS `terzbautoprov_schemes` (
  `GUID` VARCHAR(64) NOT NULL PRIMARY KEY,
  `active` TINYINT(1) NOT NULL DEFAULT 1,
  `isBrand` TINYINT(1) NOT NULL DEFAULT 0,
  `trialDays` INT NOT NULL DEFAULT 0,
  `validUntil` DATETIME NOT NULL DEFAULT '1899-12-31',
  `SoftwareType` INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `terzbautoprov_schemes_params` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `SchemeGUID` VARCHAR(64) NOT NULL,
  `ParamType` INT NOT NULL DEFAULT 0,
  `Name` VARCHAR(255) NOT NULL,
  `Value` TEXT,
  KEY `ix_SchemeGUID` (`SchemeGUID`)
);

-- == AutoprovLibs / AutoprovSharedLibs ==

-- The parameters a key adds to its licence file (JugglerKey.Params), in ID order.
CREATE TABLE IF NOT EXISTS `ninja_keys_license_codes_params` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `LicenseKey` VARCHAR(64) NOT NULL,
  `Name` VARCHAR(255) NOT NULL,
  `Value` TEXT,
  KEY `ix_LicenseKey` (`LicenseKey`)
);

-- Hosts allowed to use licenseRequest.aspx for a scheme: IPs lists addresses or host names,
-- separated by ";" or ",".
CREATE TABLE IF NOT EXISTS `ninja_keys_license_API_IP_restrictions` (
  `ID` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `SchemeGUID` VARCHAR(64) NOT NULL,
  `IPs` TEXT,
  KEY `ix_SchemeGUID` (`SchemeGUID`)
);

-- == HelpersObnorelPublic ==
