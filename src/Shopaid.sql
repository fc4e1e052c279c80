-- The Shopaid database on PostgreSQL, which stands in for the product's SQL Server.
-- Loaded once into a new database by ../start.sh.

CREATE TABLE Store (
    StoreCode integer PRIMARY KEY,
    StoreName varchar(100) NOT NULL DEFAULT '',
    StoreBrandName varchar(100),
    Address1 varchar(100),
    Address2 varchar(100),
    Address3 varchar(100),
    CityName varchar(50),
    Pincode varchar(10),
    DLNumber varchar(30),
    TINNumber varchar(30),
    LandLine varchar(20),
    Mobile varchar(20)
);

-- One row: the client that runs the stores.
CREATE TABLE Setup (
    ClientName varchar(100) NOT NULL
);

-- Global options.
CREATE TABLE OptionParameter (
    OptionGroupID integer NOT NULL,
    ParameterID integer NOT NULL,
    ParameterKey varchar(50) NOT NULL UNIQUE,
    ParameterValue varchar(100),
    PRIMARY KEY (OptionGroupID, ParameterID)
);

-- A store's own values of the global options.
CREATE TABLE Option4Store (
    OptionGroupID integer NOT NULL,
    ParameterID integer NOT NULL,
    StoreCode integer NOT NULL REFERENCES Store,
    StoreSpecificValue varchar(100),
    PRIMARY KEY (OptionGroupID, ParameterID, StoreCode),
    FOREIGN KEY (OptionGroupID, ParameterID) REFERENCES OptionParameter
);

-- An internal purchase (TransID 58: an internal purchase return) of a store from a supplying store.
CREATE TABLE InternalPurchaseHeader (
    StoreCode integer NOT NULL REFERENCES Store,
    TransDate date NOT NULL,
    TransSeries varchar(10) NOT NULL,
    TransNumber integer NOT NULL,
    TransID integer NOT NULL,
    SupplierCode integer REFERENCES Store,
    GRNTime time NOT NULL,
    DiscountAmount numeric(18, 2) NOT NULL DEFAULT 0,
    GrossAmount numeric(18, 2) NOT NULL DEFAULT 0,
    NetTax numeric(18, 2) NOT NULL DEFAULT 0,
    NetAmount numeric(18, 2) NOT NULL DEFAULT 0,
    PRIMARY KEY (StoreCode, TransDate, TransSeries, TransNumber)
);

CREATE TABLE InternalPurchaseDetail (
    StoreCode integer NOT NULL,
    TransDate date NOT NULL,
    TransSeries varchar(10) NOT NULL,
    TransNumber integer NOT NULL,
    LineNumber integer NOT NULL,
    SubLocationCode varchar(10) NOT NULL DEFAULT '',
    ProductName varchar(100) NOT NULL,
    PurchaseUnit varchar(10) NOT NULL DEFAULT '',
    ManufacturerCode varchar(20) NOT NULL DEFAULT '',
    BatchDescription varchar(30) NOT NULL DEFAULT '',
    ExpiryDate date,
    MRP numeric(18, 4) NOT NULL DEFAULT 0,
    PurchasePrice numeric(18, 4) NOT NULL DEFAULT 0,
    PTax numeric(18, 4) NOT NULL DEFAULT 0,
    Quantity numeric(18, 3) NOT NULL DEFAULT 0,
    FreeQty numeric(18, 3) NOT NULL DEFAULT 0,
    Amount numeric(18, 4) NOT NULL DEFAULT 0,
    PRIMARY KEY (StoreCode, TransDate, TransSeries, TransNumber, LineNumber),
    FOREIGN KEY (StoreCode, TransDate, TransSeries, TransNumber) REFERENCES InternalPurchaseHeader ON DELETE CASCADE
);

CREATE FUNCTION ssp_BillCopyHeader4Print(gDate timestamp, gSeries text, gNumber integer, SCode integer)
RETURNS TABLE ("TransID" integer, "SupplierCode" integer, "SupplierName" varchar, "GRNTime" text,
    "DiscountAmount" numeric, "GrossAmount" numeric, "NetTax" numeric, "NetAmount" numeric)
LANGUAGE sql STABLE AS $$
    SELECT h.TransID, h.SupplierCode, s.StoreName, to_char(h.GRNTime, 'HH24:MI'),
        h.DiscountAmount, h.GrossAmount, h.NetTax, h.NetAmount
    FROM InternalPurchaseHeader h LEFT JOIN Store s ON s.StoreCode = h.SupplierCode
    WHERE h.StoreCode = SCode AND h.TransDate = gDate::date AND h.TransSeries = gSeries AND h.TransNumber = gNumber
$$;

CREATE FUNCTION ssp_BillCopyDetail4Print(gDate timestamp, gSeries text, gNumber integer, SCode integer)
RETURNS TABLE ("SubLocationCode" varchar, "ProductName" varchar, "PurchaseUnit" varchar, "ManufacturerCode" varchar,
    "BatchDescription" varchar, "ExpiryDate" date, "MRP" numeric, "PurchasePrice" numeric, "PTax" numeric,
    "Quantity" numeric, "FreeQty" numeric, "Amount" numeric)
LANGUAGE sql STABLE AS $$
    SELECT d.SubLocationCode, d.ProductName, d.PurchaseUnit, d.ManufacturerCode, d.BatchDescription, d.ExpiryDate,
        d.MRP, d.PurchasePrice, d.PTax, d.Quantity, d.FreeQty, d.Amount
    FROM InternalPurchaseDetail d
    WHERE d.StoreCode = SCode AND d.TransDate = gDate::date AND d.TransSeries = gSeries AND d.TransNumber = gNumber
    ORDER BY d.LineNumber
$$;

-- The store's details as <StoreDetails><Store .../></StoreDetails>, every attribute present.
CREATE FUNCTION ssp_GetStoreDetails4PrintOut(StoreCode integer) RETURNS text
LANGUAGE sql STABLE AS $$
    SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
        coalesce(s.CityName, '') AS "CityName", coalesce(s.StoreBrandName, '') AS "StoreBrandName",
        coalesce(s.Address1, '') AS "Address1", coalesce(s.Address2, '') AS "Address2",
        coalesce(s.Address3, '') AS "Address3", coalesce(s.Pincode, '') AS "Pincode",
        coalesce(s.DLNumber, '') AS "DLNumber", coalesce(s.TINNumber, '') AS "TINNumber",
        coalesce(s.LandLine, '') AS "LandLine", coalesce(s.Mobile, '') AS "Mobile")))::text
    FROM Store s WHERE s.StoreCode = ssp_GetStoreDetails4PrintOut.StoreCode
$$;

-- The page layout of the internal purchase print, in lines.
INSERT INTO OptionParameter (OptionGroupID, ParameterID, ParameterKey, ParameterValue) VALUES
    (3, 80, 'InvoiceReverseFeed', '0'),
    (3, 121, 'LinesTopSkip4Invoice', '0'),
    (11, 42, 'LinesPerPage4IP', '10'),
    (11, 43, 'IPForwardFeed', '3'),
    (11, 44, 'LinesBottomSkip4IP', '2');
