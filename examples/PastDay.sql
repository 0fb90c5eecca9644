-- The point of sale's database on a past day, for the backup BK<yyyyMMdd>.zip that
-- run-example.sh and tests/PastDayTests.vb make: stubs/SqlServer/data/BDPdv.sql, then this with
-- @day (yyyy-MM-dd). That day's sale date is @day and only account 1 (folio 345) was sold.
UPDATE PdvPrm SET PdvPrm_FecVta = @day || ' 00:00:00';
DELETE FROM PdvCta WHERE PdvCta_Con <> 1;
DELETE FROM PdvCdx WHERE PdvCdx_Ptr <> 1;
DELETE FROM PdvPag WHERE PdvPag_Ptr <> 1;
UPDATE PdvPag SET PdvPag_Fec = @day || substr(PdvPag_Fec, 11);
