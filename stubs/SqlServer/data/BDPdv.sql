-- Sample BDPdv (point of sale) for the SQL Server stand-in: only the tables and columns TalraVo reads.
-- Accounts 1 and 2 are closed (StaAbi 1) with a folio; account 3 is still open.
CREATE TABLE PdvPlu (PdvPlu_Cve NVARCHAR(10), PdvPlu_Nom NVARCHAR(40), PdvPlu_Pre DECIMAL(18,2));
INSERT INTO PdvPlu VALUES ('10001','Tacos',50), ('10002','Quesadilla',30), ('20001','Sopa',60),
  ('30001','Refresco',25), ('40001','Cerveza',25), ('50001','Souvenir',50);

CREATE TABLE PdvEmp (PdvEmp_Cve NVARCHAR(5), PdvEmp_Abr NVARCHAR(5), PdvEmp_Nom NVARCHAR(40));
INSERT INTO PdvEmp VALUES ('01','AB','Ana Barrios'), ('02','CD','Carlos Diaz'), ('03','EF','Elena Flores');

CREATE TABLE PdvPos (PdvPos_Cve NVARCHAR(5), PdvPos_Nom NVARCHAR(40));
INSERT INTO PdvPos VALUES ('01','Caja 1');

-- Row 0001: sale date, branch, and the 8-digit vector of PLU first digits (0 food, 1 drink, else other).
CREATE TABLE PdvPrm (PdvPrm_Cve NVARCHAR(4), PdvPrm_FecVta DATETIME, PdvPrm_Suc NVARCHAR(3), PdvPrm_VecSup NVARCHAR(8));
INSERT INTO PdvPrm VALUES ('0001','2026-03-05 00:00:00','001','00112222');

CREATE TABLE PdvCta (PdvCta_Con INT, PdvCta_Cta NVARCHAR(5), PdvCta_Abr NVARCHAR(5), PdvCta_StaAbi NVARCHAR(1),
  PdvCta_Fol INT, PdvCta_Sub DECIMAL(18,2), PdvCta_Iva DECIMAL(18,2), PdvCta_Cam DECIMAL(18,2),
  PdvCta_Pro DECIMAL(18,2), PdvCta_Loc NVARCHAR(5));
INSERT INTO PdvCta VALUES (1,'007','AB','1',345,200,32,-20.5,15,'3'), (2,'8','CD','1',346,100,16,0,10,'1'),
  (3,'9','EF','0',0,60,9.6,0,0,'2');

-- Lines; PdvCdx_Ptr is the account. Line 2 was forwarded (Fwd 1), line 6 belongs to the open account.
CREATE TABLE PdvCdx (PdvCdx_Cve INT, PdvCdx_Ptr INT, PdvCdx_Plu NVARCHAR(10), PdvCdx_NomL NVARCHAR(40),
  PdvCdx_Can DECIMAL(18,3), PdvCdx_Uni DECIMAL(18,2), PdvCdx_Sub DECIMAL(18,2), PdvCdx_Iva DECIMAL(18,2),
  PdvCdx_StaAbi NVARCHAR(1), PdvCdx_Fwd NVARCHAR(1));
INSERT INTO PdvCdx VALUES (1,1,'10001','Tacos',2,50,100,16,'1','0'), (2,1,'10002','Quesadilla',1,30,30,4.8,'1','1'),
  (3,1,'30001','Refresco',2,25,50,8,'1','0'), (4,1,'50001','Souvenir',1,50,50,8,'1','0'),
  (5,2,'40001','Cerveza',4,25,100,16,'1','0'), (6,3,'20001','Sopa',1,60,60,9.6,'0','0');

-- Payments; PdvPag_Ptr (column 1) is the account. 91 cash, 92 card, 93 cxc, 943 discount.
CREATE TABLE PdvPag (PdvPag_Con INT, PdvPag_Ptr INT, PdvPag_Plu NVARCHAR(10), PdvPag_NomC NVARCHAR(20),
  PdvPag_Imp DECIMAL(18,2), PdvPag_Pro DECIMAL(18,2), PdvPag_Fec DATETIME);
INSERT INTO PdvPag VALUES (1,1,'91001','EFECTIVO',158.8,0,'2026-03-05 14:30:00'),
  (2,1,'92102','VISA_03',50,15,'2026-03-05 14:31:00'), (3,1,'94301','DESCUENTO',23.2,0,'2026-03-05 14:29:00'),
  (4,2,'92104','AMEX_01',80,10,'2026-03-05 15:10:00'), (5,2,'92101','MC_02',20,0,'2026-03-05 15:11:00'),
  (6,2,'93001','CXC',16,0,'2026-03-05 15:12:00');
