-- Schema of the catalog list icat.mdb in a catalog folder (GetCatalogs; every other .mdb there is a
-- catalog, see Catalog.sql), created with: sqlite3 icat.mdb < icat.sql
CREATE TABLE Catalogs (
  Catalog TEXT(50),
  Lines LONG
);
CREATE UNIQUE INDEX "Catalogs_Catalog" ON Catalogs (Catalog);
