-- The README's example: a company with an AR invoice of 60000 and the setup row for the e-way bill
-- service stand-in on 127.0.0.1:8787. Load it after stubs/company.sql.
insert into OCST (Code, Name, GSTCode) values ('KA', 'Karnataka', '29'), ('TN', 'Tamil Nadu', '33');
insert into OLCT (Code, Location, GSTRegnNo, Street, Block, Building, ZipCode, State)
  values (1, 'Bengaluru Warehouse', '29AAACB1234F1Z5', 'MG Road', 'Block 4', 'Unit 12', '560001', 'KA');
insert into CRD1 (CardCode, Address, AdresType, Address2, Address3, Street, Block, City, ZipCode, State, GSTRegnNo)
  values ('C001', 'Chennai Store', 'S', 'Anna Salai', '', 'Usman Road', 'T Nagar', 'Chennai', '600017', 'TN', '33AAACC5678G1Z2');
insert into OCHP (AbsEntry, ChapterID) values (1, '8471.30'), (2, '8528.52');
insert into OITM (ItemCode, ChapterID, SalUnitMsr) values ('LAPTOP', 1, 'NOS'), ('MONITOR', 2, 'NOS');
insert into OINV (DocEntry, DocNum, DocDate, CreateDate, CardCode, CardName, ShipToCode, DocTotal, U_VehicleNo, U_URsnCode, U_RsnCode)
  values (1, '1001', date('now', 'localtime'), date('now', 'localtime'), 'C001', 'Chennai Traders', 'Chennai Store', 60000, 'KA01AB1234', '1', '2');
insert into INV1 (DocEntry, LocCode, ItemCode, Dscription, Quantity, TaxCode, VatSum)
  values (1, 1, 'LAPTOP', 'Laptop', 1, 'SIGST18', 7200), (1, 1, 'MONITOR', 'Monitor', 2, 'SIGST18', 1800);
insert into [@JALBENEX_WEBSERSETUP] (U_gstin, U_doc_cat, U_bp_id, U_batch_id, U_doc_source, U_dl_key_act,
  U_EWLUrl, U_EWUName, U_EWPWD, U_EWAUName, U_EWAUPWD, U_EWGURL, U_EWUUrl, U_EWCUrl)
  values ('29AAACB1234F1Z5', 'B2B', 'BP01', 'BATCH01', 'ERP', '1',
  'http://127.0.0.1:8787/login?client=erp', 'ewbuser', 'ewbpass', 'apiuser', 'apipass',
  'http://127.0.0.1:8787/generate?token=', 'http://127.0.0.1:8787/update?token=', 'http://127.0.0.1:8787/cancel?token=');
