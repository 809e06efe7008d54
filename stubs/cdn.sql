-- Stand-in for the accounting system's SQL Server database, on PostgreSQL: the CDN tables and
-- columns that the program's queries name, and the SQL Server functions that they call.
CREATE SCHEMA cdn;
CREATE SCHEMA dbo;

CREATE TABLE cdn.towary (
    twr_twrid int PRIMARY KEY,
    twr_kod varchar(50) NOT NULL,
    twr_numerkat varchar(40) NOT NULL DEFAULT '',
    twr_ean varchar(40) NOT NULL DEFAULT '',
    twr_nazwa varchar(255) NOT NULL DEFAULT '',
    twr_nieaktywny smallint NOT NULL DEFAULT 0
);

-- Price number twc_twcnumer of a product.
CREATE TABLE cdn.twrceny (
    twc_twrid int NOT NULL REFERENCES cdn.towary,
    twc_twcnumer int NOT NULL,
    twc_wartosc numeric(18,4) NOT NULL
);

CREATE TABLE cdn.twratrybuty (
    twa_twrid int NOT NULL REFERENCES cdn.towary,
    twa_deaid int NOT NULL,
    twa_wartosctxt varchar(250)
);

-- Stock of a product in a warehouse: dbo.JK_Dostepne_MagTwr sums trs_ilosc.
CREATE TABLE cdn.traselem (
    trs_twrid int NOT NULL REFERENCES cdn.towary,
    trs_magid int NOT NULL,
    trs_ilosc numeric(18,4) NOT NULL
);

CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE FUNCTION getdate() RETURNS timestamp
    LANGUAGE sql STABLE AS 'SELECT localtimestamp';
