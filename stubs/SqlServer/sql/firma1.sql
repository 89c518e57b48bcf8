-- Stand-in for the company database 'Firma Demo 1' (cdn_firma1) of the payroll host: small sample data.
INSERT INTO cdn.prackod VALUES (1,'P001'),(2,'P002'),(3,'P003'),(4,'P004'),(5,'Z001');
INSERT INTO cdn.pracidx VALUES (1,'P001','Kowalski','Jan',1),(2,'P002','Nowak','Anna',1),(3,'P003','Wiśniewski','Piotr',1),
 (4,'P004','Wójcik','Ewa',1),(5,'Z001','Zieliński','Marek',10);
INSERT INTO cdn.listyplac VALUES (1,'EPP/2026/01','2026-01-31',2026,1,1),(2,'EPP/2026/02','2026-02-27',2026,2,0),
 (3,'EPP/2026/03','2026-03-31',2026,3,NULL);
INSERT INTO cdn.typwyplata VALUES (1,'ZAS','Wynagrodzenie zasadnicze',1,0,1),(52,'PREM','Premia uznaniowa',4,0,1),
 (53,'DOD','Dodatek motywacyjny',4,0,1),(54,'STAZ','Dodatek stażowy',4,1,1),(55,'BON','Bon świąteczny',4,0,0);
INSERT INTO cdn.wyplaty (wpl_wplid,wpl_lplid,wpl_praid,wpl_dataod,wpl_datado,wpl_archiwalna) VALUES
 (1,1,1,'2026-01-01','2026-01-31',0),(2,1,2,'2026-01-01','2026-01-31',0),(3,2,1,'2026-02-01','2026-02-28',0),
 (4,2,2,'2026-02-01','2026-02-28',0),(5,2,3,'2026-02-01','2026-02-28',0),(6,2,4,'2026-02-01','2026-02-28',0),
 (7,2,5,'2026-02-01','2026-02-28',0),(8,2,3,'2026-02-01','2026-02-28',1),(9,3,1,'2026-03-01','2026-03-31',0),
 (10,3,2,'2026-03-01','2026-03-31',0);
INSERT INTO cdn.wypelementy (wpe_wplid,wpe_praid,wpe_twpid,wpe_wartosc) VALUES (1,1,1,6000),(1,1,52,500),(2,2,1,5200),
 (3,1,1,6000),(3,1,52,800),(4,2,1,5200),(4,2,53,300),(5,3,1,4806),(5,3,52,1000),(5,3,55,200),(6,4,1,7350.5),
 (7,5,1,3000),(7,5,52,400),(8,3,1,4806),(9,1,1,6000),(9,1,52,650),(10,2,1,5200);
