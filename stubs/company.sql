-- Stand-in company database: the tables and columns that the add-on's queries name, for the
-- company DI API stand-in (SAPbobsCOM). Dates are text, yyyy-mm-dd.
create table OINV (DocEntry integer primary key, DocNum varchar(20), DocDate text, CreateDate text,
  CardCode varchar(15), CardName varchar(100), ShipToCode varchar(50), DocTotal numeric,
  CANCELED char(1) default 'N', Comments varchar(254), U_VehicleNo varchar(20),
  U_TransporterName varchar(100), U_TransCode varchar(20), U_WayBillNo varchar(20),
  U_WBEMsg varchar(254), U_CStatus varchar(254), U_URsnCode varchar(10), U_RsnCode varchar(10));
create table INV1 (DocEntry integer, LocCode integer, ItemCode varchar(50), Dscription varchar(100),
  Quantity numeric, TaxCode varchar(8), VatSum numeric);
create table OLCT (Code integer primary key, Location varchar(100), GSTRegnNo varchar(15),
  Street varchar(100), Block varchar(100), Building varchar(250), ZipCode varchar(20), State varchar(3));
create table CRD1 (CardCode varchar(15), Address varchar(50), AdresType char(1), Address2 varchar(50),
  Address3 varchar(100), Street varchar(100), Block varchar(100), City varchar(100), ZipCode varchar(20),
  State varchar(3), GSTRegnNo varchar(15));
create table OCST (Code varchar(3), Name varchar(100), GSTCode varchar(2));
create table OCHP (AbsEntry integer primary key, ChapterID varchar(20));
create table OITM (ItemCode varchar(50) primary key, ChapterID integer, SalUnitMsr varchar(20));
create table [@JALBENEX_WEBSERSETUP] (U_gstin varchar(15), U_doc_cat varchar(10), U_bp_id varchar(20),
  U_batch_id varchar(20), U_doc_source varchar(20), U_dl_key_act varchar(10), U_EWLUrl varchar(254),
  U_EWUName varchar(50), U_EWPWD varchar(50), U_EWAUName varchar(50), U_EWAUPWD varchar(50),
  U_EWGURL varchar(254), U_EWUUrl varchar(254), U_EWCUrl varchar(254));
