-- Stand-in for the company database 'Firma Demo 2' (cdn_firma2) of the payroll host: small sample data.
INSERT INTO cdn.prackod VALUES (1,'K001'),(2,'K002'),(3,'K003');
INSERT INTO cdn.pracidx VALUES (1,'K001','Lewandowska','Maria',1),(2,'K002','Kamiński','Tomasz',1),(3,'K003','Dąbrowski','Adam',12);
INSERT INTO cdn.listyplac VALUES (1,'LP/F2/2026/04','2026-04-30',2026,4,1),(2,'LP/F2/2026/05','2026-05-29',2026,5,NULL);
INSERT INTO cdn.typwyplata VALUES (1,'ETAT','Płaca zasadnicza',1,0,1),(52,'PREM','Premia kwartalna',4,0,1),
 (53,'DOD','Dodatek funkcyjny',4,0,1),(56,'NAGR','Nagroda jubileuszowa',4,1,1);
INSERT INTO cdn.wyplaty (wpl_wplid,wpl_lplid,wpl_praid,wpl_dataod,wpl_datado,wpl_archiwalna) VALUES
 (1,1,1,'2026-04-01','2026-04-30',0),(2,2,1,'2026-05-01','2026-05-31',0),(3,2,2,'2026-05-01','2026-05-31',0),
 (4,2,3,'2026-05-01','2026-05-31',0),(5,2,2,'2026-05-01','2026-05-31',1);
INSERT INTO cdn.wypelementy (wpe_wplid,wpe_praid,wpe_twpid,wpe_wartosc) VALUES (1,1,1,8100),(2,1,1,8100),(2,1,52,1200),
 (3,2,1,4666.66),(3,2,53,350),(4,3,1,3900),(5,2,1,4666.66);
