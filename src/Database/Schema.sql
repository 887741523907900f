-- OnlineOrderImport: the tables and columns that the program reads and writes, with its one control row
-- and one info row. Plain types that SQL Server and the PostgreSQL behind the stand-in both take; columns
-- that the program reads into a String or compares with '' hold '' rather than NULL.
create table control (SyncName varchar(50) not null default '', branchcode varchar(10) not null default '',
  maxordno int not null default 0, OrderImportBy varchar(10) not null default '');
create table info (Dayenddate date);
create table ModuleName (mCaption varchar(50) not null default '', mValue varchar(100) not null default '');
create table acm (code int not null, slcd varchar(10) not null default '', name varchar(100) not null default '',
  altercode varchar(20) not null default '', address varchar(100) not null default '', address1 varchar(100) not null default '',
  sman int not null default 0, wrtype varchar(10) not null default '', serieslock varchar(10) not null default '',
  ftpfolder varchar(100) not null default '', InvExport varchar(10) not null default '', email varchar(100) not null default '',
  disonexcise varchar(1) not null default 'N', disonTsr varchar(1) not null default 'N', status varchar(20) not null default '');
create table item (code int not null, name varchar(100) not null default '', compname varchar(100) not null default '',
  location varchar(50) not null default '', barcode varchar(50) not null default '', Pic varchar(20) not null default '',
  clqty float not null default 0, expiry varchar(20) not null default '', Add_sc varchar(10) not null default '',
  SconMrp float not null default 0, itCase float not null default 0, Box float not null default 0, Inclusive varchar(1) not null default '');
create table porder (Ordno int not null default 0, PorderNo int not null default 0, odt date, Slcd varchar(10) not null default '',
  Acno int not null default 0, Itemc int not null default 0, Qty float not null default 0, FQty float not null default 0,
  Mrp float not null default 0, rate float not null default 0, Uid varchar(50) not null default '', Tag varchar(1) not null default '',
  Orderdt date, mTime varchar(20) not null default '');
create table porderupd (Ordno int not null default 0, PorderNo int not null default 0, odt date, Slcd varchar(10) not null default '',
  Acno int not null default 0, Itemc int not null default 0, Qty float not null default 0, FQty float not null default 0,
  Mrp float not null default 0, rate float not null default 0, Uid varchar(50) not null default '', Tag varchar(1) not null default '',
  Orderdt date, mTime varchar(20) not null default '');
create table PorderCount (OrdNo int not null default 0, Odt date, Acno int not null default 0, SMan int not null default 0,
  Tag varchar(1) not null default '', Ordtype varchar(50) not null default '', mTime varchar(20) not null default '',
  CustOrdNo varchar(20) not null default '', DayEndDate date, DownloadDate date);
create table billtrackmst (Srl int not null default 0, AlterCode varchar(10) not null default '');
create table salepurchase1 (acno int not null default 0, slcd varchar(10) not null default '', Vno int not null default 0,
  Vtyp varchar(10) not null default '', vdt date, trntype varchar(10) not null default '', synctag int not null default 0,
  Lrno varchar(20), AdnlScPer float not null default 0, type varchar(10) not null default '', wost float not null default 0,
  narr1 varchar(100) not null default '', narr2 varchar(100) not null default '', narr3 varchar(100) not null default '',
  TaxRetInv varchar(10) not null default '', disP float not null default 0, Disamt float not null default 0, Amt float not null default 0,
  status varchar(10) not null default '', drcode int not null default 0, draltercode varchar(20) not null default '',
  drname varchar(100) not null default '', ouid varchar(50) not null default '', uid varchar(50) not null default '',
  mtime varchar(20) not null default '', amtrecd float not null default 0, sman int not null default 0, area int not null default 0,
  route int not null default 0, mday varchar(10) not null default '', localcent varchar(1) not null default 'L',
  Codecent int not null default 0, CCNumber varchar(30) not null default '', ToTax float not null default 0,
  ToTaxAmt float not null default 0, PNL1 varchar(20) not null default '', PNL2 varchar(20) not null default '', PNLDT date,
  PNLCAT varchar(20) not null default '', CentTaxP int not null default 0, Duedate date, sbtype varchar(10) not null default '',
  personalmsg varchar(100) not null default '', scmDec varchar(10) not null default '', schemetype varchar(10) not null default '',
  Ordnoreq varchar(10) not null default '', salewost float not null default 0, amt01 float not null default 0,
  amt02 float not null default 0, amt03 float not null default 0, taxamt float not null default 0, rndamt float not null default 0,
  CreditCardNo varchar(30) not null default '', InvLessAmt float not null default 0, InvAddAmt float not null default 0,
  Dis1 float not null default 0, Dis2 float not null default 0, Dis3 float not null default 0, Dis4 float not null default 0,
  Dis5 float not null default 0, Ward varchar(20) not null default '', Vat4 float not null default 0, Vat4Amt float not null default 0,
  Vat12 float not null default 0, Vat12Amt float not null default 0, Vatfree float not null default 0, VatFreeAmt float not null default 0,
  Vat10 float not null default 0, Vat10Amt float not null default 0, Vat20 float not null default 0, Vat20Amt float not null default 0,
  inclusive varchar(1) not null default '', ordno int not null default 0);
create table salepurchase2 (vno int not null default 0, vdt date, vtype varchar(10) not null default '', srlno int not null default 0,
  itemc int not null default 0, psrlno int not null default 0, expiry varchar(20) not null default '', Batch1 varchar(30) not null default '',
  qty float not null default 0, fqty float not null default 0, Unit float not null default 1, Excise float not null default 0,
  tsr float not null default 0, Psc float not null default 0, scamt float not null default 0, sc float not null default 0,
  NtRate float not null default 0, FtRate float not null default 0, Pstype int not null default 0, Tax float not null default 0,
  taxamt float not null default 0, dis float not null default 0, disamt float not null default 0, Hsamt float not null default 0,
  LessAmt float not null default 0, scm1 float not null default 0, scm2 float not null default 0, HalfP float not null default 0,
  Gdn varchar(20) not null default '', FqtyRemarks varchar(50) not null default '', chlnSrlno int not null default 0,
  pOrderNo int not null default 0, ScmPer float not null default 0, scmperamt float not null default 0, vatonsrate varchar(1) not null default '');
create table fifo (psrlno int not null default 0, srate float not null default 0, wsrate float not null default 0,
  splrate float not null default 0, mrp float not null default 0, scm1 float not null default 0, scm2 float not null default 0);
create table tempsp2 (sysip varchar(20) not null default '', srlno int not null default 0, nsrno int not null default 0,
  barcode varchar(50) not null default '', itname varchar(100) not null default '', pack varchar(20) not null default '',
  duedate date, vtype varchar(10) not null default '', vdt date, vno int not null default 0, psrlno int not null default 0,
  expiry varchar(20) not null default '', pbillno varchar(20) not null default '', qty float not null default 0,
  fqty float not null default 0, unit float not null default 0, excise float not null default 0, tsr float not null default 0,
  psc float not null default 0, Scamt float not null default 0, sc float not null default 0, Ntrate float not null default 0,
  wsrate float not null default 0, srate float not null default 0, slcd varchar(10) not null default '', acno int not null default 0,
  batch varchar(30) not null default '', pstype int not null default 0, tax float not null default 0, taxamt float not null default 0,
  dis float not null default 0, disamt float not null default 0, netamt float not null default 0, ntamt float not null default 0,
  scm1 float not null default 0, scm2 float not null default 0, hsamt float not null default 0, DisonExcise varchar(1) not null default '',
  disontsr varchar(1) not null default '', schemetype varchar(10) not null default '', clqty float not null default 0,
  fulltaxrate float not null default 0, fulltaxamt float not null default 0, mode varchar(1) not null default '',
  halfp float not null default 0, inout varchar(1) not null default '', mstexp varchar(20) not null default '',
  purtrf varchar(1) not null default '', splrate float not null default 0, mrp float not null default 0, sscm1 float not null default 0,
  sscm2 float not null default 0, Gdn varchar(20) not null default '', FqtyRemarks varchar(50) not null default '',
  LessAmt float not null default 0, ScmDec varchar(10) not null default '', lrno varchar(20) not null default '',
  compnm varchar(100) not null default '', location varchar(50) not null default '', refvtype varchar(10) not null default '',
  refvdt date, refvno int not null default 0, chlnSrlno int not null default 0, chlnqty float not null default 0,
  chlnfqty float not null default 0, oldqty float not null default 0, oldfqty float not null default 0,
  Panel varchar(10) not null default '', SconMrp float not null default 0, localcent varchar(1) not null default '',
  codecent int not null default 0, centtaxp int not null default 0, ItCase float not null default 0, ItBox float not null default 0,
  TransNo int not null default 0, itemc int not null default 0, porderno int not null default 0, AdnlVat float not null default 0,
  Addamt float not null default 0, scmper float not null default 0, scmperamt float not null default 0,
  vatonsrate varchar(1) not null default '', inc varchar(1) not null default '');
insert into control (SyncName, branchcode, maxordno, OrderImportBy) values ('BRANCH1', '000', 0, '');
insert into info (Dayenddate) values ('2026-01-01');
