-- Schema of the shop database VELVATIX.Mdb, created with: sqlite3 VELVATIX.Mdb < VELVATIX.sql, then
-- sqlite3 VELVATIX.Mdb < PBO.sql: its transaction tables VelvatixTrans, Pbstrans and StkTrans are those of PBO.Mdb.
-- Types map to DAO field types; index "T_I" is the Jet index I of table T.

CREATE TABLE Info (
  Address1 TEXT(50),
  Address2 TEXT(50),
  Address3 TEXT(50),
  AutoKit YESNO,
  BaseCost YESNO,
  BOSystem YESNO,
  CsgnWH TEXT(20),
  CsgnYN YESNO,
  Fax TEXT(20),
  InvoiceNo LONG,
  Name TEXT(50),
  NextCust LONG,
  OrderNo LONG,
  PackSlipNo LONG,
  Pbsdate DATETIME,
  PeriodNo LONG,
  Phone TEXT(20),
  PriceLvl YESNO,
  PrntRetail YESNO,
  RecBatchNo LONG,
  VelvatixDate DATETIME,
  YearNo LONG
);

CREATE TABLE VELVATIXInfo (
  ABN TEXT(20),
  CurrentCostAsBase YESNO,
  GLSalesYN YESNO,
  GSTIncPrice YESNO,
  POS YESNO,
  PriceBySupplier YESNO,
  PriceDecimal YESNO,
  RefpriceB YESNO,
  SupressKitTrn YESNO,
  TaxRateF DOUBLE,
  TaxRateG DOUBLE
);

CREATE TABLE BusInfo (
  EmailFrom TEXT(255),
  EmailHost TEXT(255),
  EmailPassword TEXT(255),
  EmailUserID TEXT(255),
  PartListNo LONG,
  ShowSODate YESNO,
  SyncLocationQty YESNO
);

CREATE TABLE Customer (
  CustCode TEXT(20),
  ABN TEXT(20),
  Address1 TEXT(50),
  Address2 TEXT(50),
  Address3 TEXT(50),
  Area TEXT(20),
  BillTo TEXT(20),
  BkOrd YESNO,
  [Current] CURRENCY,
  DelAd1 TEXT(50),
  DelAd2 TEXT(50),
  DelAd3 TEXT(50),
  DelPCode TEXT(20),
  FSale DATETIME,
  GSTExempt YESNO,
  LastModified DATETIME,
  LastPdDate DATETIME,
  LSale DATETIME,
  MktCode TEXT(20),
  Name TEXT(50),
  NinetyDays CURRENCY,
  NoPromo YESNO,
  PCode TEXT(20),
  PftPcMtd DOUBLE,
  PftPcYtd DOUBLE,
  PftValMtd CURRENCY,
  PftValYtd CURRENCY,
  PriceAs TEXT(20),
  PriceLvl TEXT(20),
  Rebate DOUBLE,
  RecMtd CURRENCY,
  RecYtd CURRENCY,
  RptCode TEXT(20),
  SalesMan TEXT(20),
  SalValMtd CURRENCY,
  SalValYtd CURRENCY,
  SixtyDays CURRENCY,
  Terms TEXT(20),
  ThirtyDays CURRENCY,
  Total CURRENCY,
  TransMtd LONG,
  TransYtd LONG
);
CREATE UNIQUE INDEX "Customer_CustCode" ON Customer (CustCode);

CREATE TABLE CustPrce (
  CustCode TEXT(20),
  Disc TEXT(20),
  EndDate DATETIME,
  [Group] TEXT(20),
  GrpPrice CURRENCY,
  Part TEXT(25),
  Price CURRENCY,
  QtyPrice DOUBLE,
  RefPrice CURRENCY,
  StartDate DATETIME,
  SubGroup TEXT(20)
);

CREATE TABLE CustGrph (
  CustCode TEXT(20),
  Year LONG,
  Month LONG,
  Balance CURRENCY,
  ProfitVal CURRENCY,
  RcptVal CURRENCY,
  SalesVal CURRENCY,
  Trans LONG
);
CREATE INDEX "CustGrph_CustCode" ON CustGrph (CustCode, Year, Month);

CREATE TABLE Supplier (
  SuppCode TEXT(20),
  ABN TEXT(20),
  Account TEXT(20),
  AcctNo TEXT(20),
  Address1 TEXT(50),
  Address2 TEXT(50),
  Address3 TEXT(50),
  Area TEXT(20),
  BSBNo TEXT(20),
  [Current] CURRENCY,
  Email TEXT(255),
  Fax TEXT(20),
  LastModified DATETIME,
  LastPdDate DATETIME,
  Name TEXT(50),
  NinetyDays CURRENCY,
  PaidMtd CURRENCY,
  PaidYtd CURRENCY,
  PCode TEXT(20),
  PurValMtd CURRENCY,
  PurValYtd CURRENCY,
  RptCode TEXT(20),
  SixtyDays CURRENCY,
  Status TEXT(20),
  ThirtyDays CURRENCY,
  Total CURRENCY
);
CREATE UNIQUE INDEX "Supplier_SuppCode" ON Supplier (SuppCode);

CREATE TABLE SuppGrph (
  SuppCode TEXT(20),
  Year LONG,
  Month LONG,
  PaidVal CURRENCY,
  PurchVal CURRENCY
);
CREATE INDEX "SuppGrph_SuppCode" ON SuppGrph (SuppCode, Year, Month);

CREATE TABLE Product (
  Part TEXT(25),
  BarCode TEXT(25),
  UID COUNTER,
  AllocQty DOUBLE,
  AveCost CURRENCY,
  BatchNo LONG,
  BkOrdQty DOUBLE,
  BkOrdVal CURRENCY,
  CodeField TEXT(20),
  CompressedPart TEXT(25),
  CurrCost CURRENCY,
  CustOrdQty DOUBLE,
  CustOrdVal CURRENCY,
  Descr TEXT(50),
  FixPrice YESNO,
  FPurDate DATETIME,
  FSaleDate DATETIME,
  GrpCode TEXT(20),
  InStkQty DOUBLE,
  InStkVal CURRENCY,
  JCOrdQty DOUBLE,
  LastCost CURRENCY,
  LastModified DATETIME,
  LocalQty DOUBLE,
  LocalVal CURRENCY,
  Location TEXT(20),
  LPurDate DATETIME,
  LSaleDate DATETIME,
  Markup DOUBLE,
  Notes TEXT(255),
  OEM TEXT(25),
  PackSize TEXT(20),
  PftPcMtd DOUBLE,
  PftPcYtd DOUBLE,
  PftValMtd CURRENCY,
  PftValYtd CURRENCY,
  PrefSupp TEXT(20),
  Price1 CURRENCY,
  Price2 CURRENCY,
  Price3 CURRENCY,
  Price4 CURRENCY,
  Price5 CURRENCY,
  Price6 CURRENCY,
  PriceLvl TEXT(20),
  PriceUpdated DATETIME,
  ProFinDate DATETIME,
  Promo1 CURRENCY,
  Promo2 CURRENCY,
  Promo3 CURRENCY,
  Promo4 CURRENCY,
  Promo5 CURRENCY,
  Promo6 CURRENCY,
  ProStDate DATETIME,
  PurQtyMtd DOUBLE,
  PurQtyYtd DOUBLE,
  PurValMtd CURRENCY,
  PurValYtd CURRENCY,
  SalQtyMtd DOUBLE,
  SalQtyYtd DOUBLE,
  SalValMtd CURRENCY,
  SalValYtd CURRENCY,
  STUpdated DATETIME,
  SubGroup TEXT(20),
  SuppOrdDate DATETIME,
  SuppOrdQty DOUBLE,
  SuppOrdVal CURRENCY,
  TaxCode TEXT(20),
  UseQtyMtd DOUBLE,
  UseQtyYtd DOUBLE,
  ZeroStock YESNO
);
CREATE UNIQUE INDEX "Product_Part" ON Product (Part);
CREATE INDEX "Product_BarCode" ON Product (BarCode);
CREATE UNIQUE INDEX "Product_UID" ON Product (UID);

CREATE TABLE ProdCsgn (
  Part TEXT(25),
  Area TEXT(20),
  AveCost CURRENCY,
  BkOrdQty DOUBLE,
  BkOrdVal CURRENCY,
  CustOrdQty DOUBLE,
  CustOrdVal CURRENCY,
  FPurDate DATETIME,
  FSaleDate DATETIME,
  InStkQty DOUBLE,
  InStkVal CURRENCY,
  LastCost CURRENCY,
  LocalQty DOUBLE,
  LocalVal CURRENCY,
  Location TEXT(20),
  LPurDate DATETIME,
  LSaleDate DATETIME,
  MaxLvlQty DOUBLE,
  MinLvlQty DOUBLE,
  PftValMtd CURRENCY,
  PftValYtd CURRENCY,
  PurQtyMtd DOUBLE,
  PurQtyYtd DOUBLE,
  SalQtyMtd DOUBLE,
  SalQtyYtd DOUBLE,
  SalValMtd CURRENCY,
  SalValYtd CURRENCY,
  SuppOrdQty DOUBLE,
  SuppOrdVal CURRENCY,
  UseQtyMtd DOUBLE,
  UseQtyYtd DOUBLE
);
CREATE INDEX "ProdCsgn_Part" ON ProdCsgn (Part, Area);

CREATE TABLE ProdGrph (
  Part TEXT(25),
  Year LONG,
  Month LONG,
  ProfitVal CURRENCY,
  PurchQty DOUBLE,
  PurchVal CURRENCY,
  SalesQty DOUBLE,
  SalesVal CURRENCY,
  UsageQty DOUBLE
);
CREATE INDEX "ProdGrph_Part" ON ProdGrph (Part, Year, Month);

CREATE TABLE CsgnGrph (
  Part TEXT(25),
  Area TEXT(20),
  Year LONG,
  Month LONG,
  ProfitVal CURRENCY,
  PurchQty DOUBLE,
  PurchVal CURRENCY,
  SalesQty DOUBLE,
  SalesVal CURRENCY,
  UsageQty DOUBLE
);
CREATE INDEX "CsgnGrph_Part" ON CsgnGrph (Part, Area, Year, Month);

CREATE TABLE CsgnArea (
  Area TEXT(20)
);

CREATE TABLE ProdLcn (
  Part TEXT(25),
  CsgnArea TEXT(20),
  Location TEXT(20),
  InStkQty DOUBLE,
  LastUpdated DATETIME
);
CREATE INDEX "ProdLcn_Part" ON ProdLcn (Part, CsgnArea, Location);

CREATE TABLE ProdSrch (
  Part TEXT(25),
  RefPart TEXT(25)
);

CREATE TABLE ProdAlt (
  SuppPart TEXT(25),
  SuppProd TEXT(25)
);

CREATE TABLE Kit (
  KitCode TEXT(25),
  KitPart TEXT(25),
  KitQty DOUBLE
);

CREATE TABLE COInv (
  CustCode TEXT(20),
  CustomerPart TEXT(25),
  DateOrdered DATETIME,
  Description TEXT(255),
  InvoiceNumber TEXT(20),
  Lne LONG,
  OrderNumber TEXT(20),
  PackSlip TEXT(20),
  Part TEXT(25),
  PriceOrdered CURRENCY,
  PriceSupplied CURRENCY,
  QtyOrdered DOUBLE,
  QtySupplied DOUBLE
);

CREATE TABLE SOInv (
  DateOrdered DATETIME,
  Description TEXT(255),
  InvoiceNumber TEXT(20),
  Lne LONG,
  OrderNumber TEXT(20),
  PackSlip TEXT(20),
  Part TEXT(25),
  PriceOrdered CURRENCY,
  PriceSupplied CURRENCY,
  QtyOrdered DOUBLE,
  QtySupplied DOUBLE,
  SuppCode TEXT(20),
  SupplierPart TEXT(25)
);

CREATE TABLE PartList (
  PartListNo LONG,
  Reference TEXT(20),
  Lne LONG,
  BarCode TEXT(25),
  Brand TEXT(20),
  ComputerName TEXT(255),
  Cost CURRENCY,
  [Date] DATETIME,
  Description TEXT(255),
  Nett CURRENCY,
  Part TEXT(25),
  Price CURRENCY,
  Qty DOUBLE,
  Supplier TEXT(20)
);
CREATE INDEX "PartList_PRefLine" ON PartList (PartListNo, Reference, Lne);

CREATE TABLE InvPmt (
  Amount CURRENCY,
  ApplyDate DATETIME,
  Batch LONG,
  CustSupp TEXT(20),
  InvNo TEXT(20),
  Reference TEXT(20),
  TrnDate DATETIME
);
CREATE INDEX "InvPmt_Reference" ON InvPmt (Reference, InvNo);
