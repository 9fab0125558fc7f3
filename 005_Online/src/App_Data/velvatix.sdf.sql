-- Schema of the compact reference parts database velvatix.sdf (GetRefPartsSQLDX; GetSQLDX through GetCDX),
-- created with: sqlite3 velvatix.sdf < velvatix.sdf.sql
CREATE TABLE RefPart (
  Part TEXT(25),
  CompressedPart TEXT(25),
  [Desc] TEXT(50),
  Brand TEXT(20),
  MfgCode TEXT(20),
  PriceA CURRENCY,
  PriceB CURRENCY,
  PriceC CURRENCY,
  PriceD CURRENCY,
  Cost CURRENCY,
  BarCode TEXT(25),
  OEM TEXT(25),
  Status TEXT(20),
  PackSize TEXT(20)
);
CREATE INDEX "RefPart_Part" ON RefPart (Part);
CREATE INDEX "RefPart_CompressedPart" ON RefPart (CompressedPart);
