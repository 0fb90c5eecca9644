-- Sample BDOpe_000999_2026 (operations, licence 000999) for the SQL Server stand-in: only the
-- tables and columns OpeCompras and FrmList read.
CREATE TABLE OpeAlm (OpeAlm_Clave NVARCHAR(3), OpeAlm_Desc NVARCHAR(40));
INSERT INTO OpeAlm VALUES ('001','Almacen General'), ('002','Cocina');

-- P999 carries the RFC that RfcADescartar leaves out.
CREATE TABLE OpePrv (OpePrv_Cve NVARCHAR(6), OpePrv_Nom NVARCHAR(60), OpePrv_Rfc NVARCHAR(13), OpePrv_Ema NVARCHAR(60));
INSERT INTO OpePrv VALUES ('P001','Proveedora del Norte SA','BBB020202BB2','ventas@norte.example'),
  ('P002','Abarrotes del Sur SA','CCC030303CC3','sur@sur.example'), ('P999','Publico en General','AAA010101AA1','');

CREATE TABLE OpeGpo (OpeGpo_Clave NVARCHAR(3), OpeGpo_Desc NVARCHAR(40));
INSERT INTO OpeGpo VALUES ('001','Abarrotes '), ('002',' Bebidas');

CREATE TABLE OpeSel (OpeSel_Clave NVARCHAR(3), OpeSel_Desc NVARCHAR(40));
INSERT INTO OpeSel VALUES ('001','Organico'), ('002','Importado'), ('003','Refrigerado');

CREATE TABLE OpeTip (OpeTip_Cve NVARCHAR(3), OpeTip_Des NVARCHAR(40));
INSERT INTO OpeTip VALUES ('1','Materia prima'), ('2','Bebida');

-- OpeIns_Sel: a 1 at position i selects selection i (padded to three digits).
CREATE TABLE OpeIns (OpeIns_Cve NVARCHAR(10), OpeIns_Des NVARCHAR(60), OpeIns_Uco NVARCHAR(10), OpeIns_Gpo NVARCHAR(3),
  OpeIns_Sel NVARCHAR(20), OpeIns_Tip NVARCHAR(3));
INSERT INTO OpeIns VALUES ('INS001','Harina de trigo','KG','001','0110','1'), ('INS002','Refresco cola','LT','002','0001','2');

-- Orders: OC260001 pending, OC260002 delivered, OC260003 from the discarded supplier.
CREATE TABLE OpeOco (OpeOco_Con INT, OpeOco_Cve NVARCHAR(12), OpeOco_Num NVARCHAR(6), OpeOco_Fec DATETIME,
  OpeOco_Tca DECIMAL(18,4), OpeOco_Piv DECIMAL(18,2), OpeOco_Iva DECIMAL(18,2), OpeOco_Mon NVARCHAR(3),
  OpeOco_Tiv NVARCHAR(1), OpeOco_Sta NVARCHAR(1), OpeOco_Sfa NVARCHAR(1), OpeOco_Alm NVARCHAR(3));
INSERT INTO OpeOco VALUES (1,'OC260001','P001','2026-03-01 09:00:00',1,16,36,'MXN','1','1','1','001'),
  (2,'OC260002','P002','2026-03-02 09:30:00',1,16,24,'MXN','1','1','0','001'),
  (3,'OC260003','P999','2026-03-03 10:00:00',1,16,0,'MXN','1','1','1','002');

CREATE TABLE OpeMoc (OpeMoc_Con INT, OpeMoc_Cve NVARCHAR(12), OpeMoc_Ins NVARCHAR(10), OpeMoc_Txt NVARCHAR(60),
  OpeMoc_Can DECIMAL(18,3), OpeMoc_Uni DECIMAL(18,4), OpeMoc_Iva DECIMAL(18,2), OpeMoc_Sur DECIMAL(18,3));
INSERT INTO OpeMoc VALUES (1,'OC260001','INS001','Harina de trigo',10,12.5,20,10),
  (2,'OC260001','INS002','Refresco cola',4,25,16,NULL), (3,'OC260002','INS002','Refresco cola',6,25,24,6),
  (4,'OC260003','INS001','Harina de trigo',1,10,0,NULL);

-- Documents: purchases C (OpeDoc_Ord is the order key without its first four characters; RM... are
-- remisiones), entradas E and salidas S (OpeDoc_Cve = 1 or 4, OpeDoc_Num, OpeDoc_Fac).
CREATE TABLE OpeDoc (OpeDoc_Con INT, OpeDoc_Cve NVARCHAR(20), OpeDoc_Tip NVARCHAR(1), OpeDoc_Fac NVARCHAR(20),
  OpeDoc_Fec DATETIME, OpeDoc_Alo NVARCHAR(3), OpeDoc_Num NVARCHAR(6), OpeDoc_Nom NVARCHAR(60),
  OpeDoc_Uuid NVARCHAR(36), OpeDoc_Ord NVARCHAR(12), OpeDoc_SubTot DECIMAL(18,2), OpeDoc_Iva DECIMAL(18,2),
  OpeDoc_Tca DECIMAL(18,4));
INSERT INTO OpeDoc VALUES
  (1,'C0001','C','FA100','2026-03-02 10:00:00','001','P001','Proveedora del Norte SA','UUID-0001','0001',125,20,1),
  (2,'C0002','C','FB200','2026-03-03 11:00:00','001','P002','Abarrotes del Sur SA','UUID-0002','0002',150,24,1),
  (3,'C0003','C','RM300','2026-03-04 12:00:00','002','P001','Proveedora del Norte SA','UUID-0003','',50,8,1),
  (4,'1P001E0001','E','E0001','2026-03-05 08:00:00','001','P001','Proveedora del Norte SA','','',87.5,16,1),
  (5,'4P002S0001','S','S0001','2026-03-06 18:00:00','002','P002','Abarrotes del Sur SA','','',25,4,1);

CREATE TABLE OpeMov (OpeMov_Con INT, OpeMov_Cve NVARCHAR(20), OpeMov_Ins NVARCHAR(10), OpeMov_Txt NVARCHAR(60),
  OpeMov_Can DECIMAL(18,3), OpeMov_Uni DECIMAL(18,4), OpeMov_Cto DECIMAL(18,4), OpeMov_Iva DECIMAL(18,2),
  OpeMov_Pes DECIMAL(18,3));
INSERT INTO OpeMov VALUES (1,'C0001','INS001','Harina de trigo',10,12.5,12.5,20,10),
  (2,'C0002','INS002','Refresco cola',6,25,25,24,6), (3,'C0003','INS001','Harina de trigo',4,12.5,12.5,8,4),
  (4,'1P001E0001','INS001','Harina de trigo',2,12.5,12.5,4,2), (5,'1P001E0001','INS002','Refresco cola',2.5,25,25,12,2.5),
  (6,'4P002S0001','INS002','Refresco cola',1,25,25,4,1);
