-- Database schema of the library: every table the SQL in src/ reads or writes, with the columns
-- the code uses, and views for the Access saved queries it reads like tables. SQLite dialect; the
-- ADODB / OleDb stand-ins open the file named by the connection string's Data Source.
--   sqlite3 pms17.accdb < src/schema.sql      (the company database)
--   sqlite3 pmsur17.accdb < src/schema.sql    (the user-log database WriteUserlog writes to)
-- Dates are DATETIME holding 'yyyy-MM-dd HH:mm:ss'; Yes/No columns are BOOLEAN holding -1 / 0;
-- amounts, rates and quantities DOUBLE; codes and counts INTEGER; text compares without case.
-- The work tables temp, temp1, temp3, temp4, temp333, balancesheet, invtaxdetail and userlog are
-- filled by the code itself.

CREATE TABLE accountgrouphead (
  sno TEXT COLLATE NOCASE,
  acgrouphead TEXT COLLATE NOCASE,
  cropening DOUBLE,
  dropening DOUBLE
);
CREATE TABLE accountgroupheaddetails (
  amount DOUBLE,
  invno TEXT COLLATE NOCASE,
  acno INTEGER
);
CREATE TABLE adjustvalue (
  amount DOUBLE,
  tono TEXT COLLATE NOCASE,
  fromno TEXT COLLATE NOCASE,
  [type] INTEGER,
  totype TEXT COLLATE NOCASE
);
CREATE TABLE area (
  areano INTEGER,
  areaname TEXT COLLATE NOCASE
);
CREATE TABLE balancesheet (
  groupaccno INTEGER,
  groupname TEXT COLLATE NOCASE,
  grouptype TEXT COLLATE NOCASE,
  groupunder INTEGER,
  accountbook TEXT COLLATE NOCASE,
  showrec BOOLEAN,
  showdetail BOOLEAN,
  gtype TEXT COLLATE NOCASE,
  debit DOUBLE,
  credit DOUBLE,
  clbalance DOUBLE
);
CREATE TABLE bankcopy (
  sno TEXT COLLATE NOCASE,
  sdate DATETIME,
  remarks TEXT COLLATE NOCASE,
  partybank TEXT COLLATE NOCASE,
  add1 TEXT COLLATE NOCASE,
  add2 TEXT COLLATE NOCASE,
  bankcity TEXT COLLATE NOCASE,
  bankcode TEXT COLLATE NOCASE
);
CREATE TABLE bankcopydetail (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME,
  gross DOUBLE,
  items DOUBLE,
  cases DOUBLE,
  lrno TEXT COLLATE NOCASE,
  lrdate DATETIME,
  sno TEXT COLLATE NOCASE,
  pcode INTEGER
);
CREATE TABLE billseries (
  seriesname TEXT COLLATE NOCASE,
  serialno INTEGER,
  billtype TEXT COLLATE NOCASE,
  seriesdese TEXT COLLATE NOCASE
);
CREATE TABLE breakage (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME
);
CREATE TABLE breakagedetail (
  quantity DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  freequantity DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE challan (
  sno TEXT COLLATE NOCASE,
  sdate DATETIME,
  pcode INTEGER,
  invdate DATETIME
);
CREATE TABLE challandetail (
  qtybilled DOUBLE,
  convqty DOUBLE,
  purchaserate DOUBLE,
  sno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  autoinc INTEGER,
  batchno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE,
  qtyfree DOUBLE,
  mrp DOUBLE,
  discountamount DOUBLE,
  excise DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE claim (
  claimno TEXT COLLATE NOCASE,
  claimdate DATETIME,
  remarks TEXT COLLATE NOCASE,
  settleddate DATETIME,
  settledamount DOUBLE,
  settledmatter TEXT COLLATE NOCASE,
  [type] TEXT COLLATE NOCASE,
  psno TEXT COLLATE NOCASE,
  pcode INTEGER
);
CREATE TABLE claimdetail (
  matter TEXT COLLATE NOCASE,
  amount DOUBLE,
  claimno TEXT COLLATE NOCASE,
  pno1 INTEGER
);
CREATE TABLE company (
  companyname TEXT COLLATE NOCASE,
  companyinfo TEXT COLLATE NOCASE,
  prefix TEXT COLLATE NOCASE,
  yearfrom DATETIME,
  yearto DATETIME
);
CREATE TABLE companylist (
  companyno INTEGER,
  datafile TEXT COLLATE NOCASE
);
CREATE TABLE companysub (
  cname TEXT COLLATE NOCASE,
  sno INTEGER,
  dbname TEXT COLLATE NOCASE
);
CREATE TABLE credit (
  creditno TEXT COLLATE NOCASE,
  csno TEXT COLLATE NOCASE,
  creditdate DATETIME,
  pcode INTEGER,
  gross DOUBLE,
  remarks TEXT COLLATE NOCASE,
  postinginaccount BOOLEAN,
  amount DOUBLE,
  lessdiscount DOUBLE,
  freight DOUBLE,
  cashdiscountamt DOUBLE,
  prodtax DOUBLE,
  roundedoff DOUBLE,
  paid DOUBLE
);
CREATE TABLE creditdetail (
  pno1 INTEGER,
  creditno TEXT COLLATE NOCASE,
  taxtype TEXT COLLATE NOCASE,
  productpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  quantity DOUBLE,
  quantityfree DOUBLE,
  qtyrepl DOUBLE,
  taxamount DOUBLE,
  discount DOUBLE,
  amount DOUBLE,
  rate1 DOUBLE,
  retinvno TEXT COLLATE NOCASE,
  status TEXT COLLATE NOCASE,
  autoinc INTEGER,
  mrp DOUBLE,
  discountper DOUBLE,
  rate2 DOUBLE,
  orgmrp DOUBLE,
  godownname TEXT COLLATE NOCASE,
  scheme TEXT COLLATE NOCASE
);
CREATE TABLE debit (
  creditno TEXT COLLATE NOCASE,
  creditdate DATETIME,
  csno TEXT COLLATE NOCASE,
  pcode INTEGER,
  gross DOUBLE,
  remarks TEXT COLLATE NOCASE,
  postinginaccount BOOLEAN,
  amount DOUBLE,
  lessdiscount DOUBLE,
  otheradj DOUBLE,
  prodtax DOUBLE,
  paid DOUBLE,
  roundedoff DOUBLE
);
CREATE TABLE debitdetail (
  taxtype TEXT COLLATE NOCASE,
  productpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  quantity DOUBLE,
  quantityfree DOUBLE,
  taxamount DOUBLE,
  amount DOUBLE,
  discount DOUBLE,
  rate1 DOUBLE,
  creditno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  retinvno TEXT COLLATE NOCASE,
  retinvdate DATETIME,
  status TEXT COLLATE NOCASE,
  autoinc INTEGER,
  mrp DOUBLE,
  discountper DOUBLE,
  orgmrp DOUBLE,
  orgrate DOUBLE,
  godownname TEXT COLLATE NOCASE,
  rate2 DOUBLE,
  scheme TEXT COLLATE NOCASE
);
CREATE TABLE distributionparameter (
  recordname TEXT COLLATE NOCASE,
  remarksstyle INTEGER,
  headline10 TEXT COLLATE NOCASE,
  discount1print TEXT COLLATE NOCASE,
  discount2print TEXT COLLATE NOCASE,
  discount3print TEXT COLLATE NOCASE,
  discount4print TEXT COLLATE NOCASE,
  discount5print TEXT COLLATE NOCASE
);
-- The trial balance print formats that TrailBalanceAllRptSelection offers (9006 grouped, 9007
-- drill-down); its first list shows the 9007 rows, so a new database needs them from the start.
INSERT INTO distributionparameter (recordname, remarksstyle, headline10) VALUES
  ('TrialPrint', 9006, 'TrialBalance.rpt'),
  ('Trial_DrillDown', 9007, 'Trial_DrillDown.rpt');
CREATE TABLE district (
  districtname TEXT COLLATE NOCASE,
  districtno INTEGER,
  areano INTEGER
);
CREATE TABLE emi (
  partyname TEXT COLLATE NOCASE,
  pcode INTEGER,
  emino TEXT COLLATE NOCASE,
  interestac INTEGER,
  mobileno TEXT COLLATE NOCASE,
  loanamount DOUBLE
);
CREATE TABLE emidetail (
  emino TEXT COLLATE NOCASE,
  jrlno TEXT COLLATE NOCASE,
  principalemiamount DOUBLE,
  interestamount DOUBLE
);
CREATE TABLE footerdetail (
  mno TEXT COLLATE NOCASE,
  mdate DATETIME,
  remarks TEXT COLLATE NOCASE,
  autoinc INTEGER,
  acctype TEXT COLLATE NOCASE,
  cramount DOUBLE,
  pcode INTEGER,
  dramount DOUBLE,
  [type] TEXT COLLATE NOCASE,
  partycode INTEGER
);
CREATE TABLE godown (
  godownname TEXT COLLATE NOCASE,
  godownno INTEGER
);
CREATE TABLE [group] (
  groupname TEXT COLLATE NOCASE,
  gno INTEGER
);
CREATE TABLE groupaccount (
  groupname TEXT COLLATE NOCASE,
  groupaccno INTEGER,
  accountbook TEXT COLLATE NOCASE,
  grouptype TEXT COLLATE NOCASE,
  groupunder INTEGER
);
CREATE TABLE hold (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME
);
CREATE TABLE holddetail (
  quantity DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  freequantity DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE interestrate (
  rate DOUBLE,
  fdate DATETIME,
  tdate DATETIME
);
CREATE TABLE invtaxdetail (
  invno TEXT COLLATE NOCASE,
  [type] INTEGER,
  account INTEGER,
  accountname TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE,
  taxonamt DOUBLE,
  taxamt DOUBLE,
  totalsaleamount DOUBLE,
  prdname TEXT COLLATE NOCASE,
  prdunit TEXT COLLATE NOCASE,
  productpackname TEXT COLLATE NOCASE,
  partyname TEXT COLLATE NOCASE,
  salepurinvno TEXT COLLATE NOCASE,
  salepurdate DATETIME,
  quantity DOUBLE
);
CREATE TABLE journal (
  mno TEXT COLLATE NOCASE,
  mdate DATETIME,
  cleardate DATETIME,
  narration TEXT COLLATE NOCASE,
  mopdate DATETIME,
  csno TEXT COLLATE NOCASE,
  mop TEXT COLLATE NOCASE,
  mopno TEXT COLLATE NOCASE,
  moppay TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  [type] INTEGER,
  mdatee DATETIME
);
CREATE TABLE journaldetail (
  dramount DOUBLE,
  paid DOUBLE,
  mno TEXT COLLATE NOCASE,
  pcode INTEGER,
  acctype TEXT COLLATE NOCASE,
  cramount DOUBLE,
  mdate DATETIME,
  padjustment DOUBLE,
  [type] TEXT COLLATE NOCASE,
  autoinc INTEGER
);
CREATE TABLE levelproducts (
  pno1 INTEGER,
  levelno INTEGER
);
CREATE TABLE mjournal (
  [type] TEXT COLLATE NOCASE,
  mdate DATETIME,
  mno TEXT COLLATE NOCASE,
  mopdate DATETIME,
  narration TEXT COLLATE NOCASE,
  csno TEXT COLLATE NOCASE,
  mop TEXT COLLATE NOCASE,
  mopno TEXT COLLATE NOCASE,
  moppay TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  cleardate DATETIME,
  vouchertype TEXT COLLATE NOCASE,
  advancetaxonamount DOUBLE,
  taxplanadvance TEXT COLLATE NOCASE,
  advancetaxamount DOUBLE,
  isadvancepayment INTEGER,
  voucherstate INTEGER
);
CREATE TABLE mjournaldetail (
  mno TEXT COLLATE NOCASE,
  pcode INTEGER,
  acctype TEXT COLLATE NOCASE,
  cramount DOUBLE,
  paid DOUBLE,
  dramount DOUBLE,
  mdate DATETIME,
  [type] TEXT COLLATE NOCASE,
  padjustment DOUBLE,
  postinginaccount BOOLEAN,
  autoinc INTEGER
);
CREATE TABLE mjournalrevchargedetail (
  total DOUBLE,
  discountamount DOUBLE,
  taxplan TEXT COLLATE NOCASE,
  freequantity DOUBLE,
  purchaserate DOUBLE,
  discountper DOUBLE,
  mrp DOUBLE,
  sno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  invtype TEXT COLLATE NOCASE,
  quantity DOUBLE
);
CREATE TABLE money (
  mno TEXT COLLATE NOCASE,
  mdate DATETIME,
  narration TEXT COLLATE NOCASE,
  csno TEXT COLLATE NOCASE,
  mop TEXT COLLATE NOCASE,
  mopno TEXT COLLATE NOCASE,
  mopdate DATETIME,
  moppay TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  cleardate DATETIME,
  [type] INTEGER,
  advancetaxonamount DOUBLE,
  taxplanadvance TEXT COLLATE NOCASE,
  advancetaxamount DOUBLE,
  isadvancepayment INTEGER
);
CREATE TABLE moneydetail (
  mno TEXT COLLATE NOCASE,
  pcode INTEGER,
  acctype TEXT COLLATE NOCASE,
  dramount DOUBLE,
  cramount DOUBLE,
  mdate DATETIME,
  paid DOUBLE,
  padjustment DOUBLE,
  [type] TEXT COLLATE NOCASE,
  autoinc INTEGER
);
CREATE TABLE openingbalance (
  no1 TEXT COLLATE NOCASE,
  [date] DATETIME,
  duedate DATETIME,
  dramount DOUBLE,
  paid DOUBLE,
  narration TEXT COLLATE NOCASE,
  seriesname TEXT COLLATE NOCASE,
  pcode INTEGER,
  [type] TEXT COLLATE NOCASE
);
CREATE TABLE orderin (
  sno TEXT COLLATE NOCASE,
  [date] DATETIME,
  refno TEXT COLLATE NOCASE,
  validdate DATETIME
);
CREATE TABLE orderindetail (
  sno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  quantity DOUBLE
);
CREATE TABLE pack (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME,
  pcode INTEGER,
  [convert] BOOLEAN,
  lrno TEXT COLLATE NOCASE,
  autoinc INTEGER,
  csno TEXT COLLATE NOCASE
);
CREATE TABLE packdetail (
  quantity DOUBLE,
  convqty DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  recpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE,
  freequantity DOUBLE,
  mrp DOUBLE,
  discount DOUBLE,
  orgrate DOUBLE,
  godownname TEXT COLLATE NOCASE,
  repqty DOUBLE
);
CREATE TABLE packreturndetail (
  quantity DOUBLE,
  amount DOUBLE,
  creditno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  status TEXT COLLATE NOCASE,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  taxtype TEXT COLLATE NOCASE,
  quantityfree DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE parameter (
  localtaxname TEXT COLLATE NOCASE,
  centraltaxname TEXT COLLATE NOCASE,
  medicinecode TEXT COLLATE NOCASE,
  salereportword TEXT COLLATE NOCASE,
  purchasereportword TEXT COLLATE NOCASE,
  tinreportword TEXT COLLATE NOCASE,
  toutreportword TEXT COLLATE NOCASE,
  billseriessize INTEGER,
  showkot BOOLEAN,
  threediscount BOOLEAN,
  discount2total BOOLEAN,
  discount3total BOOLEAN,
  discount4total BOOLEAN,
  discount5total BOOLEAN,
  godown BOOLEAN,
  opstockvalue DOUBLE,
  clstockvalue DOUBLE,
  batchprintname TEXT COLLATE NOCASE
);
CREATE TABLE parameter2 (
  fieldname1 TEXT COLLATE NOCASE,
  fieldvalue1 TEXT COLLATE NOCASE
);
CREATE TABLE party (
  pname TEXT COLLATE NOCASE,
  pcode INTEGER,
  accounttype INTEGER,
  city TEXT COLLATE NOCASE,
  phone1 TEXT COLLATE NOCASE,
  phone2 TEXT COLLATE NOCASE,
  phone3 TEXT COLLATE NOCASE,
  address1 TEXT COLLATE NOCASE,
  address2 TEXT COLLATE NOCASE,
  partydistrict INTEGER,
  bstno TEXT COLLATE NOCASE,
  statecode TEXT COLLATE NOCASE,
  dropening DOUBLE,
  cropening DOUBLE,
  cdate DATETIME,
  state TEXT COLLATE NOCASE,
  pincode TEXT COLLATE NOCASE,
  cstno TEXT COLLATE NOCASE,
  dlno TEXT COLLATE NOCASE,
  faxno TEXT COLLATE NOCASE,
  email TEXT COLLATE NOCASE,
  contactperson TEXT COLLATE NOCASE,
  address3 TEXT COLLATE NOCASE,
  accountorder INTEGER,
  status TEXT COLLATE NOCASE,
  interestrate DOUBLE
);
CREATE TABLE partydetail (
  pcode INTEGER,
  saletype TEXT COLLATE NOCASE
);
CREATE TABLE processing (
  processingname TEXT COLLATE NOCASE,
  dateofprocessing DATETIME
);
CREATE TABLE processingindetail (
  inpno1qty DOUBLE,
  rate DOUBLE,
  processingname TEXT COLLATE NOCASE,
  inpno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE processingoutdetail (
  outpno1qty DOUBLE,
  rate DOUBLE,
  processingname TEXT COLLATE NOCASE,
  outpno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE prodlevel1 (
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE prodlevel2 (
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE,
  level1no INTEGER
);
CREATE TABLE prodlevel3 (
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE,
  level2no INTEGER
);
CREATE TABLE prodlevel4 (
  sname TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE,
  level3no INTEGER
);
CREATE TABLE prodstockopening (
  quantity DOUBLE,
  purchaserate DOUBLE,
  pno1 INTEGER,
  mrp DOUBLE,
  quantityfree DOUBLE,
  batchno TEXT COLLATE NOCASE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE product (
  pname TEXT COLLATE NOCASE,
  pno1 INTEGER,
  prodpack TEXT COLLATE NOCASE,
  producttype TEXT COLLATE NOCASE,
  gstprodcategory TEXT COLLATE NOCASE,
  unit TEXT COLLATE NOCASE,
  saleableno INTEGER,
  groupname TEXT COLLATE NOCASE,
  noofcase INTEGER,
  pno TEXT COLLATE NOCASE,
  pack1 INTEGER,
  pack2 INTEGER,
  company TEXT COLLATE NOCASE,
  cspoint TEXT COLLATE NOCASE,
  purchasetax TEXT COLLATE NOCASE,
  weight TEXT COLLATE NOCASE,
  saleable BOOLEAN
);
CREATE TABLE productserve (
  itemno TEXT COLLATE NOCASE,
  gstprodcategory TEXT COLLATE NOCASE
);
CREATE TABLE purchase (
  sno TEXT COLLATE NOCASE,
  sdate DATETIME,
  autoinc INTEGER,
  pcode INTEGER,
  gross DOUBLE,
  remarks TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  invdate DATETIME,
  invamt DOUBLE,
  total DOUBLE,
  exciseamt DOUBLE,
  kotamt DOUBLE,
  proddis DOUBLE,
  cashdiscountamount DOUBLE,
  cashdiscount DOUBLE,
  prodtax DOUBLE,
  otheradj DOUBLE,
  paid DOUBLE,
  frieght DOUBLE,
  roundedoff DOUBLE,
  [type] TEXT COLLATE NOCASE,
  duedate DATETIME,
  invoicetype INTEGER,
  challanno TEXT COLLATE NOCASE,
  challandate DATETIME,
  transport TEXT COLLATE NOCASE,
  lrno TEXT COLLATE NOCASE,
  lrdate DATETIME,
  noofcases DOUBLE,
  rdpermitno TEXT COLLATE NOCASE,
  orderno TEXT COLLATE NOCASE,
  vehicleno TEXT COLLATE NOCASE,
  transmodeno TEXT COLLATE NOCASE,
  partydistanceinkm DOUBLE,
  rmdate DATETIME,
  rmtime TEXT COLLATE NOCASE,
  orderdate DATETIME,
  intactcase DOUBLE,
  nonintactcase DOUBLE,
  privatemark TEXT COLLATE NOCASE,
  bank TEXT COLLATE NOCASE,
  sorderby TEXT COLLATE NOCASE,
  itc INTEGER
);
CREATE TABLE purchasedetail (
  taxper TEXT COLLATE NOCASE,
  productpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  qtybilled DOUBLE,
  qtyfree DOUBLE,
  qtyrepl DOUBLE,
  tax DOUBLE,
  total DOUBLE,
  discountamount DOUBLE,
  purchaserate DOUBLE,
  sno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  excisecstamt DOUBLE,
  kotamount DOUBLE,
  autoinc INTEGER,
  mrp DOUBLE,
  excise DOUBLE,
  actualrate DOUBLE,
  scheme TEXT COLLATE NOCASE,
  discountper DOUBLE,
  salerate DOUBLE,
  netamount DOUBLE,
  cstsuffered DOUBLE,
  orgmrp DOUBLE,
  discount1amt DOUBLE,
  discount2amt DOUBLE,
  discount3amt DOUBLE,
  discount4amt DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE purchasetype (
  purchasetype TEXT COLLATE NOCASE,
  sno TEXT COLLATE NOCASE
);
CREATE TABLE purreturndetail (
  quantity DOUBLE,
  creditno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  status TEXT COLLATE NOCASE,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  taxtype TEXT COLLATE NOCASE,
  quantityfree DOUBLE,
  amount DOUBLE,
  godownname TEXT COLLATE NOCASE,
  discount DOUBLE,
  rate1 DOUBLE,
  rate2 DOUBLE
);
CREATE TABLE purrevchargedetail (
  total DOUBLE,
  discountamount DOUBLE,
  taxplan TEXT COLLATE NOCASE,
  freequantity DOUBLE,
  purchaserate DOUBLE,
  discountper DOUBLE,
  mrp DOUBLE,
  sno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  invtype TEXT COLLATE NOCASE,
  quantity DOUBLE
);
CREATE TABLE quotation (
  pcode INTEGER,
  invno TEXT COLLATE NOCASE,
  orderno TEXT COLLATE NOCASE,
  invdate DATETIME,
  gross DOUBLE,
  salespersonno INTEGER,
  invoicetype INTEGER,
  cashdiscount DOUBLE,
  prodwisetax INTEGER,
  frieght DOUBLE,
  roundedoff DOUBLE,
  total DOUBLE,
  seriesname TEXT COLLATE NOCASE
);
CREATE TABLE quotationdetail (
  autoinc INTEGER,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE,
  quantity DOUBLE,
  freequantity DOUBLE,
  rate DOUBLE,
  mrp DOUBLE,
  discount DOUBLE,
  invno TEXT COLLATE NOCASE,
  batchtoprint TEXT COLLATE NOCASE,
  amount DOUBLE,
  repqty DOUBLE,
  netamount DOUBLE
);
CREATE TABLE release (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME
);
CREATE TABLE releasedetail (
  quantity DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  freequantity DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE replacein (
  creditno TEXT COLLATE NOCASE,
  creditdate DATETIME
);
CREATE TABLE replaceindetail (
  quantity DOUBLE,
  rate1 DOUBLE,
  creditno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  status TEXT COLLATE NOCASE,
  amount DOUBLE,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  taxtype TEXT COLLATE NOCASE,
  quantityfree DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE replaceout (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME
);
CREATE TABLE replaceoutdetail (
  quantity DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  taxper TEXT COLLATE NOCASE,
  freequantity DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE sale (
  invno TEXT COLLATE NOCASE,
  address1 TEXT COLLATE NOCASE,
  address2 TEXT COLLATE NOCASE,
  invdate DATETIME,
  lrdate DATETIME,
  duedate DATETIME,
  gross DOUBLE,
  paid DOUBLE,
  remarks TEXT COLLATE NOCASE,
  seriesname TEXT COLLATE NOCASE,
  pcode INTEGER,
  csno TEXT COLLATE NOCASE,
  invtype TEXT COLLATE NOCASE,
  total DOUBLE,
  prodwisediscount DOUBLE,
  prodwisetax INTEGER,
  frieght DOUBLE,
  roundedoff DOUBLE,
  cashdiscount DOUBLE,
  lrno TEXT COLLATE NOCASE,
  amount DOUBLE,
  [type] TEXT COLLATE NOCASE,
  otheradj DOUBLE,
  autoinc INTEGER,
  camount DOUBLE,
  cproddiscount DOUBLE,
  croundedoff DOUBLE,
  cgross DOUBLE,
  invoicetype INTEGER,
  cancel TEXT COLLATE NOCASE,
  orderdate DATETIME,
  transport TEXT COLLATE NOCASE,
  nofcases TEXT COLLATE NOCASE,
  challanno TEXT COLLATE NOCASE,
  challandate DATETIME,
  saletax TEXT COLLATE NOCASE,
  saletaxper DOUBLE,
  tot DOUBLE,
  totper DOUBLE,
  cashdiscountper DOUBLE,
  noitem TEXT COLLATE NOCASE,
  taxes TEXT COLLATE NOCASE,
  extratot DOUBLE,
  extratotper DOUBLE,
  msrno TEXT COLLATE NOCASE,
  taxno TEXT COLLATE NOCASE,
  totaltax DOUBLE,
  bank TEXT COLLATE NOCASE,
  rdpermit TEXT COLLATE NOCASE,
  adjustment DOUBLE,
  orderno TEXT COLLATE NOCASE,
  postinginaccount BOOLEAN,
  postinginreport BOOLEAN,
  padjustment DOUBLE,
  privatemark TEXT COLLATE NOCASE,
  numberd TEXT COLLATE NOCASE,
  cashdiscounton DOUBLE,
  cnoofitem DOUBLE,
  couriername TEXT COLLATE NOCASE,
  cprodtax DOUBLE,
  lrdispatch TEXT COLLATE NOCASE,
  consgno TEXT COLLATE NOCASE,
  consgdate DATETIME,
  salespersonno INTEGER
);
CREATE TABLE saledetail (
  pno1 INTEGER,
  invno TEXT COLLATE NOCASE,
  amount DOUBLE,
  discount DOUBLE,
  taxper TEXT COLLATE NOCASE,
  productpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  quantity DOUBLE,
  freequantity DOUBLE,
  repqty DOUBLE,
  tax DOUBLE,
  discountrs DOUBLE,
  disfornet DOUBLE,
  rate DOUBLE,
  recpos INTEGER,
  mrp DOUBLE,
  orgrate DOUBLE,
  godownname TEXT COLLATE NOCASE,
  discountper DOUBLE,
  orgmrp DOUBLE,
  netamount DOUBLE,
  discount1amt DOUBLE,
  discount2amt DOUBLE,
  discount3amt DOUBLE,
  discount4amt DOUBLE,
  discount1 DOUBLE,
  discount2 DOUBLE,
  discount3 DOUBLE,
  discount4 DOUBLE,
  discount5 DOUBLE
);
CREATE TABLE salesreturndetail (
  quantity DOUBLE,
  rate1 DOUBLE,
  creditno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  status TEXT COLLATE NOCASE,
  amount DOUBLE,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  taxtype TEXT COLLATE NOCASE,
  quantityfree DOUBLE,
  discount DOUBLE,
  discountper DOUBLE,
  rate2 DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE saletype (
  saletype TEXT COLLATE NOCASE,
  sno INTEGER
);
CREATE TABLE sample (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME,
  postinginreport BOOLEAN,
  pcode INTEGER
);
CREATE TABLE sampledetail (
  quantity DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  recpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE,
  freequantity DOUBLE,
  mrp DOUBLE,
  discount DOUBLE,
  repqty DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE shortage (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME
);
CREATE TABLE shortagedetail (
  quantity DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  freequantity DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE statemaster (
  statename TEXT COLLATE NOCASE,
  statecode TEXT COLLATE NOCASE
);
CREATE TABLE stocktransfer (
  quantity DOUBLE,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  sdate DATETIME,
  fromgno INTEGER,
  togno INTEGER
);
CREATE TABLE surplus (
  invno TEXT COLLATE NOCASE,
  invdate DATETIME
);
CREATE TABLE surplusdetail (
  quantity DOUBLE,
  rate DOUBLE,
  invno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  freequantity DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE taxplan (
  taxname TEXT COLLATE NOCASE,
  afterbefore INTEGER,
  [percent] DOUBLE,
  account INTEGER,
  orderby TEXT COLLATE NOCASE,
  taxonrate INTEGER,
  taxonfree INTEGER,
  lessperonamt INTEGER,
  calculateon INTEGER,
  reimbursable INTEGER,
  taxsur INTEGER,
  taxplanaccount INTEGER,
  applicablefor INTEGER,
  schemewisetaxplan DOUBLE,
  taxinqty DOUBLE
);
CREATE TABLE taxplanstructure (
  structurename TEXT COLLATE NOCASE,
  gsttype INTEGER,
  accountno INTEGER
);
CREATE TABLE temp (
  ddouble DOUBLE,
  dstring TEXT COLLATE NOCASE,
  dlong INTEGER,
  dlong1 INTEGER,
  dstring1 TEXT COLLATE NOCASE
);
CREATE TABLE temp1 (
  dstring TEXT COLLATE NOCASE,
  dstring3 TEXT COLLATE NOCASE,
  dstring1 TEXT COLLATE NOCASE,
  dstring2 TEXT COLLATE NOCASE,
  dstring4 TEXT COLLATE NOCASE,
  dstring5 TEXT COLLATE NOCASE,
  dstring6 TEXT COLLATE NOCASE,
  dinteger INTEGER,
  dlong INTEGER,
  dlong1 INTEGER,
  ddouble DOUBLE,
  ddouble1 DOUBLE,
  ddate1 DATETIME,
  ddate2 DATETIME,
  pdouble1 DOUBLE,
  pdouble2 DOUBLE,
  pdouble3 DOUBLE,
  pdouble4 DOUBLE,
  pdouble5 DOUBLE,
  pdouble6 DOUBLE,
  pdouble7 DOUBLE,
  pdouble8 DOUBLE,
  pdouble9 DOUBLE,
  pdouble10 DOUBLE
);
CREATE TABLE temp3 (
  string1 TEXT COLLATE NOCASE,
  string2 TEXT COLLATE NOCASE,
  string3 TEXT COLLATE NOCASE,
  string4 TEXT COLLATE NOCASE,
  string5 TEXT COLLATE NOCASE,
  double1 DOUBLE,
  double2 DOUBLE,
  double3 DOUBLE,
  double4 DOUBLE,
  double5 DOUBLE,
  adjbilldate DATETIME,
  adjbillno TEXT COLLATE NOCASE,
  adjbillgross DOUBLE,
  adjamt DOUBLE,
  adjbalance TEXT COLLATE NOCASE,
  curbal TEXT COLLATE NOCASE,
  pcode INTEGER,
  pname TEXT COLLATE NOCASE,
  rate DOUBLE,
  qty DOUBLE,
  amount DOUBLE,
  caseqty DOUBLE,
  accname TEXT COLLATE NOCASE,
  invno TEXT COLLATE NOCASE,
  acconamt DOUBLE,
  acctax DOUBLE,
  totalontaxamt DOUBLE,
  totaltaxamt DOUBLE
);
CREATE TABLE temp333 (
  pno TEXT COLLATE NOCASE,
  barcodepno TEXT COLLATE NOCASE,
  dstring TEXT COLLATE NOCASE,
  dstring1 TEXT COLLATE NOCASE,
  mfg TEXT COLLATE NOCASE,
  packing TEXT COLLATE NOCASE
);
CREATE TABLE temp4 (
  string1 TEXT COLLATE NOCASE,
  string2 TEXT COLLATE NOCASE,
  string3 TEXT COLLATE NOCASE,
  double1 DOUBLE,
  double2 DOUBLE,
  double3 DOUBLE,
  double4 DOUBLE
);
CREATE TABLE tinreturndetail (
  quantity DOUBLE,
  creditno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  status TEXT COLLATE NOCASE,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  taxtype TEXT COLLATE NOCASE,
  quantityfree DOUBLE,
  amount DOUBLE,
  godownname TEXT COLLATE NOCASE,
  discount DOUBLE,
  rate1 DOUBLE,
  rate2 DOUBLE
);
CREATE TABLE toutreturndetail (
  quantity DOUBLE,
  rate1 DOUBLE,
  creditno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  status TEXT COLLATE NOCASE,
  amount DOUBLE,
  batchno TEXT COLLATE NOCASE,
  mrp DOUBLE,
  taxtype TEXT COLLATE NOCASE,
  quantityfree DOUBLE,
  discount DOUBLE,
  discountper DOUBLE,
  rate2 DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE transferin (
  sno TEXT COLLATE NOCASE,
  sdate DATETIME,
  autoinc INTEGER,
  pcode INTEGER,
  gross DOUBLE,
  remarks TEXT COLLATE NOCASE,
  postinginaccount BOOLEAN,
  invno TEXT COLLATE NOCASE,
  invdate DATETIME,
  invamt DOUBLE,
  total DOUBLE,
  kotamt DOUBLE,
  proddis DOUBLE,
  cashdiscountamount DOUBLE,
  cashdiscount DOUBLE,
  prodtax DOUBLE,
  postinginreport BOOLEAN,
  exciseamt DOUBLE,
  otheradj DOUBLE,
  paid DOUBLE,
  frieght DOUBLE,
  roundedoff DOUBLE,
  [type] TEXT COLLATE NOCASE,
  invoicetype INTEGER
);
CREATE TABLE transferindetail (
  taxper TEXT COLLATE NOCASE,
  productpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  qtybilled DOUBLE,
  qtyfree DOUBLE,
  qtyrepl DOUBLE,
  tax DOUBLE,
  total DOUBLE,
  discountamount DOUBLE,
  purchaserate DOUBLE,
  sno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  excisecstamt DOUBLE,
  kotamount DOUBLE,
  autoinc INTEGER,
  mrp DOUBLE,
  excise DOUBLE,
  actualrate DOUBLE,
  discountper DOUBLE,
  netamount DOUBLE,
  cstsuffered DOUBLE,
  orgmrp DOUBLE,
  discount1amt DOUBLE,
  discount2amt DOUBLE,
  discount3amt DOUBLE,
  discount4amt DOUBLE,
  godownname TEXT COLLATE NOCASE
);
CREATE TABLE transferout (
  invno TEXT COLLATE NOCASE,
  address1 TEXT COLLATE NOCASE,
  address2 TEXT COLLATE NOCASE,
  invdate DATETIME,
  lrdate DATETIME,
  duedate DATETIME,
  gross DOUBLE,
  paid DOUBLE,
  remarks TEXT COLLATE NOCASE,
  seriesname TEXT COLLATE NOCASE,
  pcode INTEGER,
  csno TEXT COLLATE NOCASE,
  invtype TEXT COLLATE NOCASE,
  postinginaccount BOOLEAN,
  total DOUBLE,
  prodwisediscount DOUBLE,
  prodwisetax INTEGER,
  postinginreport BOOLEAN,
  frieght DOUBLE,
  roundedoff DOUBLE,
  cashdiscount DOUBLE,
  amount DOUBLE,
  [type] TEXT COLLATE NOCASE,
  otheradj DOUBLE,
  camount DOUBLE,
  cproddiscount DOUBLE,
  cgross DOUBLE,
  invoicetype INTEGER,
  lrno TEXT COLLATE NOCASE,
  orderdate DATETIME,
  transport TEXT COLLATE NOCASE,
  nofcases TEXT COLLATE NOCASE,
  challanno TEXT COLLATE NOCASE,
  challandate DATETIME,
  saletax TEXT COLLATE NOCASE,
  saletaxper DOUBLE,
  tot DOUBLE,
  totper DOUBLE,
  cashdiscountper DOUBLE,
  noitem TEXT COLLATE NOCASE,
  taxes TEXT COLLATE NOCASE,
  extratot DOUBLE,
  extratotper DOUBLE,
  msrno TEXT COLLATE NOCASE,
  taxno TEXT COLLATE NOCASE,
  totaltax DOUBLE,
  bank TEXT COLLATE NOCASE,
  rdpermit TEXT COLLATE NOCASE,
  adjustment DOUBLE,
  orderno TEXT COLLATE NOCASE,
  padjustment DOUBLE,
  privatemark TEXT COLLATE NOCASE,
  numberd TEXT COLLATE NOCASE,
  cashdiscounton DOUBLE,
  cnoofitem DOUBLE,
  couriername TEXT COLLATE NOCASE,
  cprodtax DOUBLE,
  lrdispatch TEXT COLLATE NOCASE,
  autoinc INTEGER,
  consgno TEXT COLLATE NOCASE,
  consgdate DATETIME,
  salespersonno INTEGER
);
CREATE TABLE transferoutdetail (
  pno1 INTEGER,
  invno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE,
  productpos INTEGER,
  batchno TEXT COLLATE NOCASE,
  quantity DOUBLE,
  freequantity DOUBLE,
  repqty DOUBLE,
  tax DOUBLE,
  discountrs DOUBLE,
  disfornet DOUBLE,
  amount DOUBLE,
  discount DOUBLE,
  rate DOUBLE,
  mrp DOUBLE,
  orgrate DOUBLE,
  recpos INTEGER,
  discountper DOUBLE,
  orgmrp DOUBLE,
  netamount DOUBLE,
  discount1amt DOUBLE,
  discount2amt DOUBLE,
  discount3amt DOUBLE,
  discount4amt DOUBLE,
  godownname TEXT COLLATE NOCASE,
  discount1 DOUBLE,
  discount2 DOUBLE,
  discount3 DOUBLE,
  discount4 DOUBLE,
  discount5 DOUBLE
);
CREATE TABLE unit (
  unitname TEXT COLLATE NOCASE,
  unitno INTEGER
);
CREATE TABLE userlog (
  username TEXT COLLATE NOCASE,
  udate DATETIME,
  utime DATETIME,
  rtype TEXT COLLATE NOCASE,
  recno TEXT COLLATE NOCASE,
  cname TEXT COLLATE NOCASE,
  valuetext TEXT COLLATE NOCASE
);
CREATE TABLE vchtype (
  vchname TEXT COLLATE NOCASE,
  [type] INTEGER,
  entype TEXT COLLATE NOCASE
);
CREATE TABLE voucher (
  mno TEXT COLLATE NOCASE,
  mdate DATETIME,
  mop TEXT COLLATE NOCASE,
  mopno TEXT COLLATE NOCASE,
  narration TEXT COLLATE NOCASE,
  csno TEXT COLLATE NOCASE,
  mopdate DATETIME,
  moppay TEXT COLLATE NOCASE,
  mopbank TEXT COLLATE NOCASE,
  cleardate DATETIME,
  [type] INTEGER,
  voucherstate INTEGER
);
CREATE TABLE voucherdetail (
  cramount DOUBLE,
  mno TEXT COLLATE NOCASE,
  pcode INTEGER,
  acctype TEXT COLLATE NOCASE,
  mdate DATETIME,
  dramount DOUBLE,
  paid DOUBLE,
  padjustment DOUBLE,
  [type] TEXT COLLATE NOCASE,
  autoinc INTEGER
);
CREATE TABLE voucherrevchargedetail (
  total DOUBLE,
  discountamount DOUBLE,
  taxplan TEXT COLLATE NOCASE,
  freequantity DOUBLE,
  purchaserate DOUBLE,
  discountper DOUBLE,
  mrp DOUBLE,
  sno TEXT COLLATE NOCASE,
  pno1 INTEGER,
  invtype TEXT COLLATE NOCASE,
  quantity DOUBLE
);
CREATE TABLE wholesale (
  total DOUBLE,
  frieght DOUBLE,
  roundedoff DOUBLE,
  cashdiscount DOUBLE,
  prodwisediscount DOUBLE,
  gross DOUBLE,
  invno TEXT COLLATE NOCASE,
  invdate DATETIME,
  remarks TEXT COLLATE NOCASE,
  pcode INTEGER
);
CREATE TABLE wholesaledetail (
  amount DOUBLE,
  discount DOUBLE,
  invno TEXT COLLATE NOCASE,
  taxper TEXT COLLATE NOCASE
);

-- Saved queries of the Access database that the code reads like tables, as views.

-- stock: one row per product batch with its rates. The code joins it on (pno1, batchno) next to
-- the document lines and reads purchaserate, mrp and salerate (last(stock.purchaserate)), and
-- the rate a report is valued at (RG_GetStockDayWise: traderate, instrate, netrate too), so it
-- must give one row per batch. Batches come from the opening stock, purchases and incoming
-- transfers; no document holds a trade, institution or net rate, so those are NULL.
CREATE VIEW stock AS
SELECT pno1, batchno, max(mrp) AS mrp, max(purchaserate) AS purchaserate, max(salerate) AS salerate,
  NULL AS traderate, NULL AS instrate, NULL AS netrate
FROM (SELECT pno1, batchno, mrp, purchaserate, NULL AS salerate FROM prodstockopening
      UNION ALL SELECT pno1, batchno, mrp, purchaserate, salerate FROM purchasedetail
      UNION ALL SELECT pno1, batchno, mrp, purchaserate, NULL FROM transferindetail)
GROUP BY pno1, batchno;

-- sale_taxac, tout_taxac, credit_taxac (sales side) and pur_taxac, tin_taxac, debit_taxac
-- (purchase side): the tax of each document line split by tax account. The code joins them to
-- the detail lines on (invno, pno1, batchno, prodpos = productpos) and sums one column per tax
-- account (party of accounttype 20) named <pcode>_<pname with "." as "@" and no spaces>, for
-- example [21_OutputCGST]. In Access these were crosstab queries whose columns follow the tax
-- accounts; SQLite has no crosstab, so the views below hold the line keys only, and the
-- database stand-in (stubs/JetSql.vb) makes them anew from the tax accounts whenever a query
-- names one: per tax account SUM(CASE WHEN taxplan.account = <pcode> THEN net * taxplan.percent
-- / 100 END) over the lines of taxac_line joined to the taxplan rows whose taxname is the line's
-- tax plan and whose applicablefor is its side (1 sales, 2 purchase).
CREATE VIEW taxac_line AS
  SELECT 'sale' AS src, invno, pno1, batchno, productpos AS prodpos, taxper AS plan, amount - discount AS net, 1 AS side FROM saledetail
  UNION ALL SELECT 'tout', invno, pno1, batchno, productpos, taxper, amount - discount, 1 FROM transferoutdetail
  UNION ALL SELECT 'credit', creditno, pno1, batchno, productpos, taxtype, amount - discount, 1 FROM creditdetail
  UNION ALL SELECT 'pur', sno, pno1, batchno, productpos, taxper, total - discountamount, 2 FROM purchasedetail
  UNION ALL SELECT 'tin', sno, pno1, batchno, productpos, taxper, total - discountamount, 2 FROM transferindetail
  UNION ALL SELECT 'debit', creditno, pno1, batchno, productpos, taxtype, amount - discount, 2 FROM debitdetail;
CREATE VIEW sale_taxac AS SELECT invno, pno1, batchno, productpos AS prodpos FROM saledetail GROUP BY invno, pno1, batchno, productpos;
CREATE VIEW tout_taxac AS SELECT invno, pno1, batchno, productpos AS prodpos FROM transferoutdetail GROUP BY invno, pno1, batchno, productpos;
CREATE VIEW credit_taxac AS SELECT creditno AS invno, pno1, batchno, productpos AS prodpos FROM creditdetail GROUP BY creditno, pno1, batchno, productpos;
CREATE VIEW pur_taxac AS SELECT sno AS invno, pno1, batchno, productpos AS prodpos FROM purchasedetail GROUP BY sno, pno1, batchno, productpos;
CREATE VIEW tin_taxac AS SELECT sno AS invno, pno1, batchno, productpos AS prodpos FROM transferindetail GROUP BY sno, pno1, batchno, productpos;
CREATE VIEW debit_taxac AS SELECT creditno AS invno, pno1, batchno, productpos AS prodpos FROM debitdetail GROUP BY creditno, pno1, batchno, productpos;
