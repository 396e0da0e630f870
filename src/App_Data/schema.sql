CREATE TABLE IF NOT EXISTS LicensingImportCustomer (CustomerNumber TEXT, CompanyName TEXT, FirstName TEXT, LastName TEXT, Email TEXT, ShopCustomerGUID TEXT, CustomerGUID TEXT);
CREATE TABLE IF NOT EXISTS LicensingImportApp (LicenseKey TEXT UNIQUE, CustomerNumber TEXT, SchemeGUID TEXT, BrandID INTEGER, LicenseDate DATETIME, LicenseCount INTEGER, Active BOOLEAN, IsTestKey BOOLEAN, Created DATETIME, Expiration DATETIME, ShopInvoiceGUID TEXT, ShopArticleGUID TEXT);
CREATE TABLE IF NOT EXISTS AutoprovSchemeMapping (LicenseKey TEXT, LicID TEXT, SchemeGUID TEXT, Date DATETIME);
