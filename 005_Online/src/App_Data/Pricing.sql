-- Schema of the outside suppliers' price list Pricing.mdb (GetJALVOLIAPartsDX, GetSCAPartsDX),
-- created with: sqlite3 Pricing.mdb < Pricing.sql
CREATE TABLE Pricing (
  Part TEXT(25),
  [Desc] TEXT(50),
  Brand TEXT(20),
  Supplier TEXT(20),
  RefPrice CURRENCY,
  Price CURRENCY,
  SPCode TEXT(20),
  BarCode TEXT(25)
);
CREATE INDEX "Pricing_Part" ON Pricing (Part, Brand);
