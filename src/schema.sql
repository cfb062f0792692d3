-- NorneNor database schema (SQLite stand-in for the program's Access tables), including USERLOG of the user-log file.
CREATE TABLE adjustvalue (
  amount REAL,
  fromno TEXT,
  orderby TEXT,
  tono TEXT,
  totype TEXT,
  type INTEGER
);
CREATE TABLE area (
  areaname TEXT,
  areano INTEGER,
  STATENO INTEGER
);
CREATE TABLE batchtabledetail1 (
  pno TEXT,
  quantity REAL,
  sno TEXT
);
CREATE TABLE batchtabledetail2 (
  pno TEXT,
  quantity REAL,
  sno TEXT
);
CREATE TABLE BillAdjustment (
  BillAdjustments TEXT,
  ChqAmt REAL,
  Collectedby TEXT,
  Discount REAL,
  Gross REAL,
  Mop TEXT,
  Pcode INTEGER,
  Salespersonno INTEGER,
  Sdate DATETIME,
  Sno TEXT,
  TMOP TEXT,
  Total REAL,
  Type TEXT
);
CREATE TABLE billseries (
  billtype TEXT,
  SerialNo TEXT,
  seriesname TEXT
);
CREATE TABLE breakage (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  PrintCopy INTEGER
);
CREATE TABLE breakagedetail (
  batchno TEXT,
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  pno1 INTEGER,
  quantity REAL,
  rate REAL
);
CREATE TABLE Challan (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  PrintCopy INTEGER,
  remarks TEXT,
  Sdate DATETIME,
  Sno TEXT,
  type TEXT
);
CREATE TABLE challandetail (
  convqty REAL,
  Godownname TEXT,
  pno1 INTEGER,
  purchaserate REAL,
  qtybilled REAL,
  qtyfree REAL,
  sno TEXT
);
CREATE TABLE Comp (
  compname TEXT,
  Compno TEXT
);
CREATE TABLE company (
  prefix TEXT,
  sectorid INTEGER,
  yearfrom DATETIME,
  yearto DATETIME
);
CREATE TABLE companyorder (
  date DATETIME,
  footer TEXT,
  fromdate DATETIME,
  gross REAL,
  header TEXT,
  narration TEXT,
  pcode INTEGER,
  PrintCopy INTEGER,
  salespersonno INTEGER,
  sno TEXT,
  todate DATETIME,
  total REAL
);
CREATE TABLE CompanyOrderbilldetails (
  Invno TEXT,
  Sno TEXT,
  Type TEXT
);
CREATE TABLE companyorderdetail (
  amount REAL,
  batchno TEXT,
  free REAL,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  sno TEXT
);
CREATE TABLE credit (
  amount REAL,
  cashdiscountamt REAL,
  creditdate DATETIME,
  creditno TEXT,
  freight REAL,
  gross REAL,
  lessdiscount REAL,
  paid REAL,
  pcode INTEGER,
  postinginaccount BOOLEAN,
  PrintCopy INTEGER,
  remarks TEXT,
  roundedoff REAL
);
CREATE TABLE creditdetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  discount REAL,
  discountper REAL,
  Godownname TEXT,
  mrp REAL,
  orgmrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  scheme TEXT,
  status TEXT,
  taxamount REAL,
  taxtype REAL
);
CREATE TABLE db_backup_set (
  dbbackupname TEXT,
  PAYROLLNAME TEXT
);
CREATE TABLE debit (
  amount REAL,
  creditdate DATETIME,
  creditno TEXT,
  gross REAL,
  lessdiscount REAL,
  otheradj REAL,
  pcode INTEGER,
  postinginaccount BOOLEAN,
  PrintCopy INTEGER,
  remarks TEXT,
  roundedoff REAL
);
CREATE TABLE debitdetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  discount REAL,
  discountper REAL,
  Godownname TEXT,
  mrp REAL,
  orgmrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  scheme TEXT,
  status TEXT,
  taxamount REAL,
  taxtype REAL
);
CREATE TABLE district (
  areano INTEGER,
  districtname TEXT,
  districtno INTEGER
);
CREATE TABLE emi (
  calculationon TEXT,
  emiduedateday TEXT,
  emino TEXT,
  INVNO TEXT,
  invtype TEXT,
  LOANAMOUNT REAL,
  mobileno TEXT,
  noifemi TEXT,
  createdate DATETIME,
  rateofinterest REAL,
  partyname TEXT,
  pcode INTEGER
);
CREATE TABLE emidetail (
  EMIAMOUNT REAL,
  emimonth DATETIME,
  emino TEXT,
  jrlno TEXT,
  MONTHNO TEXT,
  PAID REAL
);
CREATE TABLE footerdetail (
  cramount REAL,
  dramount REAL,
  mdate DATETIME,
  mno TEXT,
  pcode INTEGER
);
CREATE TABLE GODOWN (
  GODOWNNAME TEXT,
  GODOWNNO INTEGER
);
CREATE TABLE [group] (
  gno INTEGER,
  groupname TEXT,
  groupno INTEGER
);
CREATE TABLE groupaccount (
  groupaccno INTEGER,
  groupname TEXT
);
CREATE TABLE hold (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  PrintCopy INTEGER
);
CREATE TABLE Holddetail (
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  pno1 INTEGER,
  quantity REAL,
  rate REAL
);
CREATE TABLE JobStatusMaster (
  JobStatusTypeNo INTEGER,
  Name TEXT,
  SerialNo TEXT
);
CREATE TABLE Journal (
  cleardate DATETIME,
  mdate DATETIME,
  Mno TEXT,
  Mop TEXT,
  mopbank TEXT,
  Mopdate DATETIME,
  Mopno TEXT,
  narration TEXT,
  PrintCopy INTEGER,
  Type TEXT
);
CREATE TABLE Journaldetail (
  acctype TEXT,
  Cramount REAL,
  Dramount REAL,
  mdate DATETIME,
  mno TEXT,
  paid REAL,
  pcode INTEGER
);
CREATE TABLE Meeting (
  Continue BOOLEAN,
  mdate DATETIME,
  narration TEXT,
  pcode INTEGER
);
CREATE TABLE MJournal (
  cleardate DATETIME,
  Mdate DATETIME,
  Mno TEXT,
  Mop TEXT,
  mopbank TEXT,
  Mopdate DATETIME,
  Mopno TEXT,
  Narration TEXT,
  PrintCopy INTEGER,
  type TEXT
);
CREATE TABLE MJournaldetail (
  acctype TEXT,
  Cramount REAL,
  Dramount REAL,
  Mdate DATETIME,
  Mno TEXT,
  paid REAL,
  Pcode INTEGER
);
CREATE TABLE MLEDGER (
  PCODE INTEGER,
  SNO TEXT
);
CREATE TABLE Money (
  cleardate DATETIME,
  Mdate DATETIME,
  Mno TEXT,
  mop TEXT,
  mopbank TEXT,
  Mopdate DATETIME,
  Mopno TEXT,
  narration TEXT,
  PrintCopy INTEGER,
  Type TEXT
);
CREATE TABLE Moneydetail (
  acctype TEXT,
  Cramount REAL,
  Dramount REAL,
  mdate DATETIME,
  Mno TEXT,
  paid REAL,
  pcode INTEGER
);
CREATE TABLE msr (
  msrname TEXT,
  msrno TEXT
);
CREATE TABLE openingbalance (
  cramount REAL,
  date DATETIME,
  dramount REAL,
  duedate DATETIME,
  narration TEXT,
  no1 TEXT,
  paid REAL,
  pcode INTEGER,
  type TEXT
);
CREATE TABLE OrderIn (
  date DATETIME,
  footer TEXT,
  gross REAL,
  header TEXT,
  narration TEXT,
  noofitem TEXT,
  otheradj REAL,
  pcode INTEGER,
  PrintCopy INTEGER,
  salespersonno INTEGER,
  sno TEXT,
  total REAL
);
CREATE TABLE OrderIndetail (
  free REAL,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  sno TEXT
);
CREATE TABLE PACK (
  address1 TEXT,
  address2 TEXT,
  convert BOOLEAN,
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  PrintCopy INTEGER,
  remarks TEXT,
  type TEXT
);
CREATE TABLE packdetail (
  convqty REAL,
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL
);
CREATE TABLE packreturndetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  Godownname TEXT,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  status TEXT
);
CREATE TABLE parameter (
  batchprintname TEXT,
  billseriessize TEXT,
  CENTRALTAXNAME TEXT,
  decimalupto INTEGER,
  LOCALTAXNAME TEXT,
  outstandingage1 REAL,
  outstandingage2 REAL,
  outstandingage3 REAL,
  PurchaseReportWord TEXT,
  SaleReportWord TEXT,
  tinreportword TEXT,
  ToutReportWord TEXT
);
CREATE TABLE party (
  Aadhaarno TEXT,
  accounttype INTEGER,
  address1 TEXT,
  address2 TEXT,
  address3 TEXT,
  billingon TEXT,
  bname TEXT,
  bstno TEXT,
  cdate DATETIME,
  city TEXT,
  contactperson TEXT,
  creditdays REAL,
  creditlimit REAL,
  cropening REAL,
  cstno TEXT,
  dlno TEXT,
  dropening REAL,
  email TEXT,
  faxno TEXT,
  interestrate REAL,
  msrno TEXT,
  pancardno TEXT,
  partydistrict INTEGER,
  partytype INTEGER,
  pcode INTEGER,
  phone1 TEXT,
  phone2 TEXT,
  phone3 TEXT,
  pincode TEXT,
  pname TEXT,
  prefby TEXT,
  state TEXT,
  STATECODE TEXT,
  status TEXT,
  transport TEXT,
  yearfrom DATETIME
);
CREATE TABLE PartyDetail (
  billseries TEXT,
  dob DATETIME,
  impdate DATETIME,
  PartyOrgId TEXT,
  PartyRankId TEXT,
  PartyServRetId TEXT,
  pcode INTEGER,
  saletype INTEGER
);
CREATE TABLE partydetailrate (
  pcode INTEGER,
  product TEXT,
  rate REAL
);
CREATE TABLE ProdCompdetail (
  Compno TEXT,
  Pno TEXT
);
CREATE TABLE prodstockopening (
  godownname TEXT,
  pno1 INTEGER,
  purchaserate REAL,
  quantity REAL,
  quantityfree REAL
);
CREATE TABLE product (
  company INTEGER,
  DEEMEDEXPORT TEXT,
  DPack REAL,
  Edate DATETIME,
  groupname TEXT,
  gstProdCategory TEXT,
  ImgProductPath TEXT,
  instrate REAL,
  ITC TEXT,
  mfg TEXT,
  mrp REAL,
  msrrate REAL,
  noofcase REAL,
  pack1 REAL,
  pack2 REAL,
  Packing REAL,
  pname TEXT,
  pno TEXT,
  pno1 INTEGER,
  Potancil REAL,
  PrdBlock BOOLEAN,
  PRODPACK REAL,
  producttype TEXT,
  purchaserate REAL,
  PURTAXRETAIL REAL,
  rack TEXT,
  saleable BOOLEAN,
  saleableno TEXT,
  salerate REAL,
  SaleTaxRetail REAL,
  traderate REAL,
  unit TEXT,
  Weight REAL
);
CREATE TABLE productserve (
  ITC TEXT,
  ITEMNAME TEXT,
  ITEMNO TEXT,
  PRODPACK REAL,
  rate REAL,
  TAXPLAN REAL
);
CREATE TABLE pur (
  discount REAL,
  QUANTITY REAL,
  RATE1 REAL,
  sno TEXT,
  taxper REAL
);
CREATE TABLE purchase (
  cashdiscountamount REAL,
  duedate DATETIME,
  exciseamt REAL,
  frieght REAL,
  gross REAL,
  invamt REAL,
  invdate DATETIME,
  invno TEXT,
  InvoiceType INTEGER,
  kotamt REAL,
  noitem TEXT,
  otheradj REAL,
  paid REAL,
  pcode INTEGER,
  PrintCopy INTEGER,
  proddis REAL,
  PurType TEXT,
  remarks TEXT,
  roundedoff REAL,
  sdate DATETIME,
  sno TEXT,
  total REAL,
  type TEXT
);
CREATE TABLE purchasedetail (
  actualrate REAL,
  batchno TEXT,
  batchtoprint TEXT,
  CstSuffered REAL,
  discountamount REAL,
  discountper REAL,
  excise REAL,
  excisecstamt REAL,
  Godownname TEXT,
  Mrp REAL,
  orgmrp REAL,
  pno1 INTEGER,
  purchaserate REAL,
  qtybilled REAL,
  qtyfree REAL,
  qtyrepl REAL,
  Salerate REAL,
  sno TEXT,
  Tax REAL,
  taxper REAL,
  total REAL,
  Traderate REAL
);
CREATE TABLE PurchaseType (
  PurchaseType TEXT,
  sno TEXT
);
CREATE TABLE PurReturnDetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  discount REAL,
  discountper REAL,
  Godownname TEXT,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  status TEXT,
  taxamount REAL
);
CREATE TABLE quotation (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  PrintCopy INTEGER
);
CREATE TABLE release (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  PrintCopy INTEGER
);
CREATE TABLE Releasedetail (
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  pno1 INTEGER,
  quantity REAL,
  rate REAL
);
CREATE TABLE replacein (
  amount REAL,
  Creditdate DATETIME,
  creditno TEXT,
  gross REAL,
  lessdiscount REAL,
  pcode INTEGER,
  PrintCopy INTEGER,
  prodtax REAL,
  refno TEXT,
  remarks TEXT,
  roundedoff REAL,
  Rploutno TEXT
);
CREATE TABLE replaceindetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  discount REAL,
  discountper REAL,
  Godownname TEXT,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  scheme TEXT,
  status TEXT,
  taxamount REAL,
  taxtype REAL
);
CREATE TABLE replaceout (
  cashdiscount REAL,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  PrintCopy INTEGER,
  prodwisediscount REAL,
  prodwisetax REAL,
  remarks TEXT,
  roundedoff REAL,
  total REAL
);
CREATE TABLE replaceoutdetail (
  amount REAL,
  batchno TEXT,
  discount REAL,
  discountper REAL,
  FixQty REAL,
  FixRate REAL,
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  scheme TEXT,
  tax REAL,
  taxper REAL
);
CREATE TABLE RsCollectionDetail (
  CAmount REAL,
  Detail TEXT,
  detailrefund TEXT,
  Invno TEXT,
  invtype TEXT
);
CREATE TABLE sale (
  address1 TEXT,
  address2 TEXT,
  autoinc TEXT,
  Cancel TEXT,
  Cashdiscount REAL,
  Challandate DATETIME,
  Challanno TEXT,
  CMRPRpl REAL,
  csno TEXT,
  duedate DATETIME,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  invoicetype INTEGER,
  lrdate DATETIME,
  Lrno TEXT,
  nofcases TEXT,
  Otheradj REAL,
  paid REAL,
  pcode INTEGER,
  printcopy INTEGER,
  Privatemark TEXT,
  prodwisediscount REAL,
  prodwisetax REAL,
  Rdpermit REAL,
  remarks TEXT,
  Roundedoff REAL,
  salespersonno INTEGER,
  seriesname TEXT,
  total REAL,
  Transport TEXT,
  Type TEXT
);
CREATE TABLE saledetail (
  amount REAL,
  batchno TEXT,
  batchtoprint TEXT,
  discount REAL,
  discountper REAL,
  discountrs REAL,
  disfornet REAL,
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  mrp REAL,
  NetAmount REAL,
  Netrate REAL,
  orgmrp REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  recpos TEXT,
  repqty REAL,
  salespersonno INTEGER,
  scheme TEXT,
  Tax REAL,
  taxper REAL
);
CREATE TABLE salesreturndetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  discount REAL,
  discountper REAL,
  expdate DATETIME,
  Godownname TEXT,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  status TEXT,
  taxamount REAL
);
CREATE TABLE Saletype (
  Saletype TEXT,
  Sno INTEGER
);
CREATE TABLE sample (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  pcode INTEGER,
  postinginreport BOOLEAN,
  PrintCopy INTEGER,
  remarks TEXT
);
CREATE TABLE sampledetail (
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL
);
CREATE TABLE shortage (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  noitem TEXT,
  pcode INTEGER,
  PrintCopy INTEGER,
  Remarks TEXT
);
CREATE TABLE Shortagedetail (
  freequantity REAL,
  Godownname TEXT,
  Invno TEXT,
  Pno1 INTEGER,
  quantity REAL,
  rate REAL
);
CREATE TABLE STATE (
  STATEname TEXT,
  STATENO INTEGER
);
CREATE TABLE STATEMASTER (
  STATECODE TEXT,
  statename TEXT
);
CREATE TABLE Stock (
  batchno TEXT,
  entdate DATETIME,
  Instrate REAL,
  Mrp REAL,
  Netrate REAL,
  pno1 INTEGER,
  pno2 TEXT,
  purchaserate REAL,
  quantity REAL,
  SaleRate REAL,
  traderate REAL
);
CREATE TABLE StockTransfer (
  FromGno TEXT,
  Pno1 INTEGER,
  Quantity REAL,
  Sdate DATETIME,
  ToGno TEXT,
  TransferNo TEXT
);
CREATE TABLE surplus (
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  noitem TEXT,
  pcode INTEGER,
  PrintCopy INTEGER,
  Remarks TEXT
);
CREATE TABLE Surplusdetail (
  freequantity REAL,
  Godownname TEXT,
  Invno TEXT,
  Pno1 INTEGER,
  quantity REAL,
  rate REAL
);
CREATE TABLE taxplan (
  account INTEGER,
  afterbefore INTEGER,
  applicablefor INTEGER,
  calculateon TEXT,
  lessperonamt REAL,
  orderby TEXT,
  percent REAL,
  schemewisetaxplan INTEGER,
  TAXINQTY REAL,
  taxname TEXT,
  taxonfree REAL,
  taxonrate REAL,
  taxplanaccount INTEGER,
  taxsur INTEGER
);
CREATE TABLE taxplanstructure (
  accountno TEXT,
  gsttype INTEGER,
  structurename TEXT
);
CREATE TABLE temp (
  dinteger INTEGER,
  dlong INTEGER,
  dstring TEXT
);
CREATE TABLE temp1 (
  ddouble REAL,
  ddouble1 REAL,
  dlong INTEGER,
  dstring TEXT,
  dstring1 TEXT,
  dstring2 TEXT,
  dstring3 TEXT,
  dstring4 TEXT
);
CREATE TABLE TinReturnDetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  discount REAL,
  discountper REAL,
  Godownname TEXT,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  status TEXT,
  taxamount REAL
);
CREATE TABLE ToutReturnDetail (
  amount REAL,
  batchno TEXT,
  creditno TEXT,
  discount REAL,
  discountper REAL,
  expdate DATETIME,
  Godownname TEXT,
  mrp REAL,
  pno1 INTEGER,
  quantity REAL,
  quantityfree REAL,
  rate1 REAL,
  rate2 REAL,
  status TEXT,
  taxamount REAL
);
CREATE TABLE transferin (
  cashdiscount REAL,
  Cashdiscountamount REAL,
  duedate DATETIME,
  exciseamt REAL,
  frieght REAL,
  gross REAL,
  invamt REAL,
  InvDate DATETIME,
  InvNo TEXT,
  InvoiceType INTEGER,
  kotamt REAL,
  paid REAL,
  pcode INTEGER,
  postinginaccount BOOLEAN,
  postinginreport BOOLEAN,
  PrintCopy INTEGER,
  proddis REAL,
  remarks TEXT,
  roundedoff REAL,
  sdate DATETIME,
  sno TEXT,
  total REAL,
  type TEXT
);
CREATE TABLE Transferindetail (
  batchno TEXT,
  CstSuffered REAL,
  discountamount REAL,
  discountper REAL,
  excise REAL,
  excisecstamt REAL,
  Godownname TEXT,
  Mrp REAL,
  orgmrp REAL,
  pno1 INTEGER,
  purchaserate REAL,
  qtybilled REAL,
  qtyfree REAL,
  qtyrepl REAL,
  Salerate REAL,
  sno TEXT,
  Tax REAL,
  taxper REAL,
  total REAL,
  Traderate REAL
);
CREATE TABLE transferout (
  address1 TEXT,
  address2 TEXT,
  Cashdiscount REAL,
  Challandate DATETIME,
  Challanno TEXT,
  CMRPRpl REAL,
  csno TEXT,
  duedate DATETIME,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  invno TEXT,
  invoicetype INTEGER,
  lrdate DATETIME,
  Lrno TEXT,
  nofcases TEXT,
  Otheradj REAL,
  paid REAL,
  pcode INTEGER,
  postinginaccount BOOLEAN,
  postinginreport BOOLEAN,
  PrintCopy INTEGER,
  Privatemark TEXT,
  prodwisediscount REAL,
  prodwisetax REAL,
  Rdpermit REAL,
  remarks TEXT,
  Roundedoff REAL,
  salespersonno INTEGER,
  total REAL,
  Transport TEXT,
  Type TEXT
);
CREATE TABLE transferoutdetail (
  amount REAL,
  Batchno TEXT,
  batchtoprint TEXT,
  discount REAL,
  discountper REAL,
  discountrs REAL,
  disfornet REAL,
  freequantity REAL,
  Godownname TEXT,
  invno TEXT,
  mrp REAL,
  NetAmount REAL,
  Netrate REAL,
  orgmrp REAL,
  pno1 INTEGER,
  quantity REAL,
  rate REAL,
  repqty REAL,
  salespersonno INTEGER,
  Tax REAL,
  taxper REAL
);
CREATE TABLE unit (
  unitname TEXT,
  unitno TEXT
);
CREATE TABLE USERLOG (
  Cname TEXT,
  Recno TEXT,
  Rtype TEXT,
  Udate DATETIME,
  Username TEXT,
  Utime DATETIME,
  ValueText TEXT
);
CREATE TABLE Voucher (
  cleardate DATETIME,
  mdate DATETIME,
  Mno TEXT,
  Mop TEXT,
  mopbank TEXT,
  Mopdate DATETIME,
  Mopno TEXT,
  Narration TEXT,
  PrintCopy INTEGER,
  Type TEXT
);
CREATE TABLE Voucherdetail (
  acctype TEXT,
  Cramount REAL,
  Dramount REAL,
  Mdate DATETIME,
  mno TEXT,
  pcode INTEGER
);
CREATE TABLE wholesale (
  cashdiscount REAL,
  frieght REAL,
  gross REAL,
  invdate DATETIME,
  pcode INTEGER,
  prodwisediscount REAL,
  roundedoff REAL,
  total REAL
);
