-- The program's database as the print center reads it (MariaDB, lower_case_table_names=1).
-- Codes: operations/documents/payments.OperType are CommonModule.TOperType, documents.DocumentType
-- is CommonModule.TDocumentType, paymenttypes.PaymentMethod is TPaymentType + 1.

CREATE TABLE users (
    ID INT NOT NULL PRIMARY KEY,
    Code VARCHAR(50) NOT NULL DEFAULT '',
    Name VARCHAR(255) NOT NULL DEFAULT '',
    Name2 VARCHAR(255) NOT NULL DEFAULT '',
    RegistrationID INT NOT NULL DEFAULT 0
);

-- IsDefault is -1 for the default registration.
CREATE TABLE registration (
    ID INT NOT NULL PRIMARY KEY,
    Code VARCHAR(50) NOT NULL DEFAULT '',
    Company VARCHAR(255) NOT NULL DEFAULT '',
    MOL VARCHAR(255) NOT NULL DEFAULT '',
    Bulstat VARCHAR(50) NOT NULL DEFAULT '',
    City VARCHAR(255) NOT NULL DEFAULT '',
    Address VARCHAR(255) NOT NULL DEFAULT '',
    Phone VARCHAR(50) NOT NULL DEFAULT '',
    Fax VARCHAR(50) NOT NULL DEFAULT '',
    Email VARCHAR(255) NOT NULL DEFAULT '',
    TaxNo VARCHAR(50) NOT NULL DEFAULT '',
    BankCode VARCHAR(50) NOT NULL DEFAULT '',
    BankName VARCHAR(255) NOT NULL DEFAULT '',
    BankAcct VARCHAR(50) NOT NULL DEFAULT '',
    BankVATAcct VARCHAR(50) NOT NULL DEFAULT '',
    Note1 VARCHAR(255) NOT NULL DEFAULT '',
    Note2 VARCHAR(255) NOT NULL DEFAULT '',
    IsDefault INT NOT NULL DEFAULT 0
);

-- Note2 starting with "OSS=" marks a partner invoiced under OSS.
CREATE TABLE partners (
    ID INT NOT NULL PRIMARY KEY,
    Code VARCHAR(50) NOT NULL DEFAULT '',
    Company VARCHAR(255) NOT NULL DEFAULT '',
    Company2 VARCHAR(255) NOT NULL DEFAULT '',
    MOL VARCHAR(255) NOT NULL DEFAULT '',
    MOL2 VARCHAR(255) NOT NULL DEFAULT '',
    City VARCHAR(255) NOT NULL DEFAULT '',
    City2 VARCHAR(255) NOT NULL DEFAULT '',
    Address VARCHAR(255) NOT NULL DEFAULT '',
    Address2 VARCHAR(255) NOT NULL DEFAULT '',
    Phone VARCHAR(50) NOT NULL DEFAULT '',
    Phone2 VARCHAR(50) NOT NULL DEFAULT '',
    Fax VARCHAR(50) NOT NULL DEFAULT '',
    Email VARCHAR(255) NOT NULL DEFAULT '',
    Bulstat VARCHAR(50) NOT NULL DEFAULT '',
    TaxNo VARCHAR(50) NOT NULL DEFAULT '',
    BankCode VARCHAR(50) NOT NULL DEFAULT '',
    BankName VARCHAR(255) NOT NULL DEFAULT '',
    BankAcct VARCHAR(50) NOT NULL DEFAULT '',
    BankVatName VARCHAR(255) NOT NULL DEFAULT '',
    BankVatAcct VARCHAR(50) NOT NULL DEFAULT '',
    CardNumber VARCHAR(50) NOT NULL DEFAULT '',
    Note1 VARCHAR(255) NOT NULL DEFAULT '',
    Note2 VARCHAR(255) NOT NULL DEFAULT '',
    PaymentDays INT NOT NULL DEFAULT 0,
    Discount DOUBLE NOT NULL DEFAULT 0,
    PriceGroup INT NOT NULL DEFAULT 0
);

-- Stores; PriceGroup 0 sells at goods.PriceOut1, 1 at PriceOut2 and so on.
CREATE TABLE objects (
    ID INT NOT NULL PRIMARY KEY,
    Code VARCHAR(50) NOT NULL DEFAULT '',
    Name VARCHAR(255) NOT NULL DEFAULT '',
    Name2 VARCHAR(255) NOT NULL DEFAULT '',
    PriceGroup INT NOT NULL DEFAULT 0
);

-- VATValue is a percent, e.g. 20.
CREATE TABLE vatgroups (
    ID INT NOT NULL PRIMARY KEY,
    Code VARCHAR(50) NOT NULL DEFAULT '',
    Name VARCHAR(255) NOT NULL DEFAULT '',
    VATValue DOUBLE NOT NULL DEFAULT 0
);

-- Code is hierarchical: 01 holds 0101 and 0102.
CREATE TABLE goodsgroups (
    ID INT NOT NULL PRIMARY KEY,
    Code VARCHAR(50) NOT NULL DEFAULT ''
);

-- GroupID is a goodsgroups.ID, possibly negated.
CREATE TABLE goods (
    ID INT NOT NULL PRIMARY KEY,
    Code VARCHAR(50) NOT NULL DEFAULT '',
    Name VARCHAR(255) NOT NULL DEFAULT '',
    Name2 VARCHAR(255) NOT NULL DEFAULT '',
    Description VARCHAR(255) NOT NULL DEFAULT '',
    Barcode1 VARCHAR(50) NOT NULL DEFAULT '',
    Barcode2 VARCHAR(50) NOT NULL DEFAULT '',
    Barcode3 VARCHAR(50) NOT NULL DEFAULT '',
    Catalog1 VARCHAR(50) NOT NULL DEFAULT '',
    Catalog2 VARCHAR(50) NOT NULL DEFAULT '',
    Catalog3 VARCHAR(50) NOT NULL DEFAULT '',
    Measure1 VARCHAR(50) NOT NULL DEFAULT '',
    Measure2 VARCHAR(50) NOT NULL DEFAULT '',
    Ratio DOUBLE NOT NULL DEFAULT 0,
    PriceIn DOUBLE NOT NULL DEFAULT 0,
    PriceOut1 DOUBLE NOT NULL DEFAULT 0,
    PriceOut2 DOUBLE NOT NULL DEFAULT 0,
    PriceOut3 DOUBLE NOT NULL DEFAULT 0,
    PriceOut4 DOUBLE NOT NULL DEFAULT 0,
    PriceOut5 DOUBLE NOT NULL DEFAULT 0,
    PriceOut6 DOUBLE NOT NULL DEFAULT 0,
    PriceOut7 DOUBLE NOT NULL DEFAULT 0,
    PriceOut8 DOUBLE NOT NULL DEFAULT 0,
    PriceOut9 DOUBLE NOT NULL DEFAULT 0,
    PriceOut10 DOUBLE NOT NULL DEFAULT 0,
    MinQtty DOUBLE NOT NULL DEFAULT 0,
    NormalQtty DOUBLE NOT NULL DEFAULT 0,
    TaxGroup INT NOT NULL DEFAULT 0,
    GroupID INT NOT NULL DEFAULT 0
);

-- Quantities on hand, one row a good and location.
CREATE TABLE store (
    GoodID INT NOT NULL DEFAULT 0,
    Qtty DOUBLE NOT NULL DEFAULT 0
);

CREATE TABLE lots (
    ID INT NOT NULL PRIMARY KEY,
    SerialNo VARCHAR(50) NOT NULL DEFAULT '',
    EndDate DATETIME NULL,
    ProductionDate DATETIME NULL,
    Location VARCHAR(255) NOT NULL DEFAULT ''
);

-- Currency is the ISO code; ID 1 is the default currency.
CREATE TABLE currencies (
    ID INT NOT NULL PRIMARY KEY,
    Currency VARCHAR(10) NOT NULL DEFAULT ''
);

-- One row a document line; a document is (OperType, Acct). Prices are a unit's, VatIn/VatOut the
-- unit's VAT; Discount is a percent. Revision lines come in pairs (SrcDocID 1, then 2).
CREATE TABLE operations (
    ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    OperType INT NOT NULL DEFAULT 0,
    Acct INT NOT NULL DEFAULT 0,
    GoodID INT NOT NULL DEFAULT 0,
    PartnerID INT NOT NULL DEFAULT 0,
    ObjectID INT NOT NULL DEFAULT 0,
    OperatorID INT NOT NULL DEFAULT 0,
    Qtty DOUBLE NOT NULL DEFAULT 0,
    Sign INT NOT NULL DEFAULT 0,
    PriceIn DOUBLE NOT NULL DEFAULT 0,
    PriceOut DOUBLE NOT NULL DEFAULT 0,
    VatIn DOUBLE NOT NULL DEFAULT 0,
    VatOut DOUBLE NOT NULL DEFAULT 0,
    Discount DOUBLE NOT NULL DEFAULT 0,
    CurrencyID INT NOT NULL DEFAULT 0,
    CurrencyRate DOUBLE NOT NULL DEFAULT 1,
    Date DATETIME NULL,
    Lot VARCHAR(50) NOT NULL DEFAULT '',
    LotID INT NOT NULL DEFAULT 0,
    Note VARCHAR(255) NOT NULL DEFAULT '',
    SrcDocID INT NOT NULL DEFAULT 0,
    UserRealTime DATETIME NULL
);

-- The invoice data of a document (OperType, Acct).
CREATE TABLE documents (
    Acct INT NOT NULL DEFAULT 0,
    OperType INT NOT NULL DEFAULT 0,
    InvoiceNumber VARCHAR(50) NOT NULL DEFAULT '',
    DocumentType INT NOT NULL DEFAULT 0,
    InvoiceDate DATETIME NULL,
    TaxDate DATETIME NULL,
    ExternalInvoiceNumber VARCHAR(50) NOT NULL DEFAULT '',
    ExternalInvoiceDate DATETIME NULL,
    Recipient VARCHAR(255) NOT NULL DEFAULT '',
    EGN VARCHAR(50) NOT NULL DEFAULT '',
    Provider VARCHAR(255) NOT NULL DEFAULT '',
    Reason VARCHAR(255) NOT NULL DEFAULT '',
    Description VARCHAR(255) NOT NULL DEFAULT '',
    Place VARCHAR(255) NOT NULL DEFAULT '',
    PaymentType INT NOT NULL DEFAULT 0
);

CREATE TABLE paymenttypes (
    ID INT NOT NULL PRIMARY KEY,
    Name VARCHAR(255) NOT NULL DEFAULT '',
    PaymentMethod INT NOT NULL DEFAULT 0
);

-- Mode 1 is the amount due, -1 a paid advance; Type is a paymenttypes.ID.
CREATE TABLE payments (
    ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Acct INT NOT NULL DEFAULT 0,
    OperType INT NOT NULL DEFAULT 0,
    PartnerID INT NOT NULL DEFAULT 0,
    Qtty DOUBLE NOT NULL DEFAULT 0,
    Mode INT NOT NULL DEFAULT 0,
    Sign INT NOT NULL DEFAULT 0,
    Type INT NOT NULL DEFAULT 0,
    Date DATETIME NULL,
    EndDate DATETIME NULL,
    UserID INT NOT NULL DEFAULT 0,
    ObjectID INT NOT NULL DEFAULT 0,
    UserRealTime DATETIME NULL,
    TransactionNumber VARCHAR(50) NOT NULL DEFAULT ''
);

-- The English names of the operation types.
CREATE TABLE operationtype (
    ID INT NOT NULL PRIMARY KEY,
    en VARCHAR(255) NOT NULL DEFAULT ''
);

-- One row, the FROM of queries that select only literals.
CREATE TABLE `system` (
    ID INT NOT NULL PRIMARY KEY
);

INSERT INTO `system` (ID) VALUES (1);

INSERT INTO operationtype (ID, en) VALUES (1, 'Delivery'), (2, 'Sale'), (3, 'Waste'), (4, 'Stock Taking'),
    (5, 'Production'), (6, 'Transfer'), (7, 'Transfer between persons'), (8, 'Write-off'), (9, 'Offer'),
    (10, 'Proforma Invoice'), (11, 'Consignment'), (12, 'Sale on Consignment'), (13, 'Refund'),
    (14, 'Return from Client'), (15, 'Return to Supplier'), (16, 'Import Delivery'),
    (17, 'Delivery from Production'), (18, 'Consumption Permission'),
    (19, 'Write-off of Materials by Consumption'), (20, 'Write-off of Products by Consumption'),
    (21, 'Advance Payment'), (22, 'Advance Delivery from Supplier'), (23, 'Advance Credit Note'),
    (24, 'Advance Invoice Credit Note'), (25, 'Advance Invoice Debit Note'),
    (26, 'Consignment from Supplier'), (27, 'Consignment Return to Supplier');
