-- icat.mdb: the list of catalogs in a catalog folder (GetCatalogs; each other .mdb there is a catalog, see Catalog.sql).
CREATE TABLE Catalogs (Catalog TEXT(50), Lines LONG);
CREATE UNIQUE INDEX "Catalogs_Catalog" ON Catalogs (Catalog);
