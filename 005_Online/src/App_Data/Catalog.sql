-- <Catalog>.mdb: one catalog named in icat.mdb (GetCatalogs, GetCDS, GetCData, UpdateCDX, GetCDX).
CREATE TABLE Items (Make TEXT(50), Model TEXT(50));
CREATE INDEX "Items_Make" ON Items (Make, Model);
