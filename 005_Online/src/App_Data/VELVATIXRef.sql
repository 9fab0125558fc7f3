-- Schema of the reference parts databases VELVATIXRef.Mdb and PBSREF.Mdb, created with:
-- sqlite3 VELVATIXRef.Mdb < VELVATIXRef.sql and sqlite3 PBSREF.Mdb < VELVATIXRef.sql
-- Types map to DAO field types; index "T_I" is the Jet index I of table T.

CREATE TABLE RefPart (
  OEM TEXT(25),
  BarCode TEXT(25),
  Brand TEXT(20),
  Category TEXT(20),
  CompressedPart TEXT(25),
  Cost CURRENCY,
  [Desc] TEXT(50),
  [Group] TEXT(20),
  MfgCode TEXT(20),
  PackSize TEXT(20),
  Part TEXT(25),
  PriceA CURRENCY,
  PriceB CURRENCY,
  PriceC CURRENCY,
  PriceD CURRENCY,
  Status TEXT(20),
  SubCategory TEXT(20),
  SubGroup TEXT(20)
);
CREATE INDEX "RefPart_OEM" ON RefPart (OEM);
CREATE INDEX "RefPart_BarCode" ON RefPart (BarCode);

CREATE TABLE Category (
  GroupCode TEXT(20),
  SubCategoryName TEXT(50)
);
CREATE INDEX "Category_GroupCode" ON Category (GroupCode);
