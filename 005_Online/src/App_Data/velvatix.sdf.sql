-- velvatix.sdf: the reference parts on the compact database (GetRefPartsSQLDX, GetSQLDX through GetCDX).
CREATE TABLE RefPart (Part TEXT(30), CompressedPart TEXT(30), "Desc" TEXT(50), Brand TEXT(20), MfgCode TEXT(30), PriceA CURRENCY, PriceB CURRENCY, PriceC CURRENCY, PriceD CURRENCY, Cost CURRENCY, BarCode TEXT(20), OEM TEXT(30), Status TEXT(10), PackSize DOUBLE);
CREATE INDEX "RefPart_Part" ON RefPart (Part);
CREATE INDEX "RefPart_CompressedPart" ON RefPart (CompressedPart);
