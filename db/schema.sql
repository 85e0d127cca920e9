-- Tables that the bill layouts read, and the stored procedures they call as PostgreSQL
-- functions of the same names. Amounts are tax-inclusive: a line's base value is its gross
-- (quantity times rate, less discount) without its GST and cess.

CREATE TABLE Setup (ClientName text NOT NULL);

CREATE TABLE Store (
    StoreCode integer PRIMARY KEY,
    Address1 text NOT NULL DEFAULT '',
    Address2 text NOT NULL DEFAULT '',
    Address3 text NOT NULL DEFAULT '',
    Mobile text NOT NULL DEFAULT '',
    LandLine text NOT NULL DEFAULT '',
    Email text NOT NULL DEFAULT '',
    CityName text NOT NULL DEFAULT '',
    Pincode text NOT NULL DEFAULT '',
    DLNumber text NOT NULL DEFAULT '',
    CIN text NOT NULL DEFAULT '',
    GSTIN text NOT NULL DEFAULT '',
    DealerType integer NOT NULL DEFAULT 1,
    Precision integer NOT NULL DEFAULT 2,
    FooterMessage1 text NOT NULL DEFAULT '',
    FooterMessage2 text NOT NULL DEFAULT ''
);

CREATE TABLE StoreOption (
    StoreCode integer REFERENCES Store,
    ParamKey text,
    OptionValue text NOT NULL,
    PRIMARY KEY (StoreCode, ParamKey)
);

CREATE TABLE Customer (
    CustomerCode text PRIMARY KEY,
    CustomerName text,
    GSTNumber text,
    Address1 text,
    Address2 text,
    Address3 text,
    Mobile text
);

-- TaxType 1: CGST and SGST, 2: IGST, 3: CGST and UTGST. CustomerCode '' or '0': no customer.
CREATE TABLE Bill (
    TransId serial PRIMARY KEY,
    StoreCode integer NOT NULL REFERENCES Store,
    TransDate date NOT NULL,
    TransTime time NOT NULL,
    TransSeries text NOT NULL,
    TransNumber integer NOT NULL,
    CustomerCode text NOT NULL DEFAULT '',
    DoctorName text,
    PODState text,
    PODStateName text,
    TaxType integer NOT NULL DEFAULT 1,
    UNIQUE (StoreCode, TransDate, TransSeries, TransNumber)
);

CREATE TABLE BillDetail (
    TransId integer REFERENCES Bill,
    SNo integer,
    ProductName text NOT NULL,
    HSNCode text NOT NULL DEFAULT '',
    UnitDescription text NOT NULL DEFAULT '',
    MfrShortName text NOT NULL DEFAULT '',
    BatchDescription text NOT NULL DEFAULT '',
    ExpDate date NOT NULL,
    Quantity numeric NOT NULL,
    Rate numeric NOT NULL,
    Discount numeric NOT NULL DEFAULT 0,
    TaxPercent numeric NOT NULL DEFAULT 0,
    CessPercent numeric NOT NULL DEFAULT 0,
    PRIMARY KEY (TransId, SNo)
);

CREATE VIEW BillLine AS
SELECT d.*, g.Gross, g.Gross / (1 + (d.TaxPercent + d.CessPercent) / 100) AS BaseValue
FROM BillDetail d, LATERAL (SELECT d.Quantity * d.Rate - d.Discount AS Gross) g;

CREATE FUNCTION ssp_GetStoreDetails4PrintOut(StoreCode integer) RETURNS text LANGUAGE sql AS $$
SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
    Address1 AS "Address1", Address2 AS "Address2", Address3 AS "Address3", Mobile AS "Mobile",
    LandLine AS "LandLine", Email AS "Email", CityName AS "CityName", Pincode AS "Pincode",
    DLNumber AS "DLNumber", CIN AS "CIN", DealerType AS "DealerType")))::text
FROM Store WHERE StoreCode = $1
$$;

CREATE FUNCTION ssp_GetCustomerDetails4PrintOut(CustomerCode text) RETURNS text LANGUAGE sql AS $$
SELECT xmlelement(name "CustomerDetails", xmlelement(name "Customer"))::text
FROM Customer WHERE CustomerCode = $1
$$;

-- The header's and the detail's arguments: $1 BDate, $2 BSeries, $3 BNumber, $4 SCode,
-- $5 Decimals (of the amounts).
CREATE FUNCTION ssp_BillCopyHeader4Print(BDate timestamp, BSeries text, BNumber integer, SCode integer, Decimals integer)
RETURNS text LANGUAGE sql AS $$
SELECT xmlelement(name "BillInfo", xmlelement(name "BillHeader", xmlattributes(
    b.TransId AS "TransId", b.TaxType AS "TaxType", b.CustomerCode AS "CustomerCode",
    to_char(b.TransDate, 'DD/MM/YYYY') AS "BillDate", to_char(b.TransTime, 'HH24:MI') AS "BillTime",
    s.GSTIN AS "StoreGSTIN", b.PODState AS "PODState", b.PODStateName AS "PODStateName",
    c.CustomerName AS "CustomerName", c.GSTNumber AS "GSTNumber", b.DoctorName AS "DoctorName",
    c.Address1 AS "Address1", c.Address2 AS "Address2", c.Address3 AS "Address3", c.Mobile AS "CAMobile",
    count(*) AS "TotalItems", round(sum(l.Discount), $5) AS "DiscountAmount",
    round(sum(l.Gross - l.BaseValue), $5) AS "TotalVAT", round(sum(l.Gross), $5) AS "BillAmount")))::text
FROM Bill b
JOIN Store s ON s.StoreCode = b.StoreCode
JOIN BillLine l ON l.TransId = b.TransId
LEFT JOIN Customer c ON c.CustomerCode = b.CustomerCode
WHERE b.TransDate = $1::date AND b.TransSeries = $2 AND b.TransNumber = $3 AND b.StoreCode = $4
GROUP BY b.TransId, s.StoreCode, c.CustomerCode
$$;

CREATE FUNCTION ssp_BillCopyDetail4Print(BDate timestamp, BSeries text, BNumber integer, SCode integer, Decimals integer)
RETURNS text LANGUAGE sql AS $$
SELECT xmlelement(name "BillInfo", xmlagg(xmlelement(name "Product", xmlattributes(
    l.SNo AS "SNo", l.ProductName AS "ProductName", l.HSNCode AS "HSNCode",
    l.UnitDescription AS "UnitDescription", l.MfrShortName AS "MfrShortName",
    l.BatchDescription AS "BatchDescription", l.Quantity AS "Quantity",
    to_char(l.ExpDate, 'MM/YY') AS "ExpDate1", round(l.Rate, $5) AS "Rate",
    round(l.Gross, $5) AS "GrossWithDiscount")) ORDER BY l.SNo))::text
FROM Bill b JOIN BillLine l ON l.TransId = b.TransId
WHERE b.TransDate = $1::date AND b.TransSeries = $2 AND b.TransNumber = $3 AND b.StoreCode = $4
$$;

-- One row a tax rate of the bill TransID ($5); the other arguments name the same bill.
CREATE FUNCTION ssp_GetTaxBreakUp4Transaction(TransDate timestamp, TransSeries text, TransNumber integer, StoreCode integer, TransID integer)
RETURNS TABLE ("Description" text, "Basevalue" numeric, "CGST" numeric, "SGST" numeric, "UTGST" numeric,
               "IGST" numeric, "Cess" numeric, "TaxAmount" numeric) LANGUAGE sql AS $$
SELECT 'GST ' || l.TaxPercent || '%', sum(l.BaseValue),
       coalesce(sum(t.Gst) FILTER (WHERE b.TaxType <> 2) / 2, 0),
       coalesce(sum(t.Gst) FILTER (WHERE b.TaxType NOT IN (2, 3)) / 2, 0),
       coalesce(sum(t.Gst) FILTER (WHERE b.TaxType = 3) / 2, 0),
       coalesce(sum(t.Gst) FILTER (WHERE b.TaxType = 2), 0),
       sum(t.Cess), sum(t.Gst + t.Cess)
FROM Bill b JOIN BillLine l ON l.TransId = b.TransId,
     LATERAL (SELECT l.BaseValue * l.TaxPercent / 100 AS Gst, l.BaseValue * l.CessPercent / 100 AS Cess) t
WHERE b.TransId = $5
GROUP BY l.TaxPercent ORDER BY l.TaxPercent
$$;
