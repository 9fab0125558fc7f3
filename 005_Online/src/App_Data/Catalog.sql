-- Schema of one catalog <Catalog>.mdb named in icat.mdb (GetCatalogs, GetCDS, GetCData, UpdateCDX,
-- GetCDX), created with: sqlite3 <Catalog>.mdb < Catalog.sql
CREATE TABLE Items (
  Make TEXT(50),
  Model TEXT(50)
);
CREATE INDEX "Items_Make" ON Items (Make, Model);
