-- Stand-in for the back-office (PC-Market) database on SQL Server: the tables and columns that
-- the program's SQL reads, on PostgreSQL, with the T-SQL functions and operators it uses.

CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(0)';
CREATE OR REPLACE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION isnull(anyelement, anyelement) RETURNS anyelement LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
-- T-SQL joins strings with +
CREATE OR REPLACE FUNCTION tsql_concat(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
DROP OPERATOR IF EXISTS + (text, text);
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concat);
-- T-SQL compares a varchar with an int by converting the text (Notatki.Tekst = JM.JMId)
CREATE OR REPLACE FUNCTION tsql_text_eq_int(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer = $2';
DROP OPERATOR IF EXISTS = (text, integer);
CREATE OPERATOR = (LEFTARG = text, RIGHTARG = integer, FUNCTION = tsql_text_eq_int);

DROP TABLE IF EXISTS Notatki, Istw, KodDod, Towar, Kontrahent, JM, Magazyn, Asort;

CREATE TABLE Asort (AsId integer PRIMARY KEY, Nazwa varchar(40) NOT NULL);
CREATE TABLE Magazyn (MagId integer PRIMARY KEY, Nazwa varchar(40) NOT NULL);
CREATE TABLE JM (JMId integer PRIMARY KEY, Nazwa varchar(10) NOT NULL);
CREATE TABLE Kontrahent (KontrId integer PRIMARY KEY, Nazwa varchar(100) NOT NULL);
CREATE TABLE Towar (
    TowId integer PRIMARY KEY,
    AsId integer NOT NULL REFERENCES Asort,
    Kod varchar(20) NOT NULL,
    Nazwa varchar(100) NOT NULL,
    Skrot varchar(40) NOT NULL DEFAULT '',
    Opis1 varchar(100) NOT NULL DEFAULT '',
    Opis2 varchar(100) NOT NULL DEFAULT '',
    Opis3 varchar(100) NOT NULL DEFAULT '',
    Opis4 varchar(100) NOT NULL DEFAULT '',
    CenaDet numeric(12, 2) NOT NULL,     -- net prices
    CenaHurt numeric(12, 2) NOT NULL,
    CenaDod numeric(12, 2) NOT NULL,
    CenaNoc numeric(12, 2) NOT NULL,
    CenaEw numeric(12, 2) NOT NULL,      -- purchase price
    Stawka integer NOT NULL,             -- VAT in hundredths of a percent, negative: exempt
    JMId integer NOT NULL REFERENCES JM,
    CKU varchar(20),
    PoziomCen smallint NOT NULL DEFAULT 0,   -- 0: sent to devices
    IleWCalosci numeric(12, 3) NOT NULL DEFAULT 1,
    Zmiana timestamp NOT NULL,
    Aktywny smallint NOT NULL DEFAULT 1,
    Producent integer REFERENCES Kontrahent
);
CREATE TABLE KodDod (
    TowId integer NOT NULL REFERENCES Towar,
    Kod varchar(20) NOT NULL,
    PoziomCen smallint NOT NULL,         -- 1 retail, 2 wholesale, 3 night, 4 extra price
    IleWKodzie numeric(12, 3) NOT NULL
);
CREATE TABLE Istw (TowId integer NOT NULL REFERENCES Towar, MagId integer NOT NULL REFERENCES Magazyn, StanMag numeric(12, 3) NOT NULL);
CREATE TABLE Notatki (TowId integer NOT NULL REFERENCES Towar, Kolejnosc integer NOT NULL, Tekst varchar(255) NOT NULL);
