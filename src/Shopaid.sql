-- The shop's tables and the stored procedures that the bill print formats call, for PostgreSQL.
-- The procedures return the XML that the formats read; a NULL column would drop its attribute, so it comes as ''.

CREATE TABLE Client (ClientName varchar(100) NOT NULL);

CREATE TABLE Store (
    StoreCode integer PRIMARY KEY,
    Address1 varchar(100), Address2 varchar(100), Address3 varchar(100),
    CityName varchar(50), Pincode varchar(10),
    Mobile varchar(20), LandLine varchar(20), Email varchar(100),
    DLNumber varchar(50), CIN varchar(30), GSTIN varchar(20),
    DealerType integer NOT NULL DEFAULT 0              -- 1: registered dealer, prints HSN codes and taxes
);

-- a store's options by key: ForwardFeed, BillFooterMessage1, BillFooterMessage2, ...
CREATE TABLE StoreOption (
    StoreCode integer NOT NULL REFERENCES Store,
    ParamKey varchar(50) NOT NULL,
    OptionValue varchar(200),
    PRIMARY KEY (StoreCode, ParamKey)
);

CREATE TABLE Customer (
    CustomerCode integer PRIMARY KEY,
    CustomerName varchar(100) NOT NULL,
    GSTNumber varchar(20), Address1 varchar(100), Address2 varchar(100), Address3 varchar(100),
    Mobile varchar(20)
);

CREATE TABLE Bill (
    StoreCode integer NOT NULL REFERENCES Store,
    BillDate date NOT NULL,
    BillSeries varchar(10) NOT NULL,
    BillNumber integer NOT NULL,
    BillTime time NOT NULL,
    CustomerCode integer NOT NULL DEFAULT 0,           -- 0: a walk-in, named on the bill itself
    CustomerName varchar(100), Mobile varchar(20), DoctorName varchar(100),
    PODStateName varchar(50), PODState varchar(5),     -- place of supply
    TaxType integer NOT NULL,                          -- 1: CGST and SGST, 2: IGST, 3: CGST and UTGST
    DiscountAmount numeric(12,2) NOT NULL DEFAULT 0,
    BillAmount numeric(12,2) NOT NULL,
    CGST numeric(12,2) NOT NULL DEFAULT 0, SGST numeric(12,2) NOT NULL DEFAULT 0,
    IGST numeric(12,2) NOT NULL DEFAULT 0, UTGST numeric(12,2) NOT NULL DEFAULT 0,
    CESS numeric(12,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber)
);

CREATE TABLE BillDetail (
    StoreCode integer NOT NULL,
    BillDate date NOT NULL,
    BillSeries varchar(10) NOT NULL,
    BillNumber integer NOT NULL,
    SNo integer NOT NULL,
    ProductName varchar(100) NOT NULL, MfrShortName varchar(10) NOT NULL, HSNCode varchar(10) NOT NULL,
    Quantity numeric(10,2) NOT NULL, ExpDate date NOT NULL,
    GrossWithDiscount numeric(12,2) NOT NULL,
    TaxDescription varchar(20) NOT NULL, TaxAmount numeric(12,2) NOT NULL,
    PRIMARY KEY (StoreCode, BillDate, BillSeries, BillNumber, SNo),
    FOREIGN KEY (StoreCode, BillDate, BillSeries, BillNumber) REFERENCES Bill
);

CREATE FUNCTION ssp_GetStoreDetails4PrintOut(integer) RETURNS xml LANGUAGE sql AS $$
    SELECT xmlelement(name "StoreDetails", xmlelement(name "Store", xmlattributes(
        coalesce(Address1, '') AS "Address1", coalesce(Address2, '') AS "Address2", coalesce(Address3, '') AS "Address3",
        coalesce(CityName, '') AS "CityName", coalesce(Pincode, '') AS "Pincode",
        coalesce(Mobile, '') AS "Mobile", coalesce(LandLine, '') AS "LandLine", coalesce(Email, '') AS "Email",
        coalesce(DLNumber, '') AS "DLNumber", coalesce(CIN, '') AS "CIN", DealerType AS "DealerType")))
    FROM Store WHERE StoreCode = $1
$$;

CREATE FUNCTION ssp_GetCustomerDetails4PrintOut(text) RETURNS xml LANGUAGE sql AS $$
    SELECT xmlelement(name "CustomerDetails", xmlelement(name "Customer", xmlattributes(
        CustomerCode AS "CustomerCode", CustomerName AS "CustomerName")))
    FROM Customer WHERE CustomerCode::text = $1
$$;

-- the bill of that date, series, number and store; a registered customer's details come from Customer
CREATE FUNCTION ssp_BillCopyHeader4Print("BDate" timestamp, "BSeries" text, "BNumber" integer, "SCode" integer, "Decimals" integer)
RETURNS xml LANGUAGE sql AS $$
    SELECT xmlelement(name "BillInfo", xmlelement(name "BillHeader", xmlattributes(
        b.CustomerCode AS "CustomerCode", coalesce(s.GSTIN, '') AS "StoreGSTIN",
        coalesce(b.PODStateName, '') AS "PODStateName", coalesce(b.PODState, '') AS "PODState",
        to_char(b.BillDate, 'DD/MM/YYYY') AS "BillDate", to_char(b.BillTime, 'HH24:MI') AS "BillTime",
        coalesce(c.CustomerName, b.CustomerName, '') AS "CustomerName", coalesce(c.GSTNumber, '') AS "GSTNumber",
        coalesce(c.Address1, '') AS "Address1", coalesce(c.Address2, '') AS "Address2", coalesce(c.Address3, '') AS "Address3",
        coalesce(c.Mobile, b.Mobile, '') AS "CAMobile", coalesce(b.DoctorName, '') AS "DoctorName",
        count(d.SNo) AS "TotalItems", round(b.DiscountAmount, "Decimals") AS "DiscountAmount",
        round(coalesce(sum(d.TaxAmount), 0), "Decimals") AS "TotalVAT", round(b.BillAmount, "Decimals") AS "BillAmount",
        b.TaxType AS "TaxType", round(b.CGST, "Decimals") AS "CGST", round(b.SGST, "Decimals") AS "SGST",
        round(b.IGST, "Decimals") AS "IGST", round(b.UTGST, "Decimals") AS "UTGST", round(b.CESS, "Decimals") AS "CESS")))
    FROM Bill b JOIN Store s ON s.StoreCode = b.StoreCode
    LEFT JOIN Customer c ON c.CustomerCode = b.CustomerCode
    LEFT JOIN BillDetail d ON (d.StoreCode, d.BillDate, d.BillSeries, d.BillNumber) = (b.StoreCode, b.BillDate, b.BillSeries, b.BillNumber)
    WHERE b.StoreCode = "SCode" AND b.BillDate = "BDate"::date AND b.BillSeries = "BSeries" AND b.BillNumber = "BNumber"
    GROUP BY b.StoreCode, b.BillDate, b.BillSeries, b.BillNumber, s.StoreCode, c.CustomerCode
$$;

-- the bill's products in SNo order; none when the bill has no lines
CREATE FUNCTION ssp_BillCopyDetail4Print("BDate" timestamp, "BSeries" text, "BNumber" integer, "SCode" integer, "Decimals" integer)
RETURNS xml LANGUAGE sql AS $$
    SELECT xmlelement(name "BillInfo", xmlagg(xmlelement(name "Product", xmlattributes(
        SNo AS "SNo", ProductName AS "ProductName", MfrShortName AS "MfrShortName", Quantity AS "Quantity",
        to_char(ExpDate, 'MM/YY') AS "ExpDate1", round(GrossWithDiscount, "Decimals") AS "GrossWithDiscount",
        HSNCode AS "HSNCode", TaxDescription AS "TaxDescription", round(TaxAmount, "Decimals") AS "TaxAmount"))
        ORDER BY SNo))
    FROM BillDetail
    WHERE StoreCode = "SCode" AND BillDate = "BDate"::date AND BillSeries = "BSeries" AND BillNumber = "BNumber"
    HAVING count(*) > 0
$$;
