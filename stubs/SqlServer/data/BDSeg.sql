-- Sample BDSeg for the SQL Server stand-in: the year vector, whose characters 45 to 48 name the
-- operations year (here 2026), read by VarsSubs.GetSegYearVector.
CREATE TABLE SegAnos (SegAnos_Cve NVARCHAR(4), SegAnos_Vec NVARCHAR(64));
INSERT INTO SegAnos VALUES ('0001','201520162017201820192020202120222023202420252026');
