-- Stand-in for the host's database: the tables and the routine that the stand-in classes read.
DROP TABLE IF EXISTS TransferOutDetail, TransferOut, Store;

CREATE TABLE Store (
    StoreCode integer PRIMARY KEY,
    StoreName text NOT NULL,
    StoreBrandName text,
    Address1 text,
    Address2 text,
    Address3 text,
    CityName text,
    Pincode text,
    LandLine text,
    Mobile text,
    Fax text,
    TINNumber text,
    CSTNumber text,
    Precision integer NOT NULL DEFAULT 2,
    QtyPrecision integer NOT NULL DEFAULT 0
);

CREATE TABLE TransferOut (
    TODate date NOT NULL,
    TONumber integer NOT NULL,
    FromStoreCode integer NOT NULL REFERENCES Store,
    ToStoreCode integer NOT NULL REFERENCES Store,
    NetQuantity numeric NOT NULL,
    MRPValue numeric NOT NULL,
    PRIMARY KEY (TODate, TONumber, FromStoreCode, ToStoreCode)
);

CREATE TABLE TransferOutDetail (
    TODate date NOT NULL,
    TONumber integer NOT NULL,
    FromStoreCode integer NOT NULL,
    ToStoreCode integer NOT NULL,
    LineNumber integer NOT NULL,
    ProductName text NOT NULL,
    Quantity numeric NOT NULL,
    MRPTotal numeric NOT NULL,
    PRIMARY KEY (TODate, TONumber, FromStoreCode, ToStoreCode, LineNumber),
    FOREIGN KEY (TODate, TONumber, FromStoreCode, ToStoreCode) REFERENCES TransferOut
);

-- The store's details as <StoreDetails><Store .../></StoreDetails>, every attribute present;
-- plain text where no store has that code.
CREATE OR REPLACE FUNCTION ssp_GetStoreDetails4PrintOut(p_StoreCode integer) RETURNS text AS $$
    SELECT coalesce((
        SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
            StoreName AS "StoreName", coalesce(StoreBrandName, '') AS "StoreBrandName",
            coalesce(Address1, '') AS "Address1", coalesce(Address2, '') AS "Address2",
            coalesce(Address3, '') AS "Address3", coalesce(CityName, '') AS "CityName",
            coalesce(Pincode, '') AS "Pincode", coalesce(LandLine, '') AS "LandLine",
            coalesce(Mobile, '') AS "Mobile", coalesce(Fax, '') AS "Fax",
            coalesce(TINNumber, '') AS "TINNumber", coalesce(CSTNumber, '') AS "CSTNumber")))::text
        FROM Store WHERE StoreCode = p_StoreCode),
        'No store has the code ' || p_StoreCode)
$$ LANGUAGE sql;

-- Sample rows: store 1 sends transfer-out 15 to store 2.
INSERT INTO Store (StoreCode, StoreName, StoreBrandName, Address1, Address2, Address3, CityName, Pincode, LandLine, Mobile, Fax, TINNumber, CSTNumber) VALUES
    (1, 'Main Warehouse', 'Green Basket', '12 Market Road', 'Industrial Estate', 'Near Bus Stand', 'Kochi', '682001', '0484-2345678', '9847012345', '', '32071234567', '44556677'),
    (2, 'Lake View Outlet', NULL, '4 Lake Street', NULL, NULL, 'Alappuzha', NULL, NULL, '9846098460', NULL, '32079876543', NULL);

INSERT INTO TransferOut VALUES ('2026-12-01', 15, 1, 2, 6, 1234.50);

INSERT INTO TransferOutDetail VALUES
    ('2026-12-01', 15, 1, 2, 1, 'Bath Soap 100 g', 3, 105.00),
    ('2026-12-01', 15, 1, 2, 2, 'Basmati Rice Premium Long Grain Aged Two Years 5 kg Bags', 1, 879.50),
    ('2026-12-01', 15, 1, 2, 3, 'Cold Pressed Groundnut Oil Family Pack With Free Steel Ladle', 2, 250.00);
