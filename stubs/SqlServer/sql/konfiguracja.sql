-- Stand-in for the payroll host's configuration database: the list of companies and their databases.
CREATE SCHEMA cdn;
CREATE SCHEMA dbo;
CREATE TABLE cdn.bazy (baz_bazid int PRIMARY KEY, baz_nazwa varchar(100), baz_nazwabazy varchar(100));
INSERT INTO cdn.bazy VALUES (1, 'Firma Demo 1', 'CDN_Firma1'), (2, 'Firma Demo 2', 'CDN_Firma2');
