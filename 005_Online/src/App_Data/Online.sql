-- Schema of the web orders database Online.Mdb, created with: sqlite3 Online.Mdb < Online.sql
-- Types map to DAO field types; index "T_I" is the Jet index I of table T.

CREATE TABLE Orders (
  CustCode TEXT(20),
  [Date] DATETIME,
  Description TEXT(255),
  Nett CURRENCY,
  Ord DOUBLE,
  OrderNo TEXT(20),
  PackSlip TEXT(20),
  Part TEXT(25),
  Price CURRENCY
);

CREATE TABLE Enquiries (
  CustCode TEXT(20),
  [Date] DATETIME,
  PartSearch TEXT(255)
);
