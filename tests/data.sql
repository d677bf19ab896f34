-- Rows that the tests put in through the SQL Server stand-in, before each test
DELETE FROM tMandant; DELETE FROM tFirma; DELETE FROM tArtikel; DELETE FROM tArtikelBeschreibung;
DELETE FROM tlagerbestand; DELETE FROM tWarenLagerEingang; DELETE FROM tWarenLagerAusgang;
INSERT INTO tMandant VALUES ('Hauptmandant', 'eazybusiness'), ('Zweiter Mandant', 'mandant2');
INSERT INTO tFirma VALUES ('Alte Firma', 'N'), ('Muster & "Söhne" O''Brien GmbH', 'Y');
-- 1 and 2 are counted; 3 is not stock-kept, 4 a bill of materials, 5 a parent, 6 named only for shop 1
INSERT INTO tArtikel VALUES (1, 'A-1', '4001', 2.5, 'Y', 0, 0), (2, 'A-2', NULL, 10, 'Y', 0, 0), (3, 'A-3', '', 1, 'N', 0, 0),
    (4, 'A-4', '', 1, 'Y', 7, 0), (5, 'A-5', '', 1, 'Y', 0, 1), (6, 'A-6', '', 1, 'Y', 0, 0);
INSERT INTO tArtikelBeschreibung VALUES (1, 'Schraube', 1, 0, 1), (2, 'Mutter', 1, 0, 1), (2, 'Nut', 2, 0, 1),
    (3, 'C', 1, 0, 1), (4, 'D', 1, 0, 1), (5, 'E', 1, 0, 1), (6, 'F', 1, 1, 1);
INSERT INTO tlagerbestand VALUES (1, 100), (2, 7), (3, 1), (4, 1), (5, 1), (6, 1);
-- Movements before, inside and after November 2026
INSERT INTO tWarenLagerEingang VALUES (1, 10, '2026-11-01 08:00'), (1, 5, '2026-12-01 09:00'), (2, 3, '2026-10-01 10:00');
INSERT INTO tWarenLagerAusgang VALUES (1, 4, '2026-11-30 18:00'), (1, 2, '2026-12-05 11:00'), (2, 1, '2026-11-15 12:00'),
    (2, 1, '2026-10-20 12:00');
