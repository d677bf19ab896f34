-- The merchandise-management tables as far as Form1.vb reads them, for PostgreSQL behind the SQL Server
-- stand-in (Program.vb). Run it once in the main database and once in each Mandant's database (tMandant.cDB).
CREATE SCHEMA dbo;
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = dbo, public', current_database()); END $$;
SET search_path = dbo, public;

-- What T-SQL has and PostgreSQL lacks, for the statements that Form1.vb sends
CREATE DOMAIN datetime AS timestamp;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION dateadd(part text, n integer, d timestamp) RETURNS timestamp
    LANGUAGE sql IMMUTABLE AS $$ SELECT d + n * ('1 ' || part)::interval $$;

CREATE TABLE tMandant (cName varchar(255), cDB varchar(255));
CREATE TABLE tFirma (cName varchar(255), cAktiv char(1));
CREATE TABLE tArtikel (kArtikel integer PRIMARY KEY, cArtNr varchar(255), cBarcode varchar(255), fEKNetto decimal(28,15),
    cLagerAktiv char(1), kStueckliste integer DEFAULT 0, nIstVater smallint DEFAULT 0);
CREATE TABLE tArtikelBeschreibung (kArtikel integer, cName varchar(255), kSprache integer, kShop integer, kPlattform integer);
CREATE TABLE tlagerbestand (kArtikel integer, fLagerbestandEigen decimal(28,15));
CREATE TABLE tWarenLagerEingang (kArtikel integer, fAnzahl decimal(28,15), dErstellt datetime);
CREATE TABLE tWarenLagerAusgang (kArtikel integer, fAnzahl decimal(28,15), dErstellt datetime);
