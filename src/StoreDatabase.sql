-- Store database read by the till-slip printer, in the SQL that the SQL Server stand-in
-- (stubs/SqlServerStandIn) runs on SQLite. Dates are yyyy-MM-dd text, times
-- yyyy-MM-dd HH:mm:ss text, money is REAL.

CREATE TABLE Setup (ClientName TEXT NOT NULL);

CREATE TABLE Store (
    StoreCode INTEGER PRIMARY KEY,
    StoreBrandName TEXT NOT NULL DEFAULT '',
    StoreName TEXT NOT NULL DEFAULT '',
    Address1 TEXT, Address2 TEXT, Address3 TEXT, CityName TEXT, Pincode TEXT,
    LandLine TEXT, TINNumber TEXT, CSTNumber TEXT);

CREATE TABLE TillHeader (
    TillID INTEGER PRIMARY KEY,
    StoreCode INTEGER NOT NULL,
    TerminalNumber INTEGER NOT NULL,
    OpenedBy TEXT NOT NULL,
    TillStatus INTEGER NOT NULL DEFAULT 0, -- 0 open, 1 closed
    OpenDate TEXT NOT NULL,
    OpenTime TEXT NOT NULL,
    CloseTime TEXT,
    OpeningBalance REAL NOT NULL DEFAULT 0,
    CashDenomination TEXT NOT NULL DEFAULT '',      -- code:count| for 1000, 500, 100, 50, 20, 10, 5, then code:coins|
    CashDenominationForMC TEXT NOT NULL DEFAULT '', -- CurrencyCode:amount:count| per group
    CashDenominationTotal REAL NOT NULL DEFAULT 0,
    CashDeclared REAL NOT NULL DEFAULT 0,
    CouponDeclared REAL NOT NULL DEFAULT 0,
    CardDeclared REAL NOT NULL DEFAULT 0,
    ChequeDeclared REAL NOT NULL DEFAULT 0,
    NoOfCouponsDeclared INTEGER NOT NULL DEFAULT 0,
    NoOfCardSlipsDeclared INTEGER NOT NULL DEFAULT 0,
    NoOfChequesDeclared INTEGER NOT NULL DEFAULT 0);

CREATE TABLE Currency (CurrencyCode INTEGER PRIMARY KEY, CurrencyDescription TEXT NOT NULL);

CREATE TABLE CashPickUps (
    StoreCode INTEGER NOT NULL, TerminalNumber INTEGER NOT NULL, TillID INTEGER NOT NULL,
    TillDate TEXT NOT NULL, CashPickedUp REAL NOT NULL);

-- Takings of a till, per store, terminal and till. Tender is Cash, Credit, Coupon, Card or Cheque.
CREATE TABLE Sales (
    StoreCode INTEGER NOT NULL, TerminalNumber INTEGER NOT NULL, TillID INTEGER NOT NULL,
    Tender TEXT NOT NULL, Amount REAL NOT NULL);
CREATE TABLE CustomerReceipts (
    StoreCode INTEGER NOT NULL, TerminalNumber INTEGER NOT NULL, TillID INTEGER NOT NULL,
    Tender TEXT NOT NULL, Amount REAL NOT NULL);
CREATE TABLE SupplierPayments (
    StoreCode INTEGER NOT NULL, TerminalNumber INTEGER NOT NULL, TillID INTEGER NOT NULL,
    Tender TEXT NOT NULL, Amount REAL NOT NULL);
-- Direction is In or Out.
CREATE TABLE PettyCash (
    StoreCode INTEGER NOT NULL, TerminalNumber INTEGER NOT NULL, TillID INTEGER NOT NULL,
    Direction TEXT NOT NULL, Amount REAL NOT NULL);

-- Stored procedures: the body runs with the command's parameters bound by name.
CREATE TABLE Procedures (Name TEXT PRIMARY KEY, Body TEXT NOT NULL);

-- @Value: the store code. One row <StoreDetails><Store .../></StoreDetails>, none for an unknown store.
INSERT INTO Procedures VALUES ('ssp_GetStoreDetails4PrintOut', '
SELECT ''<StoreDetails><Store'' || group_concat('' '' || a.key || ''="''
       || replace(replace(replace(ifnull(a.value, ''''), ''&'', ''&amp;''), ''<'', ''&lt;''), ''"'', ''&quot;'')
       || ''"'', '''') || ''/></StoreDetails>''
FROM Store s, json_each(json_object(''StoreBrandName'', s.StoreBrandName, ''StoreName'', s.StoreName,
     ''Address1'', s.Address1, ''Address2'', s.Address2, ''Address3'', s.Address3, ''CityName'', s.CityName,
     ''Pincode'', s.Pincode, ''LandLine'', s.LandLine, ''TINNumber'', s.TINNumber, ''CSTNumber'', s.CSTNumber)) a
WHERE s.StoreCode = @Value
GROUP BY s.StoreCode;');

-- @TerNo, @SCode, @TID (and @OpenDate, unused): one row of sums per result set, in the
-- order sales, receipts, supplier payments, cash pick-ups, petty cash.
INSERT INTO Procedures VALUES ('ssp_CloseTill', '
SELECT total(CASE Tender WHEN ''Cash'' THEN Amount END) AS CashSales,
       total(CASE Tender WHEN ''Credit'' THEN Amount END) AS CreditSales,
       total(CASE Tender WHEN ''Coupon'' THEN Amount END) AS CouponSales,
       total(CASE Tender WHEN ''Card'' THEN Amount END) AS CardSales
FROM Sales WHERE StoreCode = @SCode AND TerminalNumber = @TerNo AND TillID = @TID;
SELECT total(CASE Tender WHEN ''Cash'' THEN Amount END) AS CashRec,
       total(CASE Tender WHEN ''Cheque'' THEN Amount END) AS ChequeRec,
       total(CASE Tender WHEN ''Card'' THEN Amount END) AS CardRec
FROM CustomerReceipts WHERE StoreCode = @SCode AND TerminalNumber = @TerNo AND TillID = @TID;
SELECT total(CASE Tender WHEN ''Cash'' THEN Amount END) AS CashPay,
       total(CASE Tender WHEN ''Cheque'' THEN Amount END) AS ChequePay,
       total(CASE Tender WHEN ''Card'' THEN Amount END) AS CardPay
FROM SupplierPayments WHERE StoreCode = @SCode AND TerminalNumber = @TerNo AND TillID = @TID;
SELECT total(CashPickedUp) AS CashPickedUp
FROM CashPickUps WHERE StoreCode = @SCode AND TerminalNumber = @TerNo AND TillID = @TID;
SELECT total(CASE Direction WHEN ''In'' THEN Amount END) AS CashIn,
       total(CASE Direction WHEN ''Out'' THEN Amount END) AS CashOut
FROM PettyCash WHERE StoreCode = @SCode AND TerminalNumber = @TerNo AND TillID = @TID;');
