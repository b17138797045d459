-- The point-of-sale database CWPOS.mdb beside the main database, in SQLite form for the Jet
-- stand-in (types as in WebRes.sql).

CREATE TABLE Categories (CategoryName TEXT COLLATE NOCASE);

CREATE TABLE ReceiptTbl (
    ReceiptNumber INTEGER, DateTime DATETIME, Category TEXT COLLATE NOCASE, Total CURRENCY, Tax1 CURRENCY,
    Tax2 CURRENCY, Tax3 CURRENCY, Voided YESNO
);

CREATE TABLE Credits (
    DateTime DATETIME, PaymentType TEXT COLLATE NOCASE, PaymentAmount CURRENCY,
    CurrencyCategory TEXT COLLATE NOCASE, Voided YESNO
);
