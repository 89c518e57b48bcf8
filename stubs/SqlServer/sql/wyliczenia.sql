-- Names, nets and payslip totals of the sample data, computed from the gross as the payroll stand-in does.
UPDATE cdn.wypelementy SET wpe_nazwa = twp_nazwa FROM cdn.typwyplata WHERE twp_twpid = wpe_twpid;
UPDATE cdn.wypelementy SET wpe_netto = reszta - round(reszta * 0.09, 2) - round(reszta * 0.12, 2)
 FROM (SELECT wpe_wpeid id, wpe_wartosc - round(wpe_wartosc * 0.1371, 2) reszta FROM cdn.wypelementy) po_skladkach WHERE wpe_wpeid = id;
UPDATE cdn.wyplaty SET wpl_brutto = (SELECT sum(wpe_wartosc) FROM cdn.wypelementy WHERE wpe_wplid = wpl_wplid),
 wpl_wartosc = (SELECT sum(wpe_netto) FROM cdn.wypelementy JOIN cdn.typwyplata ON twp_twpid = wpe_twpid
 WHERE wpe_wplid = wpl_wplid AND twp_wchodzidowyplaty = 1);
