-- Pricing.mdb: outside suppliers' price lists (GetJALVOLIAPartsDX, GetSCAPartsDX).
CREATE TABLE Pricing (Part TEXT(30), "Desc" TEXT(50), Brand TEXT(20), Supplier TEXT(30), RefPrice CURRENCY, Price CURRENCY, SPCode TEXT(10), BarCode TEXT(20));
CREATE INDEX "Pricing_Part" ON Pricing (Part, Brand);
